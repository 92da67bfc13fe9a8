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

    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

    End Sub

End Class
End Namespace
