' Loads a string table from an embedded resource once, in the shared constructor, by decoding it
' with PayloadDecoder. GetString reads length-prefixed UTF-16 strings out of the table by byte
' offset.
Namespace ResourceHelpers

    Friend Class StringResources

        Friend Shared ReadOnly StringTable As Byte()

        Shared Sub New()
            If StringTable Is Nothing Then
                ' The manifest resource name is kept Base64-encoded and turned back into text
                ' before the lookup.
                Dim resourceName As String = "U3RhclByaW50LlByaW50UHJldmlldyQ="
                Dim nameBytes As Byte() = Convert.FromBase64String(resourceName)
                resourceName = System.Text.Encoding.UTF8.GetString(nameBytes, 0, nameBytes.Length)
                Dim resourceStream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
                StringTable = PayloadDecoder.DecodePayload(97L, resourceStream)
            End If
        End Sub

        ''' <summary>
        ''' The prefix gives a byte count: a first byte below 128 is the length itself, 10 in the
        ''' top bits gives a 14-bit length over two bytes, and 11 gives a 30-bit length over four.
        ''' For example, 0x81 0x04 means 260 bytes, or 130 characters, starting two bytes on.
        ''' Results are interned.
        ''' </summary>
        Friend Shared Function GetString(ByVal index As Integer) As String
            Dim length As Integer = 0
            If (StringTable(index) And 128) = 0 Then
                length = StringTable(index)
                index += 1
            ElseIf (StringTable(index) And 64) = 0 Then
                length = (StringTable(index) And -129) << 8
                length = length Or StringTable(index + 1)
                index += 2
            Else
                length = (StringTable(index) And -193) << 24
                length = length Or (CInt(StringTable(index + 1)) << 16)
                length = length Or (CInt(StringTable(index + 2)) << 8)
                length = length Or StringTable(index + 3)
                index += 4
            End If
            If length < 1 Then Return String.Empty
            Dim value As String = System.Text.Encoding.Unicode.GetString(StringTable, index, length)
            Return String.Intern(value)
        End Function

    End Class

End Namespace
