Imports System.Windows.Controls

Namespace VBAcodePrint
''' <summary>
''' The About window's purchase button, shown to unregistered users.
''' </summary>
Public Class ucBuyNow
    Inherits Button

    Public Sub New()
        Content = "Buy now"
        Padding = New System.Windows.Thickness(10, 0, 10, 0)
    End Sub
End Class
End Namespace
