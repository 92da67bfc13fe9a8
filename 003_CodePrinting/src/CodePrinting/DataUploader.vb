' Sends a report to a web address as an encrypted form post. PostHashedReport checks reachability
' with IsNetworkAvailable and returns quietly when it fails, then joins the given lines, encrypts
' them with StringCipher.Encrypt and posts them as one LogTab form field. EncryptAes is a separate
' AES helper returning Base64 text.
#Disable Warning IDE1006 ' Benennungsstile
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text

Namespace CodePrinting
Friend Class DataUploader
    Private Shared Function IsNetworkAvailable() As Boolean

		Try
			Dim pinger As New Ping
			Dim reply As PingReply = pinger.Send("localhost")
			' Success or IcmpError counts as available; a PingException gives False, other
			' exceptions reach the caller.
			If reply.Status = IPStatus.Success OrElse reply.Status = IPStatus.IcmpError Then
				Return True
			Else
				Return False
			End If
		Catch pingEx As PingException
			Return False
		End Try

	End Function

	Friend Shared Sub PostHashedReport(ByVal url As String, ByVal ParamArray lines() As String)

        ' Internetverbindung?
        If Not (IsNetworkAvailable()) Then
			Exit Sub
		End If

        Const sMethod As String = "POST"
		Dim sEmpty As String = ""
		Dim sha As SHA256 = SHA256.Create()
		Dim sb As StringBuilder = New StringBuilder("")
		Dim index As Integer = 0
		' Lines are joined with a line feed between them and none after the last; an empty array
		' gives an empty string.
		Do While index <= UBound(lines)
			sb.Append(lines(index))
			If index < UBound(lines) Then
				sb.Append(vbLf)
			End If
			index = index + 1
		Loop
		Dim sLogNoPII_Encod As String = StringCipher.Encrypt(sb.ToString())
		sLogNoPII_Encod = String.Format("LogTab={0}", sLogNoPII_Encod)
		Dim postData As Byte() = Encoding.UTF8.GetBytes(sLogNoPII_Encod)
		Dim sResponse As String = Nothing
		Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(url)
		Dim dataStream As IO.Stream = Nothing
		Dim response As System.Net.WebResponse = Nothing
		Dim reader As IO.StreamReader = Nothing
		request.Method = sMethod
		request.ContentType = "application/x-www-form-urlencoded"
		Try
			' ContentLength must be set before GetRequestStream; the response text is read but not
			' returned, and any exception ends the call after the opened streams are closed.
			request.ContentLength = postData.Length
			dataStream = request.GetRequestStream()
			dataStream.Write(postData, 0, postData.Length)
			dataStream.Close()
			response = request.GetResponse()
			dataStream = response.GetResponseStream()
			reader = New IO.StreamReader(dataStream)
			sResponse = reader.ReadToEnd()
			reader.Close()
			dataStream.Close()
			response.Close()
		Catch ex As Exception
			If Not dataStream Is Nothing Then
				dataStream.Close()
			End If
			If Not response Is Nothing Then
				response.Close()
			End If
			If Not reader Is Nothing Then
				reader.Close()
			End If
		End Try

	End Sub

	Private Shared Function EncryptAes(ByVal plainText As String, ByVal keyBytes() As Byte, ByVal ivBytes() As Byte) As String

		Dim aesAlg As Aes = Aes.Create()
		aesAlg.Mode = CipherMode.CBC
		Dim key(31) As Byte
		' Only the first 32 bytes of keyBytes are used, giving a 256-bit key; fewer than 32 bytes
		' makes Array.Copy throw.
		System.Array.Copy(keyBytes, 0, key, 0, 32)
		aesAlg.Key = key
		aesAlg.IV = ivBytes
		Dim ms As IO.MemoryStream = New IO.MemoryStream()
		Dim encryptor As ICryptoTransform = aesAlg.CreateEncryptor()
		Dim csE As CryptoStream = New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
		' ASCII encoding turns each character above 127 into a question mark before encryption.
		Dim plainBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(plainText)
		csE.Write(plainBytes, 0, plainBytes.Length)
		' FlushFinalBlock writes the padded last block, so ms holds the whole ciphertext before
		' ToArray.
		csE.FlushFinalBlock()
		Dim cipherBytes As Byte() = ms.ToArray()
		ms.Close()
		csE.Close()
		Dim sResult As String = Convert.ToBase64String(cipherBytes, _
													   Base64FormattingOptions.None)
		Return sResult

	End Function

End Class
End Namespace
