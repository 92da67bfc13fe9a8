Imports BelveNex.PrintPreview
Imports C1.C1Preview

Namespace PrintPreview

    Public Class PrintDocumentTests

        ''' <summary>
        ''' The cast has no type check, so an object that is not RenderText fails the test with an
        ''' InvalidCastException instead of an assertion message.
        ''' </summary>
        Private Shared Function TextOf(ByVal ro As RenderObject) As String
            Return CType(ro, RenderText).Text
        End Function

        <Fact>
        Public Sub DocumentsCombineInAMultiDocumentAndGenerateTheirPages()
            Dim first As New S1PrintDocument()
            first.Body.Children.Add(New RenderText("Sub Main()"))
            Dim breakBefore As New RenderText("End Sub")
            ' This page break splits first over two pages, which the PageCount of 2 below relies
            ' on.
            breakBefore.BreakBefore = BreakEnum.Page
            first.Body.Children.Add(breakBefore)
            Dim second As New S1PrintDocument()
            second.Body.Children.Add(New RenderText("Option Explicit"))
            Dim multi As New S1MultiDocument()
            multi.AddDocument(first, False)
            ' Adding second at index 0 puts it ahead of first in Items, so Items(0) is second even
            ' though it was added last.
            multi.AddDocument(second, 0, True)

            ' Every assertion below reads the state left after Generate has laid out both
            ' documents.
            multi.Generate()

            Assert.True(multi.Ready)
            Assert.Same(second, multi.Items(0).Document)
            Assert.Equal(1, second.PageCount)
            Assert.Equal(2, first.PageCount)
            ' EnsureEvenPages appends the two empty objects whose script pads the document to an even
            ' page count; the stand-in runs no script, so it adds no page.
            Assert.Equal(3, second.Body.Children.Count)
        End Sub

        <Fact>
        Public Sub APrinterNameSetOnTheMultiDocumentIsKept()
            Dim multi As New S1MultiDocument()

            ' Only the round trip is checked: the getter must return exactly the string given to
            ' the setter.
            multi.Printer = "Office Laser"

            Assert.Equal("Office Laser", multi.Printer)
        End Sub

        <Fact>
        Public Sub ParagraphsAreLaidIntoTheAreaWithTheirStyleAndPadding()
            Dim doc As New S1PrintDocument()
            Dim area As New S1RenderArea(doc)
            ' The new style is a child of the document style, and only FontBold is set on it,
            ' which is the property checked below.
            Dim bold As Style = doc.Style.Children.Add()
            bold.FontBold = True

            ' Paragraph appends the text to the area as a child and returns it, with the style
            ' applied and the 0.5 inch value stored as its left padding.
            Dim ro As RenderObject = area.Paragraph("Public Sub Run()", bold, New Unit(0.5, UnitTypeEnum.Inch))

            Assert.Same(ro, area.Children(0))
            Assert.Equal("Public Sub Run()", TextOf(ro))
            Assert.True(ro.Style.FontBold)
            ' ConvertUnit turns the stored Unit into inches, so the check holds whatever unit the
            ' padding is kept in.
            Assert.Equal(0.5, ro.Style.Padding.Left.ConvertUnit(UnitTypeEnum.Inch))
        End Sub

        <Fact>
        Public Sub ALineIsARuleOfItsColourAndThickness()
            Dim doc As New S1PrintDocument()
            Dim area As New S1RenderArea(doc)

            ' The 2 pt value is the thickness that is checked below. The rule lands in doc.Body as
            ' the top border of that object, not in area.Children.
            area.RenderLine(Color.Navy, New Unit(2, UnitTypeEnum.Point), New Unit(1, UnitTypeEnum.Point), New Unit(1, UnitTypeEnum.Point))

            Dim rule As LineDef = doc.Body.Children(0).Style.Borders.Top
            Assert.Equal(Color.Navy, rule.Color)
            Assert.Equal(2.0, rule.Width.ConvertUnit(UnitTypeEnum.Point))
        End Sub

        <Fact>
        Public Sub TextIsMeasuredInTwipsAndLeavesTheBodyAsItWas()
            Dim doc As New S1PrintDocument()
            Dim area As New S1RenderArea(doc)

            Dim shortWidth As Double = area.TextWidth("Dim")
            Dim longWidth As Double = area.TextWidth("Dim lngCounter As Long")

            Assert.True(shortWidth > 0)
            ' The long text has 22 characters against 3, so a width of more than three times is a
            ' loose bound that leaves room for differences between fonts.
            Assert.True(longWidth > shortWidth * 3)
            ' Indexing the area with a string also gives a width in twips. At 1440 twips per inch,
            ' 100 twips is only about 0.07 inch for three characters.
            Assert.True(area("Dim") > 100)
            ' Measuring must not leave anything in the document, so the body still has no
            ' children.
            Assert.Equal(0, doc.Body.Children.Count)
        End Sub

        <Fact>
        Public Sub FooterTemplateSplitsIntoThreeAlignedCells()
            Dim doc As New S1PrintDocument()
            Dim area As New S1RenderArea(doc)

            ' The template is split on '|' into left, centre and right cells, and [[PageNo]] stays
            ' as literal text in the middle cell.
            Dim footer As RenderTable = area.CreatePageFooter("Module1|Page [[PageNo]]|2026", doc.Style)

            Assert.Equal("Module1", TextOf(footer.Cells(0, 0).RenderObject))
            Assert.Equal("Page [[PageNo]]", TextOf(footer.Cells(0, 1).RenderObject))
            Assert.Equal(AlignHorzEnum.Right, footer.Cells(0, 2).Style.TextAlignHorz)
            ' A valid three-part template also gives the footer a top rule.
            Assert.NotNull(footer.Style.Borders.Top)
        End Sub

        <Fact>
        Public Sub FooterTemplateWithoutThreePartsGivesNoTextOrRule()
            Dim area As New S1RenderArea(New S1PrintDocument())

            ' With two parts instead of three, no cell text and no top rule are set, and a Nothing
            ' style is accepted in this case.
            Dim twoParts As RenderTable = area.CreatePageFooter("Module1|Page", Nothing)

            Assert.Null(twoParts.Cells(0, 0).RenderObject)
            Assert.Null(twoParts.Style.Borders.Top)
        End Sub

        <Fact>
        Public Sub NumericColoursAreReadAsWin32Values()
            Dim doc As New S1PrintDocument()

            ' The leading space is tolerated. As a Win32 value 0x00BBGGRR, 255 is 0x0000FF, which
            ' is red in the low byte, and 16711680 is 0xFF0000, which is blue in the high byte.
            Dim red As Color = doc.TranslateColor(" 255")
            Dim blue As Color = doc.TranslateColor("16711680")

            ' ToArgb is compared because Color equality also compares names, so a color built from
            ' a number would not equal the named Color.Red.
            Assert.Equal(Color.Red.ToArgb(), red.ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), blue.ToArgb())
        End Sub

        <Fact>
        Public Sub GridHeadingsAndDataFillTheirRows()
            Dim doc As New S1PrintDocument()
            Dim grid As New S1RenderGrid(doc)

            ' A leading '!' marks a heading that is rotated 90 degrees, and the mark is removed
            ' from its text.
            grid.ColumnHeadings("Name", "!Lines")
            ' Rows are split on vbLf and cells on '|'. The data starts at row 1 because row 0
            ' holds the headings.
            grid.FillCells("Module1|42" & vbLf & "Helper|3")

            Assert.Equal("Name", TextOf(grid.Cells(0, 0).RenderObject))
            Assert.Equal(90.0, grid.Cells(0, 1).RenderObject.Style.TextAngle)
            Assert.Equal("Lines", TextOf(grid.Cells(0, 1).RenderObject))
            Assert.Equal("Module1", TextOf(grid.Cells(1, 0).RenderObject))
            Assert.Equal("42", TextOf(grid.Cells(1, 1).RenderObject))
            Assert.Equal("Helper", TextOf(grid.Cells(2, 0).RenderObject))
            Assert.Equal("3", TextOf(grid.Cells(2, 1).RenderObject))
        End Sub

        <Fact>
        Public Sub AnInsertedRowIsAddedAtTheEndAndTakesTheNextCells()
            Dim doc As New S1PrintDocument()
            ' This grid gets no headings, so its first inserted row is row 0.
            Dim empty As New S1RenderGrid(doc)
            Dim grid As New S1RenderGrid(doc)
            grid.ColumnHeadings("Name", "Lines")
            grid.FillCells("Module1|42")

            empty.InsertRow()
            empty.AppendCellText("Sheet1")
            grid.InsertRow()
            ' InsertRow appends row 2 after the headings and Module1 and makes it CurrentRow.
            ' AppendCellText then fills that row's cells from the left.
            grid.AppendCellText("Helper", "3")

            Assert.Equal("Sheet1", TextOf(empty.Cells(0, 0).RenderObject))
            Assert.Equal(3, grid.Rows.Count)
            Assert.Equal("Module1", TextOf(grid.Cells(1, 0).RenderObject))
            Assert.Equal("Helper", TextOf(grid.Cells(2, 0).RenderObject))
            Assert.Same(grid.Rows(2), grid.CurrentRow)
        End Sub

    End Class

End Namespace
