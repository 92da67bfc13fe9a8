Imports CodePrinting

Namespace CodePrintingTests

    Public Class OptionsTests

        <Fact>
        Public Sub ColoursAreStoredAsWin32Values()
            Dim options As New AppOptions2()

            ' A Win32 COLORREF keeps red in the low byte and blue in the third byte, so pure red
            ' is 255 and pure blue is &HFF0000.
            Assert.Equal(255UI, options.ColorToUInt(Color.Red))
            Assert.Equal(&HFF0000UI, options.ColorToUInt(Color.Blue))
        End Sub

    End Class

End Namespace
