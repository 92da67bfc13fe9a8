Imports System.Collections

Namespace CodePrinting
Friend Class ComponentSortComparer
    Implements IComparer

#Region " Variables "

    Private _sortByName As Boolean

#End Region

#Region " Constructor "

    ''' <summary>
    ''' The sort mode is fixed for this comparer's lifetime.
    ''' </summary>
    Friend Sub New(ByVal sortByName As Boolean)

        Me._sortByName = sortByName

    End Sub

#End Region

#Region " IComparer Implementations"

    ''' <summary>
    ''' Items must be ProcedureInfo, or the cast throws. When constructed with True, items sort by
    ''' Name. Otherwise they sort by StartLine.
    ''' </summary>
    Friend Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

        Dim first As ProcedureInfo = CType(x, ProcedureInfo)
        Dim second As ProcedureInfo = CType(y, ProcedureInfo)

        If Me._sortByName Then
            Compare = String.Compare(first.Name, second.Name)
        Else
            Compare = first.StartLine.CompareTo(second.StartLine)

            If Compare = 0 Then
                Compare = first.StartLine.CompareTo(second.StartLine)
            End If
        End If

    End Function

#End Region

End Class
End Namespace
