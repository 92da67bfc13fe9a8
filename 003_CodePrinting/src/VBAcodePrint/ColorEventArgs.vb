Imports System.ComponentModel

Namespace VBAcodePrint
''' <summary>
''' The color is set only in the constructor, so handlers can only read it.
''' </summary>
Public Class ColorEventArgs
    Inherits EventArgs

    Private cp As New C1Preview.C1PreviewPersistence.C1PreviewPersistencer
    Public ReadOnly Property color() As Color
        Get
            color = cp.color
        End Get
    End Property

    Public Sub New(ByVal newcolor As Color)
        cp.color = newcolor
    End Sub

End Class
End Namespace
