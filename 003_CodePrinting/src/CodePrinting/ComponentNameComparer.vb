' Orders ComponentInfo items by ComponentName. Items of any other type make the cast throw.
Imports System.Collections

Namespace CodePrinting
Friend Class ComponentNameComparer
    Implements IComparer

    Friend Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim first As ComponentInfo = CType(x, ComponentInfo)
        Dim second As ComponentInfo = CType(y, ComponentInfo)
        ' String.Compare is culture-sensitive and case-sensitive here, and a Nothing name sorts
        ' before any other name.
        Return String.Compare(first.ComponentName, second.ComponentName)
    End Function

End Class
End Namespace
