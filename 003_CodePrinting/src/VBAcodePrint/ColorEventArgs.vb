' Carries one Color as event data, set only by the constructor and exposed through a read-only
' property.
Imports System.ComponentModel

Namespace BelveNex.ColorPicker
Public Class ColorEventArgs
    Inherits EventArgs

    Private cp As Color
    Public ReadOnly Property color() As Color
        Get
            ' Assigning to the property name sets its return value.
            color = cp
        End Get
    End Property

    Public Sub New(ByVal newcolor As Color)
        cp = newcolor
    End Sub

End Class
End Namespace
