Imports System.Windows.Controls

Namespace VBAcodePrint
Partial Public Class ucWindowTitle : Inherits UserControl

    ''' <summary>
    ''' Backed by lblVersion.Content rather than a field, so any change to that label changes this
    ''' value too.
    ''' </summary>
    Public Property Version As String
        Get
            Return CStr(lblVersion.Content)
        End Get
        Set(value As String)
            lblVersion.Content = value
        End Set
    End Property

    ''' <summary>Shows the product name and version line.</summary>
    Public Property ShowName As Boolean
        Get
            Return lblVersion.Visibility = System.Windows.Visibility.Visible
        End Get
        Set(value As Boolean)
            lblVersion.Visibility = If(value, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
        End Set
    End Property

    ''' <summary>Set by windows that show the copyright in their title.</summary>
    Public Property ShowCopyright As Boolean

    ''' <summary>Set by pop-up windows, which have no title bar of their own.</summary>
    Public Property IsPopupWindow As Boolean

    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

    End Sub

End Class
End Namespace
