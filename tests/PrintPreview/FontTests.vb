Imports BelveNex.PrintPreview

Namespace PrintPreview

    Public Class FontTests

        <Fact>
        Public Sub ColourModeChoosesTheCustomOrTheEditorFonts()
            Dim fonts As New clsFonts()
            ' The items are captured before any mode change so that Assert.Same can check that
            ' switching back returns this very instance rather than a new one.
            Dim custom As clsFontItems = fonts.CurrentFontItems

            fonts.ColorUsing = enColorUsing.PRINTER_FONTS_AND_COLORS
            Assert.Same(fonts.EditorFontItems, fonts.CurrentFontItems)
            fonts.ColorUsing = enColorUsing.BySuppliedColor
            Assert.Same(custom, fonts.CurrentFontItems)
        End Sub

    End Class

End Namespace
