' Hosts the Windows Forms S1PrintPreviewControl inside a WPF user control through a
' WindowsFormsHost added to grdPrintPreviewControl, with the toolbars hidden. The hosted control
' is exposed through a read-only property.
Imports BelveNex.PrintPreview
Imports System.Windows.Forms.Integration
Imports System.Windows.Forms

Namespace VBAcodePrint
Partial Public Class ucPrintPreviewControl : Inherits System.Windows.Controls.UserControl

    Private WithEvents m_PrintPreviewControl As S1PrintPreviewControl

    Public Sub New()

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Must follow InitializeComponent, which creates the grid that the host is added to.
        Me.InitializePreviewHost()

    End Sub

    Private Sub InitializePreviewHost()

        Dim o_windowsFormsHost1 As New WindowsFormsHost()
        m_PrintPreviewControl = New S1PrintPreviewControl()

        o_windowsFormsHost1.Child = m_PrintPreviewControl

        m_PrintPreviewControl.ShowToolBars = False

        grdPrintPreviewControl.Children.Add(o_windowsFormsHost1)

    End Sub

    Public ReadOnly Property S1PrintPreviewControl As S1PrintPreviewControl
        Get
            Return m_PrintPreviewControl
        End Get
    End Property

    ''' <summary>
    ''' Depth-first search that tests each child before descending into it. It returns the first
    ''' control in Controls order whose type is assignable to controlType, or Nothing if none
    ''' matches.
    ''' </summary>
    Private Function FindChildControl(ByVal parent As Control,
                                      ByVal controlType As Type) As Control

        Dim found As Control

        For Each child As Control In parent.Controls

            If controlType.IsAssignableFrom(child.GetType()) Then Return child
            found = FindChildControl(child, controlType)
            If found IsNot Nothing Then Return found
        Next

        Return Nothing

    End Function

End Class
End Namespace
