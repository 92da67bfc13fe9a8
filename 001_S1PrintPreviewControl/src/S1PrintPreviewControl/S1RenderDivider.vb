Option Strict On

Imports C1.C1Preview
Imports System.Drawing

Namespace S1PrintPreviewControl
''' <summary>
''' Render "a divider object"
''' </summary>
Public Class S1RenderDivider
    Implements IDisposable
    ''' <summary>
    ''' MIN and MAX bound the real kinds, 1 to 3, and are not kinds themselves.
    ''' </summary>
    Public Enum DIVIDER_Kind
        MIN = 0
        DIVIDER_NONE = 1
        DIVIDER_LINE = 2
        DIVIDER_NEW_PAGE = 3
        MAX = 4

    End Enum

    ''' <summary>
    ''' Nothing is set here, so Kind starts at MIN (0), LineColor at Color.Empty and LineThickness
    ''' at 0.
    ''' </summary>
    Public Sub New()
        ' None
    End Sub
#Region "---Properties---"
    ''' <summary>
    ''' Kind of divider
    ''' </summary>
    Public Property Kind As DIVIDER_Kind
        Get
            Return m_Type
        End Get
        Set(ByVal value As DIVIDER_Kind)
            ' No range check, so MIN, MAX or any cast integer is stored as given.
            m_Type = value
        End Set
    End Property
    Public Property LineColor As Color
        Get
            Return m_LineColor
        End Get
        Set(ByVal value As Color)
            m_LineColor = value
        End Set
    End Property
    ''' <summary>
    ''' Thickness of line
    ''' </summary>
    Public Property LineThickness As Single
        Get
            Return m_LineThickness
        End Get
        Set(ByVal value As Single)
            ' Stored unchecked, so a zero or negative thickness is kept.
            m_LineThickness = value
        End Set
    End Property
#End Region
#Region "---Members---"
    ''' <summary>
    ''' Kind
    ''' </summary>
    Private m_Type As DIVIDER_Kind
    ''' <summary>
    ''' Line color
    ''' </summary>
    Private m_LineColor As Color
    ''' <summary>
    ''' Line width
    ''' </summary>
    Private m_LineThickness As Single

#End Region


#Region "IDisposable Support"
    Private m_disposed As New S1RenderArea.StateHolder()
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not m_disposed.Enabled Then
            If disposing Then
            End If
        End If
        ' Set on every call, so a repeated Dispose skips the block above.
        m_disposed.Enabled = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
End Namespace
