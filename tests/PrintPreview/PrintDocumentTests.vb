Imports BelveNex.PrintPreview
Imports C1.C1Preview

Namespace PrintPreview

    Public Class PrintDocumentTests

        <Fact>
        Public Sub DocumentsCombineInAMultiDocumentAndGenerateTheirPages()
            Dim first As New S1PrintDocument()
            first.Body.Children.Add(New RenderText("Sub Main()"))
            Dim second As New S1PrintDocument()
            second.Body.Children.Add(New RenderText("End Sub"))
            Dim multi As New S1MultiDocument()
            multi.AddDocument(first, False)
            multi.AddDocument(second, False)

            multi.Generate()

            Assert.Equal(2, multi.Items.Count)
            Assert.True(multi.Ready)
        End Sub

    End Class

End Namespace
