' Reports the horizontal and vertical resolution of the form's drawing surface, creating a fresh
' Graphics from the form on every read and keeping the last value in the fields.
Namespace BelveNex.PrintPreview
Public Class frmDPI
#Region "Private Data Area"

    Private m_dpi_x, m_dpi_y As Integer
    Private g As Graphics

#End Region
    Public ReadOnly Property DPIX() As Integer
        Get
            g = Me.CreateGraphics()
            m_dpi_x = g.DpiX

            Return m_dpi_x
        End Get
    End Property

    Public ReadOnly Property DPIY() As Integer
        Get
            g = Me.CreateGraphics()
            m_dpi_y = g.DpiY

            Return m_dpi_y
        End Get
    End Property
End Class
End Namespace
