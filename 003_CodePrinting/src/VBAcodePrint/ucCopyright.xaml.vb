' User control whose hyperlink handler opens the clicked link's absolute URI with Process.Start.
' It marks the navigation event as handled so it is not routed any further.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Navigation

Namespace VBAcodePrint
<ContentProperty("")>
Partial Public Class ucCopyright : Inherits UserControl

    Private Sub hyperlink_RequestNavigate(ByVal sender As Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)

        Dim uri As String = e.Uri.AbsoluteUri

        Process.Start(New ProcessStartInfo(uri))

        e.Handled = True

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

End Class

End Namespace
