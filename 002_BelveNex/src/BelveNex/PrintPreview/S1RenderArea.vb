Imports System.Drawing
Imports C1.C1Preview

Namespace BelveNex.PrintPreview
Public Class S1RenderArea
    Inherits C1.C1Preview.RenderArea


    Private m_CurrentStyle As Style

#Region " Properties "

    Private m_S1PrintDocument As S1PrintDocument
    ''' <summary>
    ''' The Document containing the RenderArea
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property S1PrintDocument() As S1PrintDocument
        Get
            Return m_S1PrintDocument
        End Get
        Set(ByVal Value As S1PrintDocument)
            m_S1PrintDocument = Value
        End Set
    End Property

    ''' <summary>
    ''' CurrentStyle currently applying to any objects added
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CurrentStyle() As Style
        Get
            Return m_CurrentStyle
        End Get
        Set(ByVal Value As Style)
            m_CurrentStyle = Value
        End Set
    End Property

    ''' <summary>
    ''' The width that text is measured against, in inches: the page's width inside its margins.
    ''' </summary>
    Public ReadOnly Property InchWidth() As Double
        Get
            With m_S1PrintDocument.PageLayout.PageSettings
                Return .Width.ConvertUnit(UnitTypeEnum.Inch) - .LeftMargin.ConvertUnit(UnitTypeEnum.Inch) - .RightMargin.ConvertUnit(UnitTypeEnum.Inch)
            End With
        End Get
    End Property

    ''' <summary>
    ''' The height that text is measured against, in inches: the page's height inside its margins.
    ''' </summary>
    Public ReadOnly Property InchHeight() As Double
        Get
            With m_S1PrintDocument.PageLayout.PageSettings
                Return .Height.ConvertUnit(UnitTypeEnum.Inch) - .TopMargin.ConvertUnit(UnitTypeEnum.Inch) - .BottomMargin.ConvertUnit(UnitTypeEnum.Inch)
            End With
        End Get
    End Property

