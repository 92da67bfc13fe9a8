' Supporting types for the print options window: a combo entry that displays its name while
' carrying a separate value, and border settings pairing a thickness string with a brush, held in
' a list wrapper. ResetStyle regenerates the preview by calling GeneratePreview with False.
Imports System.Windows.Media

Namespace VBAcodePrint
  Partial Friend Class PrintOptionsWindow
    Inherits System.Windows.Window

    Private Sub ResetStyle()
      GeneratePreview(False)
    End Sub

    Private Class ComboItem
      Private ReadOnly _value As String
      Private ReadOnly _name As String

      Public Sub New(ByVal name As String, ByVal value As String)
        _name = name
        _value = value
      End Sub

      Friend ReadOnly Property Value As String
        Get
          Return _value
        End Get
      End Property

      ''' <summary>
      ''' Returning the name makes a combo box show it, while Value holds the stored string.
      ''' </summary>
      Public Overrides Function ToString() As String
        Return _name
      End Function
    End Class

    Friend Class BorderSettingList
      Friend Sub New()
        Source = New List(Of BorderSetting)
      End Sub

      Friend Property Source As List(Of BorderSetting)
    End Class

    ''' <summary>
    ''' As a structure, each BorderSetting is copied on assignment.
    ''' </summary>
    Friend Structure BorderSetting
      Friend Sub New(ByVal thickness As String, ByVal color As SolidColorBrush)
        Me.Thickness = thickness
        Me.Color = color
      End Sub

      Friend Property Thickness As String
      Friend Property Color As SolidColorBrush
    End Structure

  End Class
End Namespace
