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
    ''' Items must be LicenseInfo, or the cast throws. When constructed with True, items sort by
    ''' CustomerName. Otherwise they sort by Checksum.
    ''' </summary>
    Friend Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

        Dim first As LicenseInfo = CType(x, LicenseInfo)
        Dim second As LicenseInfo = CType(y, LicenseInfo)

        If Me._sortByName Then
            Compare = String.Compare(first.CustomerName, second.CustomerName)
        Else
            Compare = first.Checksum.CompareTo(second.Checksum)

            If Compare = 0 Then
                Compare = first.Checksum.CompareTo(second.Checksum)
            End If
        End If

    End Function

#End Region

End Class
End Namespace
