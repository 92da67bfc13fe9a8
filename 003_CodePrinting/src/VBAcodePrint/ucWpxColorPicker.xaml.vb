' Hosts a Windows Forms color picker inside a WPF grid through a WindowsFormsHost, passing its
' System.Drawing color through a property and re-raising its change notifications as this
' control's ColorChanged event.
Imports System.Drawing
Imports System.Windows.Controls
Imports System.Windows.Forms.Integration
Imports BelveNex.ColorPicker

Namespace VBAcodePrint
Public Class ucWpxColorPicker
    Private clr As ColorPicker

    Public Event ColorChanged(c As Color)

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddCtrls()

    End Sub
    ''' <summary>
    ''' Must run after InitializeComponent, because grdColorPicker only exists once the XAML has
    ''' loaded.
    ''' </summary>
    Private Sub AddCtrls()
        Dim host = New WindowsFormsHost()



        clr = New ColorPicker()
        AddHandler clr.ColorChanged, AddressOf clrColorChanged
        clr.Appearance = ColorPicker.ColorPickerAppearance.Standard
        host.Child = clr
        grdColorPicker.Children.Add(host)
    End Sub
    ''' <summary>
    ''' Reads and writes go straight to the hosted picker.
    ''' </summary>
    Public Property Color As Color
        Get
            Return clr.Color
        End Get
        Set(value As Color)
            clr.Color = value
        End Set
    End Property

    ''' <summary>
    ''' Forwards only the new color, not the sender.
    ''' </summary>
    Private Sub clrColorChanged(sender As Object, e As BelveNex.ColorPicker.ColorEventArgs)
        RaiseEvent ColorChanged(e.Color)
    End Sub

End Class
End Namespace
