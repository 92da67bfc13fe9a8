Imports CodePrinting

Namespace CodePrintingTests

    Public Class ComparerTests

        <Fact>
        Public Sub ComponentsSortByNameWithAMissingNameFirst()
            ' The components are listed as Sheet1, a missing name and Module1. After the sort the
            ' missing name must come first and the other two follow in name order, so the comparer
            ' has to place Nothing before any string.
            Dim components As New ArrayList From {
                New ComponentInfo With {.ComponentName = "Sheet1"},
                New ComponentInfo With {.ComponentName = Nothing},
                New ComponentInfo With {.ComponentName = "Module1"}}

            components.Sort(New ComponentNameComparer())

            Assert.Null(CType(components(0), ComponentInfo).ComponentName)
            Assert.Equal("Module1", CType(components(1), ComponentInfo).ComponentName)
            Assert.Equal("Sheet1", CType(components(2), ComponentInfo).ComponentName)
        End Sub

        <Fact>
        Public Sub ProceduresSortByNameOrByStartLine()
            Dim a As New ProcedureInfo With {.Name = "Zed", .StartLine = 1}
            Dim b As New ProcedureInfo With {.Name = "Amy", .StartLine = 9}

            ' a has the later name but the earlier start line. With True the comparer orders by
            ' name (Zed after Amy, so positive), and with False it orders by start line (1 before
            ' 9, so negative).
            Assert.True(New ComponentSortComparer(True).Compare(a, b) > 0)
            Assert.True(New ComponentSortComparer(False).Compare(a, b) < 0)
        End Sub

    End Class

End Namespace
