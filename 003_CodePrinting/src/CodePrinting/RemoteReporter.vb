' Sends report text to a URL as an encrypted HTTP POST body, but only if a ping to a fixed host
' gets an answer. PostReport joins its message parts, encrypts them with StringCipher.Encrypt,
' posts the UTF-8 bytes and reads the reply without using it. Failures during the request exchange
' are caught and not passed on. A separate AES helper turns text into Base64 ciphertext from a
' given key and IV.
Imports System.Net
Imports System.Security.Cryptography
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.IO

Namespace CodePrinting
Friend Class RemoteReporter
    Private Shared Function CanPing() As Boolean

        ' Only PingException is caught; any other exception from Send reaches the caller of
        ' PostReport.
        Try
            Dim pingSender As System.Net.NetworkInformation.Ping = New System.Net.NetworkInformation.Ping

            Dim reply As PingReply = pingSender.Send("www.vendor-site.example")

            ' IcmpError counts as reachable as well as Success. Any other status, such as
            ' TimedOut, returns False, and PostReport then sends nothing.
            If reply.Status = IPStatus.Success OrElse reply.Status = IPStatus.IcmpError Then
                Return True

            Else
                Return False

            End If
        Catch ex As PingException
            ' kein Internet
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Sendet die Meldung per POST an die angegebene URL.
    ''' </summary>
    ''' <param name="psMessage">Die Meldung. Diese wird verschlüsselt.</param>
    Friend Shared Sub PostReport(ByVal psURL As String, ByVal ParamArray psMessage As String())

        If Not CanPing() Then Exit Sub

        Dim lsMethod As String = "POST"
        Dim lsData As String = ""
        Dim lHash As SHA256 = SHA256.Create()
        Dim lsb As StringBuilder = New StringBuilder("")
        Dim llByte As Byte()
        Dim lsResponse As String
        Dim loreq As WebRequest
        Dim lors As Stream
        Dim loResp As WebResponse
        Dim sr As StreamReader         ' Response Stream


        ' Parts are joined with CrLf between them and none after the last, so ("a", "b") gives "a"
        ' & vbCrLf & "b". With no parts UBound is -1, the loop is skipped and an empty string is
        ' encrypted.
        For i As Integer = 0 To UBound(psMessage)
            lsb.Append(psMessage(i))
            If i < UBound(psMessage) Then lsb.Append(vbCrLf)
        Next i


        lsData = StringCipher.Encrypt(lsb.ToString)
        lsData = String.Format("{0}", lsData)

        llByte = System.Text.Encoding.UTF8.GetBytes(lsData)
        lsResponse = Nothing
        loreq = WebRequest.Create(psURL)
        lors = Nothing
        loResp = Nothing
        sr = Nothing
        'Set the content type of the data sent.
        loreq.Method = lsMethod
        loreq.ContentType = "application/x-www-form-urlencoded"

        Try
            'Write the data into the request stream.
            loreq.ContentLength = llByte.Length
            lors = loreq.GetRequestStream()
            lors.Write(llByte, 0, llByte.Length)
            lors.Close()

            loResp = loreq.GetResponse()
            lors = loResp.GetResponseStream()
            sr = New StreamReader(lors)

            ' The reply is read to the end, but its text is not used further.
            lsResponse = sr.ReadToEnd()
            sr.Close()
            lors.Close()
            loResp.Close()

        Catch ex As Exception
            If lors IsNot Nothing Then lors.Close()
            If loResp IsNot Nothing Then loResp.Close()
            If sr IsNot Nothing Then sr.Close()

        End Try

    End Sub

    Private Shared Function EncryptStringToBytes_Aes(ByVal plainText As String, ByVal Key() As Byte, ByVal IV() As Byte) As String

        ' Create an Aes object
        ' with the specified key and IV.
        Dim aesAlg As Aes = Aes.Create
        aesAlg.Mode = CipherMode.CBC
        ' Only the first 32 bytes of Key are used, giving a 256-bit key, and a shorter Key makes
        ' Array.Copy throw. IV must be 16 bytes, the AES block size.
        Dim tmpKey(31) As Byte
        Array.Copy(Key, 0, tmpKey, 0, 32)
        aesAlg.Key = tmpKey
        aesAlg.IV = IV

        ' Create the streams used for encryption.
        Dim msEncrypt As MemoryStream = New MemoryStream
        ' Create an encryptor to perform the stream transform.
        Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor
        Dim csEncrypt As CryptoStream = New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)

        'Convert to byte array
        Dim encrypted() As Byte = System.Text.Encoding.ASCII.GetBytes(plainText)

        csEncrypt.Write(encrypted, 0, encrypted.Length)
        ' FlushFinalBlock adds the default PKCS7 padding. A 5-byte text becomes one 16-byte block
        ' (24 Base64 characters), and a 16-byte text becomes two blocks (44 characters).
        csEncrypt.FlushFinalBlock()
        Dim retvalue() As Byte = msEncrypt.ToArray

        msEncrypt.Close()
        csEncrypt.Close()
        Dim base64String As String = Convert.ToBase64String(retvalue, 0, retvalue.Length)

        ' Return the encrypted bytes from the memory stream.
        Return base64String

    End Function

End Class

End Namespace
