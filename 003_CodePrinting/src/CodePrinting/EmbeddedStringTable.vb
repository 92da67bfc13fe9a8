' Loads a packed string table once, in the shared constructor, from a manifest resource. The
' resource's name is stored in Base64 and decoded as UTF-8. PayloadDecoder turns the resource
' stream into the byte array that GetString reads.
Imports BelveNex.PrintPreview
Imports BelveNex.Controls
Imports C1.C1Preview
Imports C1.C1Report
Imports BelveNexTools.Interop.Extensibility
Imports BelveNexTools.Interop.Office
Imports BelveNexTools.Interop.VBAExtensibility
Imports System.Text
Namespace CodePrinting
Friend Class EmbeddedStringTable

#Region " Resources"

    Friend Shared ReadOnly StringData As Byte()

    Shared Sub New()
        If StringData Is Nothing Then
            Dim resourceName As String = "VkJBY29kZVByaW50JA=="
            Dim nameBytes As Byte() = Convert.FromBase64String(resourceName)
            resourceName = Encoding.UTF8.GetString(nameBytes, 0, nameBytes.Length)
            Dim resourceStream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
            StringData = ResourceHelpers.PayloadDecoder.DecodePayload(97L, resourceStream)
        End If
    End Sub

    ''' <summary>
    ''' The index is the byte offset of a length prefix. If the high bit is clear, one byte holds a
    ''' length of 0 to 127. If the top bits are 10, two bytes hold a 14-bit length; for example,
    ''' 0x81 0x02 gives (1&lt;&lt;8) Or 2 = 258. If the top bits are 11, four bytes hold a 30-bit
    ''' length. The length counts bytes of UTF-16 text, so 258 bytes yield 129 characters. Results
    ''' are interned, so repeated lookups share one string instance.
    ''' </summary>
    Friend Shared Function GetString(ByVal index As Integer) As String
        Dim length As Integer = 0

        If (StringData(index) And 128) = 0 Then
            length = StringData(index)
            index = index + 1
        ElseIf (StringData(index) And 64) = 0 Then
            length = (StringData(index) And &H7F) << 8
            length = length Or StringData(index + 1)
            index = index + 2
        Else
            length = (StringData(index) And &H3F) << 24
            length = length Or (CInt(StringData(index + 1)) << 16)
            length = length Or (CInt(StringData(index + 2)) << 8)
            length = length Or StringData(index + 3)
            index = index + 4
        End If

        If length < 1 Then Return String.Empty
        Return String.Intern(Encoding.Unicode.GetString(StringData, index, length))
    End Function

#End Region

End Class
End Namespace
