Imports System.Windows
Imports System.Windows.Controls

Namespace VBAcodePrint
''' <summary>
''' Shows how far the documents are paginated, with a Cancel button that the job polls through
''' Cancelled.
''' </summary>
Public Class GenerateProgressWindow
    Inherits Window

    Private ReadOnly lblProgress As New TextBlock With {.Margin = New Thickness(10)}
    Private ReadOnly prgProgress As New ProgressBar With {.Minimum = 0, .Maximum = 1, .Height = 18, .Margin = New Thickness(10, 0, 10, 10)}
    Private m_Cancelled As Boolean

    Public Sub New()
        Title = "Generating"
        Width = 360
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterScreen
        Dim btnCancel As New Button With {.Content = "Cancel", .Width = 90, .Margin = New Thickness(10), .HorizontalAlignment = HorizontalAlignment.Right}
        AddHandler btnCancel.Click, Sub() m_Cancelled = True
        Dim panel As New StackPanel
        panel.Children.Add(lblProgress)
        panel.Children.Add(prgProgress)
        panel.Children.Add(btnCancel)
        Content = panel
    End Sub

    ''' <summary>True once the user has pressed Cancel.</summary>
    Public ReadOnly Property Cancelled As Boolean
        Get
            Return m_Cancelled
        End Get
    End Property

    ''' <summary>Shows the text and the fraction done (0 to 1).</summary>
    Public Sub ProgressValue(ByVal text As String, ByVal value As Single)
        lblProgress.Text = text
        prgProgress.Value = Math.Max(0, Math.Min(1, value))
    End Sub
End Class
End Namespace
