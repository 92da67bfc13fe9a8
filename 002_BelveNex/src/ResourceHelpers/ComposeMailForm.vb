Namespace ResourceHelpers

''' <summary>
''' Shows an error to the user with its details, so that they can be copied into a report.
''' </summary>
Friend Class ComposeMailForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly m_Details As New System.Windows.Forms.TextBox

    Public Sub New()
        Text = My.Application.Info.AssemblyName
        Size = New Size(520, 360)
        m_Details.Multiline = True
        m_Details.ReadOnly = True
        m_Details.ScrollBars = ScrollBars.Both
        m_Details.Dock = DockStyle.Fill
        Controls.Add(m_Details)
    End Sub

    ''' <summary>Shows the message and the exception, modally.</summary>
    Public Sub ShowError(ByVal ex As Exception, ByVal errorMessage As String)
        m_Details.Text = errorMessage & vbCrLf & vbCrLf & ex.ToString()
        ShowDialog()
    End Sub
End Class

End Namespace
