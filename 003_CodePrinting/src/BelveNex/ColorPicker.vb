Imports System.Windows.Forms

Namespace BelveNex.ColorPicker

''' <summary>
''' A Windows Forms colour picker: a swatch of the current colour that opens the colour dialog
''' when clicked, and raises ColorChanged when the user picks another colour.
''' </summary>
Public Class ColorPicker
    Inherits Control

    Public Enum ColorPickerAppearance
        Standard
    End Enum

    Private m_Color As Color = Color.Black

    Public Event ColorChanged As EventHandler(Of ColorEventArgs)

    Public Sub New()
        SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
        Size = New Size(60, 22)
    End Sub

    Public Property Appearance As ColorPickerAppearance

    Public Property Color As Color
        Get
            Return m_Color
        End Get
        Set(ByVal value As Color)
            ' Assigning the colour already held returns here, so there is no repaint and no
            ' ColorChanged. Any other value, set from code or from the dialog, raises the event
            ' after the swatch is invalidated.
            If value = m_Color Then Return
            m_Color = value
            Invalidate()
            RaiseEvent ColorChanged(Me, New ColorEventArgs(value))
        End Set
    End Property

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        ' The dialog opens on the current colour. Cancel changes nothing, and OK goes through the
        ' Color property, so choosing the same colour raises no event.
        Using dialog As New ColorDialog With {.Color = m_Color, .FullOpen = True}
            If dialog.ShowDialog(Me) = DialogResult.OK Then Color = dialog.Color
        End Using
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Using fill As New SolidBrush(m_Color)
            e.Graphics.FillRectangle(fill, ClientRectangle)
        End Using
        ' One pixel comes off each size because DrawRectangle's right and bottom edges fall at x
        ' plus width, which would be outside the client area.
        e.Graphics.DrawRectangle(Pens.Gray, 0, 0, Width - 1, Height - 1)
        MyBase.OnPaint(e)
    End Sub
End Class

End Namespace
