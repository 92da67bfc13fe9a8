Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Namespace VBAcodePrint
''' <summary>
''' A number box with up and down buttons. The value stays between Minimum and Maximum, is
''' rounded to DecimalPlaces, and each change raises ValueChanged.
''' </summary>
Public Class ucWpfNumericUpDown
    Inherits UserControl

    Public Delegate Sub ValueChangedHandler(ByVal newValue As Decimal)
    Public Event ValueChanged As ValueChangedHandler

    Private ReadOnly txtValue As New TextBox With {.VerticalContentAlignment = VerticalAlignment.Center, .MinWidth = 40}
    Private m_Value As Decimal
    Private m_DecimalPlaces As Integer

    Public Sub New()
        Dim btnUp As New RepeatButton With {.Content = "▲", .FontSize = 6}
        Dim btnDown As New RepeatButton With {.Content = "▼", .FontSize = 6}
        AddHandler btnUp.Click, Sub() Value = m_Value + Increment
        AddHandler btnDown.Click, Sub() Value = m_Value - Increment
        AddHandler txtValue.LostFocus, AddressOf ReadText
        Dim buttons As New UniformGrid With {.Rows = 2, .Columns = 1}
        buttons.Children.Add(btnUp)
        buttons.Children.Add(btnDown)
        Dim panel As New DockPanel
        DockPanel.SetDock(buttons, Dock.Right)
        panel.Children.Add(buttons)
        panel.Children.Add(txtValue)
        Content = panel
        ShowValue()
    End Sub

    Public Property Minimum As Decimal = 0
    Public Property Maximum As Decimal = 100
    Public Property Increment As Decimal = 1

    Public Property DecimalPlaces As Integer
        Get
            Return m_DecimalPlaces
        End Get
        Set(ByVal value As Integer)
            m_DecimalPlaces = value
            ShowValue()
        End Set
    End Property

    Public Property Value As Decimal
        Get
            Return m_Value
        End Get
        Set(ByVal newValue As Decimal)
            newValue = Math.Round(Math.Min(Maximum, Math.Max(Minimum, newValue)), m_DecimalPlaces)
            Dim changed As Boolean = newValue <> m_Value
            m_Value = newValue
            ShowValue()
            If changed Then RaiseEvent ValueChanged(m_Value)
        End Set
    End Property

    Private Sub ShowValue()
        txtValue.Text = m_Value.ToString("F" & m_DecimalPlaces)
    End Sub

    Private Sub ReadText(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim typed As Decimal
        If Decimal.TryParse(txtValue.Text, typed) Then Value = typed Else ShowValue()
    End Sub
End Class
End Namespace
