' Turns a resource stream into bytes by reading a short header and then, as its flag bits ask,
' DES-decrypting and/or inflating the rest. DecodeStream does this through two shared
' MemoryStreams, so DecodeLocked serialises calls on SyncRoot. DecodePayload retries without the
' lock if the locked call throws. GetPublicKeyToken supplies a substitute key taken from the
' executing assembly's name.
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Security.Cryptography

Namespace ResourceHelpers

    Friend Class PayloadDecoder

        Private Shared ReadOnly DecryptBuffer As MemoryStream = New MemoryStream(0)
        Private Shared ReadOnly InflateBuffer As MemoryStream = New MemoryStream(0)
        Private Shared ReadOnly SyncRoot As Object = New Object()

        ''' <summary>
        ''' Reads the 16 hex digits after PublicKeyToken= in the assembly's full name and returns
        ''' them as 8 bytes in text order, reversing BitConverter's low-first layout. For example,
        ''' "0102030405060708" yields bytes 01 to 08. A missing token, a token starting with n, or a
        ''' parse error returns Nothing.
        ''' </summary>
        Private Shared Function GetPublicKeyToken(ByVal asm As Assembly) As Byte()
            Try
                Dim name As String = asm.FullName
                Dim index As Integer = name.IndexOf("PublicKeyToken=")
                If index < 0 Then
                    index = name.IndexOf("publickeytoken=")
                End If
                If index < 0 Then
                    Return Nothing
                End If

                index += 15
                If name(index) = "n"c OrElse name(index) = "N"c Then
                    Return Nothing
                End If

                Dim tokenText As String = name.Substring(index, 16)
                Dim token As Long = Long.Parse(tokenText, System.Globalization.NumberStyles.HexNumber)
                Dim tokenBytes As Byte() = BitConverter.GetBytes(token)
                Array.Reverse(tokenBytes)
                Return tokenBytes
            Catch
            End Try
            Return Nothing
        End Function

        Friend Shared Function DecodeLocked(ByVal input As Stream) As Byte()
            SyncLock SyncRoot
                Return DecodeStream(97L, input)
            End SyncLock
        End Function

        Friend Shared Function DecodePayload(ByVal seed As Long, ByVal input As Stream) As Byte()
            Try
                Return DecodeLocked(input)
            Catch
                Return DecodeStream(97L, input)
            End Try
        End Function

        Friend Shared Function DecodeStream(ByVal seed As Long, ByVal data As Object) As Byte()
            Dim input As Stream = TryCast(data, Stream)
            Dim current As Stream = input
            Dim result As MemoryStream = Nothing
            ' The header is three ignored bytes followed by a flags byte stored complemented. For
            ' example, 0xF5 complements to low bits 0x0A, which sets both 2 (decrypt) and 8
            ' (inflate).
            For index As Integer = 1 To 3
                input.ReadByte()
            Next
            Dim flags As Integer = input.ReadByte()
            flags = Not flags
            If (flags And 2) <> 0 Then
                Dim des As New DESCryptoServiceProvider()
                Dim iv As Byte() = New Byte(7) {}
                input.Read(iv, 0, 8)
                des.IV = iv
                Dim key As Byte() = New Byte(7) {}
                input.Read(key, 0, 8)
                Dim keyIsEmpty As Boolean = True
                For Each keyByte As Byte In key
                    If keyByte <> 0 Then
                        keyIsEmpty = False
                        Exit For
                    End If
                Next
                ' When the key read from the stream has no non-zero byte, the executing assembly's
                ' public key token is used as the key instead.
                If keyIsEmpty Then
                    key = GetPublicKeyToken(Assembly.GetExecutingAssembly())
                End If
                des.Key = key
                DecryptBuffer.Position = 0L
                Dim decryptor As ICryptoTransform = des.CreateDecryptor()
                Dim blockSize As Integer = decryptor.InputBlockSize
                Dim outputBlock As Byte() = New Byte(decryptor.OutputBlockSize - 1) {}
                Dim inputBlock As Byte() = New Byte(decryptor.InputBlockSize - 1) {}
                Dim position As Integer = CInt(input.Position)
                ' Whole blocks are transformed while more than one block remains. The tail, up to
                ' one full block, goes through TransformFinalBlock, which also handles the
                ' padding.
                Do While position + blockSize < input.Length
                    input.Read(inputBlock, 0, blockSize)
                    Dim written As Integer = decryptor.TransformBlock(inputBlock, 0, blockSize, outputBlock, 0)
                    DecryptBuffer.Write(outputBlock, 0, written)
                    position += blockSize
                Loop
                input.Read(inputBlock, 0, CInt(input.Length - position))
                Dim finalBlock As Byte() = decryptor.TransformFinalBlock(inputBlock, 0, CInt(input.Length - position))

                DecryptBuffer.Write(finalBlock, 0, finalBlock.Length)
                ' The decrypted bytes are rewound so that the inflate step, if flagged, reads them
                ' instead of the original stream.
                current = DecryptBuffer
                current.Position = 0L
                result = DecryptBuffer
            End If
            If (flags And 8) <> 0 Then
                InflateBuffer.Position = 0L

                ' Inflates from the decrypted buffer, or straight from the input stream when bit 2
                ' is clear, copying in 1000-byte chunks into the shared InflateBuffer.
                Dim inflater As New DeflateStream(current, CompressionMode.Decompress)
                Dim chunkSize As Integer = 1000
                Dim chunk As Byte() = New Byte(chunkSize - 1) {}
                Dim count As Integer
                Do
                    count = inflater.Read(chunk, 0, chunkSize)
                    If count > 0 Then
                        InflateBuffer.Write(chunk, 0, count)
                    End If
                Loop While count >= chunkSize
                result = InflateBuffer
            End If
            If result IsNot Nothing Then
                Return result.ToArray()
            End If
            ' With neither flag set, the bytes after the header are returned unchanged.
            Dim remaining As Byte() = New Byte(CInt(input.Length - input.Position) - 1) {}
            input.Read(remaining, 0, remaining.Length)
            Return remaining
        End Function

    End Class

End Namespace
