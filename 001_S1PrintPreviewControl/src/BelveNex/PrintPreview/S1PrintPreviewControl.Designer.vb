Namespace BelveNex.PrintPreview
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class S1PrintPreviewControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents PrintPreviewControl As C1.Win.C1Preview.C1PrintPreviewControl
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(S1PrintPreviewControl))
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.PrintPreviewControl = New C1.Win.C1Preview.C1PrintPreviewControl
        CType(Me.PrintPreviewControl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PrintPreviewControl.SuspendLayout()
        Me.SuspendLayout()
        '
        'ImageList1
        '
        ' The two list images are blank: no image file ships with the control.
        Me.ImageList1.Images.AddRange(New System.Drawing.Image() {New System.Drawing.Bitmap(16, 16), New System.Drawing.Bitmap(16, 16)})
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, My.Resources.Common)
        Me.ImageList1.Images.SetKeyName(1, My.Resources.[Nothing])
        '
        'PrintPreviewControl
        '
        Me.PrintPreviewControl.AvailablePreviewActions = CType(1920466719, C1.Win.C1Preview.C1PreviewActionFlags)
        Me.PrintPreviewControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrintPreviewControl.Location = New System.Drawing.Point(0, 0)
        Me.PrintPreviewControl.Name = "PrintPreviewControl"
        '
        'PrintPreviewControl.OutlineView
        '
        Me.PrintPreviewControl.PreviewOutlineView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrintPreviewControl.PreviewOutlineView.Location = New System.Drawing.Point(0, 0)
        Me.PrintPreviewControl.PreviewOutlineView.Name = "OutlineView"
        Me.PrintPreviewControl.PreviewOutlineView.Size = New System.Drawing.Size(165, 427)
        Me.PrintPreviewControl.PreviewOutlineView.TabIndex = 0
        '
        'PrintPreviewControl.PreviewPane
        '
        Me.PrintPreviewControl.PreviewPane.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.PrintPreviewControl.PreviewPane.IntegrateExternalTools = True
        Me.PrintPreviewControl.PreviewPane.PagesFillColor = System.Drawing.SystemColors.Control
        Me.PrintPreviewControl.PreviewPane.PrintOptions.PrintAsBitmap = True
        Me.PrintPreviewControl.PreviewPane.ShowPrintableArea = False
        Me.PrintPreviewControl.PreviewPane.TabIndex = 0
        Me.PrintPreviewControl.PreviewPane.ZoomFactor = 0.316783577169519R
        Me.PrintPreviewControl.PreviewPane.ZoomMode = CType(4, C1.Win.C1Preview.ZoomModeEnum)
        '
        'PrintPreviewControl.PreviewTextSearchPanel
        '
        Me.PrintPreviewControl.PreviewTextSearchPanel.Dock = System.Windows.Forms.DockStyle.Right
        Me.PrintPreviewControl.PreviewTextSearchPanel.Location = New System.Drawing.Point(530, 0)
        Me.PrintPreviewControl.PreviewTextSearchPanel.MinimumSize = New System.Drawing.Size(200, 240)
        Me.PrintPreviewControl.PreviewTextSearchPanel.Name = "PreviewTextSearchPanel"
        Me.PrintPreviewControl.PreviewTextSearchPanel.Size = New System.Drawing.Size(200, 453)
        Me.PrintPreviewControl.PreviewTextSearchPanel.TabIndex = 0
        Me.PrintPreviewControl.PreviewTextSearchPanel.Visible = False
        '
        'PrintPreviewControl.ThumbnailView
        '
        Me.PrintPreviewControl.PreviewThumbnailView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PrintPreviewControl.PreviewThumbnailView.Location = New System.Drawing.Point(0, 0)
        Me.PrintPreviewControl.PreviewThumbnailView.Name = "ThumbnailView"
        Me.PrintPreviewControl.PreviewThumbnailView.Size = New System.Drawing.Size(165, 380)
        Me.PrintPreviewControl.PreviewThumbnailView.TabIndex = 0
        Me.PrintPreviewControl.PreviewThumbnailView.UseImageAsThumbnail = False
        Me.PrintPreviewControl.Size = New System.Drawing.Size(777, 453)
        Me.PrintPreviewControl.TabIndex = 0
        Me.PrintPreviewControl.Text = My.Resources.newPrintPreview
        Me.PrintPreviewControl.ToolBars.Zoom.ToolTipZoomFactor = Nothing
        Me.PrintPreviewControl.ToolBars.Zoom.ZoomTool.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PrintPreviewControl.ToolBars.Zoom.ZoomInTool, Me.PrintPreviewControl.ToolBars.Zoom.ZoomOutTool})
        Me.PrintPreviewControl.ToolBars.Zoom.ZoomTool.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PrintPreviewControl.ToolBars.Zoom.ZoomTool.Name = "_zoomTool"
        Me.PrintPreviewControl.ToolBars.Zoom.ZoomTool.Size = New System.Drawing.Size(32, 22)
        Me.PrintPreviewControl.ToolBars.Zoom.ZoomTool.Tag = My.Resources.ToolbarZoomToolTag
        Me.PrintPreviewControl.ToolBars.Zoom.ZoomTool.ToolTipText = My.Resources.Zoom
        Me.PrintPreviewControl.ToolBars.Zoom.ZoomTool.Visible = False
        '
        'S1PrintPreviewControl
        '
        Me.Controls.Add(Me.PrintPreviewControl)
        Me.Name = My.Resources.S1PrintPreviewControl
        Me.Size = New System.Drawing.Size(777, 453)
        CType(Me.PrintPreviewControl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PrintPreviewControl.ResumeLayout(False)
        Me.PrintPreviewControl.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