#End Region

    Public Sub New()
    End Sub
    Public Sub New(ByVal doc As S1PrintDocument)
        ' Measuring and header or footer calls use this document, so the parameterless constructor
        ' leaves the area unable to measure until S1PrintDocument is set.
        m_S1PrintDocument = doc
        ''Create our own Style to use temporarily
        m_CurrentStyle = m_S1PrintDocument.Style.Children.Add
    End Sub

    ''' <summary>
    ''' Returns the height of a string, in twips.
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("Returns the height of a string, in twips.")> _
    Default Public ReadOnly Property TextHeight(ByVal Text As String) As Double
        Get
            ' This is the default property, so area("text") returns the height of "text" in
            ' CurrentStyle.
            Return CalcHeight(Text, m_CurrentStyle)
        End Get
    End Property

    ''' <summary>
    ''' Returns the width a string in twips.
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("Returns the width of a string, in twips.")> _
    Public ReadOnly Property TextWidth(ByVal Text As String) As Double
        Get
            Return CalcText(Text, CurrentStyle)
        End Get
    End Property

    ''' <summary>
    '''  Returns the height of the object in twips.
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <param name="TextStyle"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("Returns the height a string in twips.")> _
    Public Function CalcHeight(ByVal Text As String, ByVal TextStyle As C1.C1Preview.Style) As Double
        ' Both measuring methods size the text against this area's inch width and height,
        ' converted at 1440 twips per inch; a 6.5 inch width gives a bound of 9360 twips.
        Dim textObj As New RenderText(Text, TextStyle)
        ' The text object joins the document body only while it is measured, then comes straight
        ' out again, so the body's content is the same before and after the call.
        m_S1PrintDocument.Body.Children.Add(textObj)
        Dim ps As SizeD = textObj.CalcSize(Unit.Twip(Me.InchWidth * 1440), Unit.Twip(InchHeight * 1440))
        m_S1PrintDocument.Body.Children.Remove(textObj)
        Return ps.Height
    End Function

    ''' <summary>
    '''  Returns the width of the object in twips.
    ''' </summary>
    ''' <param name="Text"></param>
    ''' <param name="TextStyle"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("Returns the width of a string in twips.")> _
    Public Function CalcText(ByVal Text As String, ByVal TextStyle As C1.C1Preview.Style) As Double
        Dim retVal As Double
        Try
            Dim textObj As New RenderText(Text, TextStyle)
            m_S1PrintDocument.Body.Children.Add(textObj)
            Dim ps As SizeD = textObj.CalcSize(Unit.Twip(Me.InchWidth * 1440), Unit.Twip(InchHeight * 1440))
            m_S1PrintDocument.Body.Children.Remove(textObj)
            textObj = Nothing
            retVal = ps.Width
        Catch ex As Exception
            ' On any failure the user sees a message box and the method returns 0, because retVal
            ' is never assigned.
            MsgBox("Error in S1RenderArea.CalcText: " & vbNewLine & "Text:" & Text & vbNewLine & ex.ToString)
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' CreatePageFooter
    ''' </summary>
    ''' <param name="FooterText">String containing three text parts separated by the pipe | character</param>
    ''' <param name="style">Style to apply for the overall look of the footer</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreatePageFooter(ByVal FooterText As String, ByVal style As C1.C1Preview.Style) As RenderTable

        Dim ft As New RenderTable(1, 3)
        ' Exactly two pipes are needed, as in "Left|Page 1|Right". Any other count returns a 1x3
        ' table with no text and no style.
        Dim sA() As String = FooterText.Split(New Char() {"|"c})
        If sA.Length = 3 Then
            ft.Cells(0, 0).Text = sA(0)
            ft.Cells(0, 1).Text = sA(1)
            ft.Cells(0, 2).Text = sA(2)
            ft.Cells(0, 0).Style.TextAlignHorz = AlignHorzEnum.Left
            ft.Cells(0, 1).Style.TextAlignHorz = AlignHorzEnum.Center
            ft.Cells(0, 2).Style.TextAlignHorz = AlignHorzEnum.Right
            ' Setting both Parent and AmbientParent lets the table take every style property from
            ' the given style, not only the inherited ones.
            ft.Style.Parent = style
            ft.Style.AmbientParent = style
            If FooterText.Trim() = "" Then
            Else
                ' Draws a 20 twip (one point) dark grey rule above the footer, with 30 twips of
                ' space before it.
                ft.Style.Borders.Top = New LineDef(Unit.Twip(20), Color.DarkGray)
                ft.Style.Spacing.Top = Unit.Twip(30)
            End If
        End If
        Return ft
    End Function

    ''' <summary>
    ''' CreatePageHeader
    ''' </summary>
    ''' <param name="HeaderText">String containing three text parts separated by the pipe | character</param>
    ''' <param name="style">Style to apply for the overall look of the header</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreatePageHeader(ByVal HeaderText As String, ByVal style As C1.C1Preview.Style) As RenderTable
        Dim ft As New RenderTable(1, 3)
        ft = New RenderTable(1, 2)
        Dim sA() As String = HeaderText.Split(New Char() {"|"c})
        If sA.Length = 3 Then
            ft.Cells(0, 0).Text = sA(0)
            ft.Cells(0, 1).Text = sA(1)
            ft.Cells(0, 2).Text = sA(2)
            ft.Cells(0, 0).Style.TextAlignHorz = AlignHorzEnum.Left
            ft.Cells(0, 1).Style.TextAlignHorz = AlignHorzEnum.Center
            ft.Cells(0, 2).Style.TextAlignHorz = AlignHorzEnum.Right
            ft.Style.Parent = style
            ft.Style.AmbientParent = style
            ' Draws a 20 twip rule below the header, with 30 twips of space after it.
            ft.Style.Borders.Bottom = New LineDef(Unit.Twip(20), Color.DarkGray)
            ft.Style.Spacing.Bottom = Unit.Twip(30)
        End If
        Return ft
    End Function
    ''' <summary>
    ''' Renders text at the end of current line.
    ''' </summary>
    ''' <param name="value">value</param>
    ''' <param name="style">style</param>
    ''' <param name="paddingLeft">paddingLeft</param>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("Renders text at the end of current line.")> _
    Public Function Paragraph(ByVal value As String, ByVal style As Style, ByVal paddingLeft As C1.C1Preview.Unit) As RenderObject
        Dim renderDrop As RenderText = New RenderText(value, style)
        ' Only the text object's own style gets the padding, so the shared style passed in is left
        ' unchanged.
        renderDrop.Style.Padding.Left = paddingLeft
        Children.Add(renderDrop)
        Return renderDrop
    End Function

    ''' <summary>
    ''' Renders text at the end of current line.
    ''' </summary>
    ''' <param name="value">value</param>
    ''' <param name="paddingLeft">paddingLeft</param>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("Renders text at the end of current line.")> _
    Public Function Paragraph(ByVal value As String, ByVal paddingLeft As C1.C1Preview.Unit) As RenderObject
        Dim renderDrop As RenderText = New RenderText
        renderDrop.Text = value
        renderDrop.Style.Padding.Left = paddingLeft
        Children.Add(renderDrop)
        Return renderDrop
    End Function

    ''' <summary>
    ''' Renders text at the end of current line.
    ''' </summary>
    ''' <param name="value">value</param>
    ''' <remarks></remarks>
    <System.ComponentModel.Description("Renders text at the end of current line.")> _
    Public Function Paragraph(ByVal value As String) As RenderObject
        Dim renderDrop As RenderText = New RenderText
        renderDrop.Text = value
        Children.Add(renderDrop)
        Return renderDrop
    End Function

    Public Function Paragraph(ByVal value As String, _
                              ByVal PaddingLeft As C1.C1Preview.Unit, _
                              ByVal PaddingTop As C1.C1Preview.Unit, _
                              ByVal PaddingBottom As C1.C1Preview.Unit) As RenderObject
        Dim renderDrop As RenderText = New RenderText
        renderDrop.Text = value
        renderDrop.Style.Padding.Left = PaddingLeft
        renderDrop.Style.Padding.Top = PaddingTop
        renderDrop.Style.Padding.Bottom = PaddingBottom
        Children.Add(renderDrop)
        Return renderDrop
    End Function


    Public Function Paragraph(ByVal value As String, _
                              ByVal style As Style, _
                              ByVal PaddingLeft As C1.C1Preview.Unit, _
                              ByVal PaddingTop As C1.C1Preview.Unit, _
                              ByVal PaddingBottom As C1.C1Preview.Unit) As RenderObject
        Dim renderDrop As RenderText = New RenderText
        renderDrop.Text = value
        ' Parent and AmbientParent are both set, so the shared style supplies all properties,
        ' while the padding below stays local to this paragraph.
        renderDrop.Style.Parent = style
        renderDrop.Style.AmbientParent = style
        renderDrop.Style.Padding.Left = PaddingLeft
        renderDrop.Style.Padding.Top = PaddingTop
        renderDrop.Style.Padding.Bottom = PaddingBottom
        Children.Add(renderDrop)
        Return renderDrop
    End Function

    ''' <summary>
    ''' Renders text with an explicit Style at the end of current line.
    ''' </summary>
    ''' <param name="text">A String.</param>
    ''' <param name="style">Custom <see cref="Style"/> for text to be rendered with .  If not specified, it will be given the Ambient Style of this object.</param>
    ''' <remarks>This method may be used to add text to a paragraph.</remarks>
    Public Function Paragraph(ByVal text As String, ByVal style As C1.C1Preview.Style) As RenderObject
        Dim renderDrop As RenderText = New RenderText()
        renderDrop.Text = text
        renderDrop.Style.Parent = style
        renderDrop.Style.AmbientParent = style
        Children.Add(renderDrop)
        Return renderDrop
    End Function
    Public Function Paragraph(ByVal text As String, _
                              ByVal style As C1.C1Preview.Style, _
                              ByVal paddingTop As C1.C1Preview.Unit, _
                              ByVal paddingBottom As C1.C1Preview.Unit) As RenderObject
        Dim renderDrop As RenderText = New RenderText()
        renderDrop.Text = text
        renderDrop.Style.Parent = style
        renderDrop.Style.AmbientParent = style
        renderDrop.Style.Padding.Top = paddingTop
        renderDrop.Style.Padding.Bottom = paddingBottom
        Children.Add(renderDrop)
        Return renderDrop
    End Function

    ''' <summary>
    ''' SetPageHeaderFooter - adds a page Header and/or page footer to the document, and sets column properties.
    ''' </summary>
    ''' <param name="HeaderText">String containing three text parts separated by the pipe | character</param>
    ''' <param name="FooterText">String containing three text parts separated by the pipe | character</param>
    ''' <param name="Columns">Sets the number of columns</param>
    ''' <param name="ForceLandscape">Forces the document to print in Landscape mode</param>
    ''' <param name="StartNewPage">If the current page is empty will not suppress Row or Section Header repeats</param>
    ''' <remarks></remarks>
    Public Sub SetPageHeaderFooter(ByVal HeaderText As String, ByVal FooterText As String, ByVal Columns As Integer, ByVal ForceLandscape As Boolean, ByVal StartNewPage As Boolean)
        m_S1PrintDocument.SetPageHeaderFooter(HeaderText, FooterText, Columns, ForceLandscape, StartNewPage)
    End Sub

    Dim renderPara As RenderParagraph
    Public Sub StartParagraph(ByVal Style As C1.C1Preview.Style)
        renderPara = New RenderParagraph(Style)
    End Sub

    Public Sub RenderLine(ByVal color As System.Drawing.Color, ByVal Thickness As C1.C1Preview.Unit, ByVal PaddingTop As C1.C1Preview.Unit, ByVal PaddingBottom As C1.C1Preview.Unit)
        Dim Table As New C1.C1Preview.RenderTable
        Table.Style.Padding.Top = PaddingTop
        Table.Style.Padding.Bottom = PaddingBottom
        Table.Style.Borders.Top = New C1.C1Preview.LineDef(Thickness, color)
        m_S1PrintDocument.Body.Children.Add(Table)

    End Sub

    Public Function getStyle(ByVal StyleId As enFonts) As C1.C1Preview.Style
        Dim sSQL As String = ""
        Dim InnerStyle As C1.C1Preview.Style = Nothing
        Try
            ' The enum name is upper-cased with a fixed culture, so the lookup key does not change
            ' with the user's culture; otherwise "i" would become a dotted capital in Turkish.
            Dim strStyle As String = System.Enum.GetName(GetType(enFonts), StyleId).ToUpper(BasPrintPreviewMain._englishCulture)
            Try
                ' A failed lookup is swallowed so that the fallback names below still get a
                ' chance.
                InnerStyle = CType(Me.S1PrintDocument._fontStyles(strStyle), C1.C1Preview.Style)
            Catch : End Try
            ' Only these two names have fallbacks. Any other missing style stays Nothing.
            If InnerStyle Is Nothing Then
                Select Case strStyle
                    Case "BEARGHEAD"
                        strStyle = "BIGHEADER"
                        InnerStyle = CType(Me.S1PrintDocument._fontStyles(strStyle), C1.C1Preview.Style)
                    Case "BEARGSUBHEAD"
                        strStyle = "BIGSUBHEADER"
                        InnerStyle = CType(Me.S1PrintDocument._fontStyles(strStyle), C1.C1Preview.Style)
                End Select
            End If
        Catch ex As Exception
            BasPrintPreviewMain.ShowException(ex, sSQL)
        End Try
        ' When no style is found, the user is warned and Nothing is returned, so callers must
        ' handle a Nothing style.
        If InnerStyle Is Nothing Then
            MsgBox(String.Format("ERROR: Style for '{0}' does not exist!", StyleId), _
                   MsgBoxStyle.Exclamation)
        End If
        Return InnerStyle
    End Function
End Class
End Namespace
