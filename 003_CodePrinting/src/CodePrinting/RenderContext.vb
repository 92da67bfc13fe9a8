' Groups a render area with its first and last page, a sorted list, a name and a key.
Imports BelveNex.PrintPreview

Namespace CodePrinting
Friend Class RenderContext

    Friend RenderArea As S1RenderArea
    Friend StartPage As Integer
    Friend EndPage As Integer
    Friend SortedEntries As SortedList
    Friend Name As String
    Friend Key As String

End Class
End Namespace
