' Holds drawing and layout values, with C1Preview style, polygon, paragraph and table references,
' as plain Friend fields and no logic of its own.
Namespace My
Partial Friend Class MyApplication

    ''' <summary>
    ''' Any code in the assembly reads and writes these fields directly; nothing checks ranges or
    ''' Nothing.
    ''' </summary>
    Friend NotInheritable Class RenderState

#Region "Fields"

        Friend FillColor As System.Drawing.Color
        Friend ItemIndex As Integer
        Friend Scale As Double
        Friend Offset As Integer
        Friend ShadowColor As System.Drawing.Color
        Friend Length As Integer
        Friend Picture As System.Drawing.Image
        Friend Spacing As Integer
        Friend Ratio As Double
        Friend Position As Integer
        Friend Style As C1.C1Preview.Style
        Friend BackgroundImage As System.Drawing.Image
        Friend IsVisible As Boolean
        Friend IsSelected As Boolean
        Friend Timestamp As Long
        Friend IsLocked As Boolean
        Friend Polygon As C1.C1Preview.RenderPolygon
        Friend Paragraph As C1.C1Preview.RenderParagraph
        Friend Table As C1.C1Preview.RenderTable
        Friend Level As Integer
        Friend IsEnabled As Boolean

#End Region

        ''' <summary>
        ''' Leaves every field at its default: 0, False, Color.Empty, or Nothing for images and
        ''' C1Preview objects.
        ''' </summary>
        Friend Sub New()
        End Sub

    End Class

End Class
End Namespace
