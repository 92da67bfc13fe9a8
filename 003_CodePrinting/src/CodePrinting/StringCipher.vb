Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

Namespace CodePrinting
''' <summary>
''' Encrypt derives an AES key and IV with PBKDF2 from a passphrase in the string table and a fixed
''' salt, and returns Base64 text; Decrypt takes its key and IV bytes from its parameters.
''' </summary>
Class StringCipher

    Public Sub New()
    End Sub

    Friend Shared Function Encrypt(ByVal sPassword As String) As String

        Dim passphrase As String = EmbeddedStringTable.GetString(8321)
        ' UTF-16 gives two bytes per character: "abc" becomes 6 bytes, PKCS7 padding in the
        ' default CBC mode makes one 16-byte block, and Base64 turns that into 24 characters.
        Dim unencryptedBytes As Byte() = Encoding.Unicode.GetBytes(sPassword)
        Dim encryptedBytes As Byte()

        'Encrypt
        Using oAes As Aes = Aes.Create()
            ' The passphrase and salt are fixed, so the key and IV are the same on every call and
            ' equal inputs give equal output.
            Dim stuff As New Rfc2898DeriveBytes(passphrase, New Byte() {&H53, &H41, _
             &H4C, &H54, &H5F, &H50, _
             &H4C, &H41, &H43, &H45, _
             &H48, &H4F, &H4C, &H44})
            oAes.Key = stuff.GetBytes(32)
            ' GetBytes continues the same derived stream, so the IV is the 16 bytes after the
            ' 32-byte key, and swapping these two lines changes both values.
            oAes.IV = stuff.GetBytes(16)
            Using ems As New System.IO.MemoryStream()
                Using cs As New CryptoStream(ems, oAes.CreateEncryptor(), CryptoStreamMode.Write)
                    cs.Write(unencryptedBytes, 0, unencryptedBytes.Length)
                    ' Closing the CryptoStream writes the final padded block; ToArray still works
                    ' on the MemoryStream after it is closed.
                    cs.Close()
                End Using
                encryptedBytes = ems.ToArray
            End Using
        End Using

        'Encode for transport/storage.
        sPassword = Convert.ToBase64String(encryptedBytes)

        Return sPassword

    End Function

    Friend Shared Function Decrypt(ByVal sPassword As String, cryptokey() As Byte, iv As String, IntegrityKey As String) As String

        Dim IntegrityKeyByte As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(IntegrityKey)
        Dim ivbyte As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(iv)


        'Decode.
        Dim encryptedBytes As Byte() = Convert.FromBase64String(sPassword)

        'Decrypt.
        Dim oRijndael As New RijndaelManaged() With {.Mode = CipherMode.CBC}
        ' The ASCII bytes of IntegrityKey are passed to CreateDecryptor as the IV.
        Dim decryptor As ICryptoTransform = oRijndael.CreateDecryptor(cryptokey, IntegrityKeyByte)
        Dim oMemoryStream As New MemoryStream(encryptedBytes)
        Dim oCryptoStream As New CryptoStream(oMemoryStream, decryptor, CryptoStreamMode.Read)
        ' New Byte(n) has n+1 elements, so the buffer is one byte longer than the ciphertext, and
        ' the unpadded plaintext always fits.
        Dim unencryptedBytes As Byte() = New Byte(encryptedBytes.Length) {}
        Dim unencryptedByteCount = oCryptoStream.Read(unencryptedBytes, 0, unencryptedBytes.Length)
        oMemoryStream.Close()
        oCryptoStream.Close()
        ' Only the count of bytes actually read is decoded, as UTF-8.
        Return Encoding.UTF8.GetString(unencryptedBytes, 0, unencryptedByteCount)

    End Function


End Class
End Namespace
