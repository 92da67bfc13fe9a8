' Builds preview content for an S1PrintDocument. It measures text by briefly adding a RenderText
' to the document body and appends paragraphs as children of this area. It also makes three-part
' header and footer tables and attaches them through a layout change. Two fields hold the shared
' state: m_Doc keeps the document and the current paragraph, and m_Currstyle is the style that
' TextHeight and TextWidth measure with. Build the area with a document, or set S1PrintDocument,
' before measuring, because both measuring functions write to that document's body.
Imports C1.C1Preview

Namespace S1PrintPreviewControl
Public Class S1RenderArea
    Inherits C1.C1Preview.RenderArea

    Private m_Currstyle As C1.C1Preview.Style
    ''' <summary>
    ''' Created when the field is initialised, so every instance has a context object even when the
    ''' parameterless constructor is used; that constructor leaves m_Currstyle as Nothing.
    ''' </summary>
    Private m_Doc As New S1RenderGrid.PrintContext

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal doc As S1PrintDocument)
        MyBase.New()
        m_Doc.Document = doc
        ' Adds a new child style under the document's root style and keeps it as the measuring
        ' style, so measurements inherit the document's defaults unless CurrentStyle is replaced.
        m_Currstyle = m_Doc.Document.Style.Children.Add()
    End Sub
    <System.ComponentModel.Description("Returns the height a string in twips.")> _
    Public Function CalcHeight(ByVal Text As String, ByVal TextStyle As C1.C1Preview.Style) As Double
        Dim t As New C1.C1Preview.RenderText(Text, TextStyle)
        ' The text is attached to the body so CalcSize can resolve it against the document. It is
        ' removed straight after, so the body ends without it.
        S1PrintDocument.Body.Children.Add(t)
        CalcHeight = t.CalcSize(RenderSourceCode.Vbsrc2, RenderSourceCode.VbSrc72).Height
        S1PrintDocument.Body.Children.Remove(t)
    End Function
    <System.ComponentModel.Description("Returns the width of a string in twips.")> _
    Public Function CalcText(ByVal Text As String, ByVal TextStyle As C1.C1Preview.Style) As Double
        ' If anything in the measurement throws, a message box shows the text and the exception,
        ' and the function returns Double's default of 0.
        Try
            Dim t As New RenderText(Text, TextStyle)
            S1PrintDocument.Body.Children.Add(t)
            Dim sz As SizeD = t.CalcSize(vbsrc6, RenderSourceCode.VbSrc70)
            S1PrintDocument.Body.Children.Remove(t)
            t = Nothing
            CalcText = sz.Width
        Catch ex As Exception
            MsgBox(RenderSourceCode.Vbs2 + Text + RenderSourceCode.Vbs71 + ex.ToString)
        End Try
    End Function
    Function CreatePageFooter(ByVal FooterText As String, ByVal style As C1.C1Preview.Style) As C1.C1Preview.RenderTable
        Dim result As RenderTable = New C1.C1Preview.RenderTable(1, 3)
        ' Splitting "Left|Mid|Right" gives three parts that fill the three cells. "Page|1" gives
        ' two parts, so the table is returned empty, with no parent style, border or spacing.
        Dim parts() As String = FooterText.Split("|"c)
        If parts.Length = 3 Then
            result.Cells(0, 0).Text = parts(0)
            result.Cells(0, 1).Text = parts(1)
            result.Cells(0, 2).Text = parts(2)
            result.Cells(0, 2).Style.TextAlignHorz = AlignHorzEnum.Right
            result.Cells(0, 1).Style.TextAlignHorz = AlignHorzEnum.Center
            result.Cells(0, 0).Style.TextAlignHorz = AlignHorzEnum.Left
            ' Both the normal and the ambient parent are set, so the table takes its own
            ' properties and the inherited ones (such as font) from the style passed in.
            result.Style.Parent = style
            result.Style.AmbientParent = style
            ' A text of just "||" passes the three-part test and also this check, so a footer with
            ' empty sections still gets the top rule and spacing.
            If FooterText.Trim <> "" Then
                With result.Style.Borders
                    .Top = New C1.C1Preview.LineDef(RenderSourceCode.VbSrc7, System.Drawing.Color.DarkGray)
                End With
                With result.Style.Spacing
                    .Top = RenderSourceCode.VbsrcC
                End With
            End If
        End If
        Return result
    End Function
    Function CreatePageHeader(ByVal HeaderText As String, ByVal style As C1.C1Preview.Style) As C1.C1Preview.RenderTable
        Dim result As RenderTable = New C1.C1Preview.RenderTable(1, 3)
        result = New RenderTable(1, 2)
        ' Uses the same three-part "|" format as the footer, but draws a rule and adds spacing
        ' below the header instead of above.
        Dim parts() As String = HeaderText.Split("|"c)
        If parts.Length = 3 Then
            result.Cells(0, 0).Text = parts(0)
            result.Cells(0, 1).Text = parts(1)
            result.Cells(0, 2).Text = parts(2)
            result.Cells(0, 2).Style.TextAlignHorz = AlignHorzEnum.Right
            result.Cells(0, 1).Style.TextAlignHorz = AlignHorzEnum.Center
            result.Cells(0, 0).Style.TextAlignHorz = AlignHorzEnum.Left
            result.Style.Parent = style
            result.Style.AmbientParent = style
            With result.Style.Borders
                .Bottom = New C1.C1Preview.LineDef(vbsrcE, System.Drawing.Color.DarkGray)
            End With
            With result.Style.Spacing
                .Bottom = VbsrcE
            End With
        End If

        Return result
    End Function
    <System.ComponentModel.Description("Renders text at the end of current line.")> _
    Public Overloads Function Paragraph(ByVal value As String, ByVal style As C1.C1Preview.Style, ByVal paddingLeft As C1.C1Preview.Unit) As C1.C1Preview.RenderObject
        ' The style goes to the constructor, and the left padding is then set on that same text
        ' object's Style.
        Dim r As RenderText = New RenderText(value, style)
        With r
            .Style.Padding.Left = paddingLeft
        End With
        ' Each overload appends to this area's own children rather than to the document body, and
        ' returns the new object so callers can adjust it further.
        Me.Children.Add(r)
        Return r
    End Function
    <System.ComponentModel.Description("Renders text at the end of current line.")> _
    Public Overloads Function Paragraph(ByVal value As String, ByVal paddingLeft As C1.C1Preview.Unit) As C1.C1Preview.RenderObject
        Dim r As RenderText = New RenderText
        With r
            .Text = value
            .Style.Padding.Left = paddingLeft
        End With
        Me.Children.Add(r)
        Return r
    End Function
    <System.ComponentModel.Description("Renders text at the end of current line.")> _
    Public Overloads Function Paragraph(ByVal value As String) As C1.C1Preview.RenderObject
        Dim r As RenderText = New RenderText
        r.Text = value
        Me.Children.Add(r)
        Return r
    End Function
    Public Overloads Function Paragraph(ByVal value As String, ByVal PaddingLeft As C1.C1Preview.Unit, ByVal PaddingTop As C1.C1Preview.Unit, _
            ByVal PaddingBottom As C1.C1Preview.Unit) As C1.C1Preview.RenderObject
        Dim r As RenderText = New RenderText
        With r
            .Text = value
            .Style.Padding.Left = PaddingLeft
            .Style.Padding.Top = PaddingTop
            .Style.Padding.Bottom = PaddingBottom
            .Style.Borders.Top = New LineDef(Thickness, color)
        End With
        Me.Children.Add(r)
        Return r
    End Function
    Public Overloads Function Paragraph(ByVal value As String, ByVal style As C1.C1Preview.Style, ByVal PaddingLeft As C1.C1Preview.Unit, _
            ByVal PaddingTop As C1.C1Preview.Unit, ByVal PaddingBottom As C1.C1Preview.Unit) As C1.C1Preview.RenderObject
        Dim r As RenderText = New RenderText
        With r
            .Text = value
            .Style.Parent = style
            .Style.Parent = style
            .Style.Padding.Left = PaddingLeft
            .Style.Padding.Top = PaddingTop
            .Style.Padding.Bottom = PaddingBottom
        End With
        Me.Children.Add(r)
        Return r
    End Function
    Public Overloads Function Paragraph(ByVal text As String, ByVal style As C1.C1Preview.Style) As C1.C1Preview.RenderObject
        Dim r As RenderText = New RenderText
        With r
            .Text = text
            ' Assigning the style as Parent lets the text inherit from it, while padding and
            ' borders set later stay local to this object.
            .Style.Parent = style
            .Style.Parent = style
        End With
        Me.Children.Add(r)
        Return r
    End Function
    Public Overloads Function Paragraph(ByVal text As String, ByVal style As C1.C1Preview.Style, ByVal paddingTop As C1.C1Preview.Unit, _
            ByVal paddingBottom As C1.C1Preview.Unit) As C1.C1Preview.RenderObject
        Dim r As RenderText = New RenderText
        With r
            .Text = text
            .Style.Parent = style
            .Style.Parent = style
            .Style.Padding.Top = paddingTop
            .Style.Padding.Bottom = paddingBottom
        End With
        Me.Children.Add(r)
        Return r
    End Function
    Public Sub SetPageHeaderFooter(ByVal HeaderText As String, ByVal FooterText As String, ByVal style As C1.C1Preview.Style, _
                                ByVal Columns As Integer, ByVal ForceLandscape As Boolean, ByVal StartNewPage As Boolean)
        ' Header, footer, columns and orientation are all set on the clone, which then travels
        ' with the layout change assigned below.
        Dim cache As PageLayout = CType(Me.S1PrintDocument.PageLayout.Clone(), PageLayout)
        ' Declared as Object so the page-break and no-break layout changes can be used the same
        ' way through PageLayout, with the calls resolved at run time.
        Dim lch As Object
        If StartNewPage Then
            lch = New LayoutChangeNewPage(cache)
            ' Only the new-page variant sets Hide to True.
            lch.Hide = True
        Else
            lch = New LayoutChangeNoBreak(cache)
        End If
        cache.PageHeader = CreatePageHeader(HeaderText, style)
        cache.PageFooter = CreatePageFooter(FooterText, style)
        ' Adds one column per count; a Columns value of 0 or less adds none.
        For j As Integer = 1 To Columns
            lch.PageLayout.Columns.Add()
        Next
        If ForceLandscape Then
            lch.PageLayout.PageSettings.Landscape = True
        End If
        ' Attached as LayoutChangeBefore, so the new layout takes effect before this area is laid
        ' out.
        Me.LayoutChangeBefore = CType(lch, LayoutChangeBase)
    End Sub
    Public Sub StartParagraph(ByVal Style As C1.C1Preview.Style)
        ' Only stores the new paragraph in the shared context; it is not added to this area or to
        ' the document here.
        m_Doc.Paragraph = New C1.C1Preview.RenderParagraph(Style)
    End Sub
    Public Property CurrentStyle() As C1.C1Preview.Style
        Get
            Return m_Currstyle
        End Get
        Set(ByVal Value As C1.C1Preview.Style)
            m_Currstyle = Value
        End Set
    End Property
    Public Property S1PrintDocument() As S1PrintDocument
        Get
            Return m_Doc.Document
        End Get
        Set(ByVal Value As S1PrintDocument)
            m_Doc.Document = Value
        End Set
    End Property
    <System.ComponentModel.Description("Returns the height of a string, in twips.")> _
    Default Public ReadOnly Property TextHeight(ByVal Text As String) As Double
        Get
            TextHeight = CalcHeight(Text, m_Currstyle)
        End Get
    End Property
    Public ReadOnly Property TextWidth(ByVal Text As String) As Double
        Get
            TextWidth = CalcText(Text, m_Currstyle)
        End Get
    End Property

    Public Sub RenderLine(ByVal color As System.Drawing.Color, ByVal Thickness As Unit, ByVal PaddingTop As Unit, ByVal PaddingBottom As Unit)
        Dim sr As New RenderTable()
        With sr
            .Style.Padding.Top = PaddingTop
            .Style.Padding.Bottom = PaddingBottom
        End With
        ' The empty padded table goes into the document body rather than into this area's
        ' children.
        Me.S1PrintDocument.Body.Children.Add(sr)
    End Sub
End Class
End Namespace
