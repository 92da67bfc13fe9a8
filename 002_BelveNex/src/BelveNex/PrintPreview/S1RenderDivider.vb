' Holds the settings for a divider between printed sections: its kind, plus a line color and
' thickness. The Dispose pattern is implemented, but no resources are released.
Imports System
Imports System.Drawing
Imports System.Drawing.Printing

Imports C1.C1Report
Imports C1.C1Preview

Namespace BelveNex.PrintPreview
Public Class S1RenderDivider


    Implements IDisposable

#Region " 구분선 종류 "

    ''' <summary>
    ''' MIN and MAX mark the bounds of the range, so the usable kinds are the values between them, 1
    ''' through 3.
    ''' </summary>
    Public Enum DIVIDER_Kind
        MIN = 0                 ' 최소범위
        DIVIDER_NONE = 1
        DIVIDER_LINE = 2
        DIVIDER_NEW_PAGE = 3
        MAX = 4                 ' 최대범위
    End Enum

#End Region


#Region " 초기화 "

    Public Sub New()
    End Sub

#End Region

#Region " 접근자 "

    Public Property Kind() As DIVIDER_Kind

    Public Property LineColor() As Color

    Public Property LineThickness() As Single

#End Region

#Region " IDisposable 구현 "

    Private mIsDisposed As Boolean

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not mIsDisposed Then
            If disposing Then

            End If

        End If
        mIsDisposed = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
End Namespace
