' Form that reports screen resolution in dots per inch: each DpiX or DpiY read creates a temporary
' Graphics for the form, converts its Single value to Integer, caches it in a field and returns
' it.
Imports System.Windows.Forms

Namespace CodePrinting
Friend Class MainForm

    Private _dpiY As Integer
    Private _dpiX As Integer

    Private Sub MergeParamForm(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown

    End Sub
#Region "Properties"
    Friend ReadOnly Property DpiX() As Integer
        Get
            Using gr As System.Drawing.Graphics = CreateGraphics()
                Me._dpiX = gr.DpiX
            End Using
            Return Me._dpiX
        End Get
    End Property

    Friend ReadOnly Property DpiY() As Integer
        Get
            Using gr As System.Drawing.Graphics = CreateGraphics()
                Me._dpiY = gr.DpiY
            End Using
            Return Me._dpiY
        End Get
    End Property

#End Region
End Class
End Namespace
