' Stand-in for ComponentOne's WinForms preview (C1.Win.C1Preview), not available here: plain
' controls that hold the document, the current page, the zoom and the tool-bar items, raise
' PropertyChanged when those change, and paint the current page's text.
Imports System.ComponentModel
Imports C1.C1Preview

Namespace C1.Win.C1Preview

    Public Enum ZoomModeEnum
        ZoomFactor = 0
        ActualSize = 1
        FitToWidth = 2
        FitToPage = 3
        FitToHeight = 4
        WholePage = 5
        Custom = 6
    End Enum

    Public Enum MouseModeEnum
        Pan = 0
        [Select] = 1
        Zoom = 2
    End Enum

    Public Enum PageLayoutEnum
        Normal
        Facing
    End Enum

    <Flags()>
    Public Enum C1PreviewActionFlags
        None = 0
    End Enum

    Public Class PagesCollection
        Private ReadOnly m_Pane As C1PreviewPane
        Friend Sub New(ByVal pane As C1PreviewPane)
            m_Pane = pane
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return m_Pane.PageTexts.Count
            End Get
        End Property
    End Class

    Public Class PrintOptionsClass
        Public Property PrintAsBitmap As Boolean
    End Class

    Public Class CompatibilityOptionsClass
        Public Property UseGdiPlusTextRendering As Boolean
    End Class

    Public Class C1PreviewPane
        Inherits Control

        Private Const Margin As Integer = 10
        Private m_Document As Object
        Private m_StartPageIdx As Integer
        Private m_ZoomMode As ZoomModeEnum = ZoomModeEnum.FitToWidth
        Private m_ZoomFactor As Double = 1

        Public Event PropertyChanged As PropertyChangedEventHandler

        Public Sub New()
            DoubleBuffered = True
            Pages = New PagesCollection(Me)
        End Sub

        Public ReadOnly Property Pages As PagesCollection
        Public ReadOnly Property PrintOptions As New PrintOptionsClass
        Public ReadOnly Property CompatibilityOptions As New CompatibilityOptionsClass
        Public ReadOnly Property Busy As Boolean
        Public Property AntiAliased As Boolean
        Public Property IntegrateExternalTools As Boolean
        Public Property ShowPrintableArea As Boolean
        Public Property Continuous As Boolean
        Public Property PageLayout As PageLayoutEnum
        Public Property MouseMode As MouseModeEnum
        Public Property BorderStyle As BorderStyle
        Public Property PagesFillColor As Color = SystemColors.Control

        Friend ReadOnly Property PageTexts As List(Of List(Of String))
            Get
                Return PagePrinter.PagesOf(m_Document)
            End Get
        End Property

        Public Property Document As Object
            Get
                Return m_Document
            End Get
            Set(ByVal value As Object)
                m_Document = value
                SetStartPage(0)
            End Set
        End Property

        Public ReadOnly Property StartPageIdx As Integer
            Get
                Return m_StartPageIdx
            End Get
        End Property

        Private Sub SetStartPage(ByVal index As Integer)
            m_StartPageIdx = index
            Invalidate()
            OnPropertyChanged("StartPageIdx")
            OnPropertyChanged("EndPageIdx")
        End Sub

        Protected Sub OnPropertyChanged(ByVal name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

        Public Function DoGoNextPage() As Boolean
            If m_StartPageIdx + 1 >= Pages.Count Then Return False
            SetStartPage(m_StartPageIdx + 1)
            Return True
        End Function

        Public Function DoGoPreviousPage() As Boolean
            If m_StartPageIdx = 0 Then Return False
            SetStartPage(m_StartPageIdx - 1)
            Return True
        End Function

        Public Sub DoScrollTop()
            SetStartPage(0)
        End Sub

        Public Sub DoScrollBottom()
            SetStartPage(Math.Max(0, Pages.Count - 1))
        End Sub

        Public Property ZoomMode As ZoomModeEnum
            Get
                Return m_ZoomMode
            End Get
            Set(ByVal value As ZoomModeEnum)
                m_ZoomMode = value
                Invalidate()
                OnPropertyChanged("ZoomMode")
            End Set
        End Property

        ''' <summary>The zoom in use: the set factor, or the one that the zoom mode fits to the pane.</summary>
        Public Property ZoomFactor As Double
            Get
                Dim page As SizeF = PageSizePixels()
                Dim fitWidth As Double = Math.Max(1, Width - 2 * Margin) / page.Width
                Dim fitHeight As Double = Math.Max(1, Height - 2 * Margin) / page.Height
                Select Case m_ZoomMode
                    Case ZoomModeEnum.ActualSize : Return 1
                    Case ZoomModeEnum.FitToWidth : Return fitWidth
                    Case ZoomModeEnum.FitToHeight : Return fitHeight
                    Case ZoomModeEnum.FitToPage, ZoomModeEnum.WholePage : Return Math.Min(fitWidth, fitHeight)
                    Case Else : Return m_ZoomFactor
                End Select
            End Get
            Set(ByVal value As Double)
                m_ZoomFactor = value
                m_ZoomMode = ZoomModeEnum.ZoomFactor
                Invalidate()
                OnPropertyChanged("ZoomFactor")
            End Set
        End Property

        Public Function DoZoomIn() As Boolean
            If ZoomFactor >= 10 Then Return False
            ZoomFactor = Math.Min(10, ZoomFactor * 1.25)
            Return True
        End Function

        Public Function DoZoomOut() As Boolean
            If ZoomFactor <= 0.1 Then Return False
            ZoomFactor = Math.Max(0.1, ZoomFactor / 1.25)
            Return True
        End Function

        Public ReadOnly Property DpiX As Single
            Get
                Using g As Graphics = CreateGraphics()
                    Return g.DpiX
                End Using
            End Get
        End Property

        Public ReadOnly Property DpiY As Single
            Get
                Using g As Graphics = CreateGraphics()
                    Return g.DpiY
                End Using
            End Get
        End Property

        ''' <summary>The paper of the document's first page, in pixels at 96 dpi.</summary>
        Private Function PageSizePixels() As SizeF
            Dim doc As C1PrintDocument = TryCast(m_Document, C1PrintDocument)
            Dim multi As C1MultiDocument = TryCast(m_Document, C1MultiDocument)
            If doc Is Nothing AndAlso multi IsNot Nothing AndAlso multi.Items.Count > 0 Then doc = multi.Items(0).Document
            If doc Is Nothing Then Return New SizeF(816, 1056)
            Dim ps As C1PageSettings = doc.PageLayout.PageSettings
            Return New SizeF(CSng(ps.Width.ConvertUnit(UnitTypeEnum.Pixel)), CSng(ps.Height.ConvertUnit(UnitTypeEnum.Pixel)))
        End Function

        ''' <summary>Where a rectangle of the page (pixels at 100%) stands in the pane; empty for a page not shown.</summary>
        Public Function PageToClient(ByVal pageIndex As Integer, ByVal r As Rectangle) As RectangleF
            If pageIndex <> m_StartPageIdx Then Return RectangleF.Empty
            Dim zoom As Single = CSng(ZoomFactor)
            Return New RectangleF(Margin + r.X * zoom, Margin + r.Y * zoom, r.Width * zoom, r.Height * zoom)
        End Function

        ''' <summary>
        ''' Only the one page at StartPageIdx is drawn, as plain lines of text in Courier New.
        ''' Continuous, PageLayout, AntiAliased and ShowPrintableArea are stored but never read.
        ''' ComponentOne's pane instead renders the document's real content and can show pages in a
        ''' continuous strip or side by side.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            e.Graphics.Clear(PagesFillColor)
            Dim pages As List(Of List(Of String)) = PageTexts
            If pages.Count > 0 Then
                Dim zoom As Single = CSng(ZoomFactor)
                Dim size As SizeF = PageSizePixels()
                Dim page As New Rectangle(Margin, Margin, CInt(size.Width * zoom), CInt(size.Height * zoom))
                e.Graphics.FillRectangle(Brushes.White, page)
                e.Graphics.DrawRectangle(Pens.Gray, page)
                Using f As New Font("Courier New", Math.Max(1, 9 * zoom))
                    Dim inset As Integer = CInt(48 * zoom)
                    PagePrinter.DrawPage(e.Graphics, pages(Math.Min(m_StartPageIdx, pages.Count - 1)), Rectangle.Inflate(page, -inset, -inset), f)
                End Using
            End If
            MyBase.OnPaint(e)
        End Sub
    End Class

    Public Class C1PreviewOutlineView
        Inherits TreeView
    End Class

    Public Class C1PreviewThumbnailView
        Inherits Control
        Public Property UseImageAsThumbnail As Boolean
    End Class

    Public Class C1PreviewTextSearchPanel
        Inherits Control
    End Class

    Public Class C1PrintPreviewControl
        Inherits UserControl
        Implements ISupportInitialize

        Private ReadOnly m_TopToolStrip As New ToolStrip

        Public Class FileToolBar
            Public ReadOnly Property Print As ToolStripItem = New ToolStripButton("Print")
            Public ReadOnly Property Save As ToolStripItem = New ToolStripButton("Save")
        End Class

        Public Class ZoomToolBar
            Public ReadOnly Property ZoomTool As New ToolStripDropDownButton("Zoom")
            Public ReadOnly Property ZoomInTool As ToolStripItem = New ToolStripMenuItem("Zoom in")
            Public ReadOnly Property ZoomOutTool As ToolStripItem = New ToolStripMenuItem("Zoom out")
            Public Property ToolTipZoomFactor As String
        End Class

        Public Class PreviewToolBars
            Public ReadOnly Property File As New FileToolBar
            Public ReadOnly Property Zoom As New ZoomToolBar
        End Class

        Public Sub New()
            PreviewPane = New C1PreviewPane With {.Dock = DockStyle.Fill}
            PreviewOutlineView = New C1PreviewOutlineView With {.Dock = DockStyle.Fill}
            PreviewThumbnailView = New C1PreviewThumbnailView With {.Visible = False}
            PreviewTextSearchPanel = New C1PreviewTextSearchPanel With {.Dock = DockStyle.Right, .Visible = False}
            NavigationPanel = New Panel With {.Dock = DockStyle.Left, .Width = 165}
            NavigationPanel.Controls.Add(PreviewOutlineView)
            NavigationPanel.Controls.Add(PreviewThumbnailView)
            AddHandler ToolBars.Zoom.ZoomInTool.Click, Sub() PreviewPane.DoZoomIn()
            AddHandler ToolBars.Zoom.ZoomOutTool.Click, Sub() PreviewPane.DoZoomOut()
            m_TopToolStrip.Items.AddRange({ToolBars.File.Print, ToolBars.File.Save, ToolBars.Zoom.ZoomTool})
            Controls.Add(PreviewPane)
            Controls.Add(PreviewTextSearchPanel)
            Controls.Add(NavigationPanel)
            Controls.Add(m_TopToolStrip)
        End Sub

        Public ReadOnly Property PreviewPane As C1PreviewPane
        Public ReadOnly Property PreviewOutlineView As C1PreviewOutlineView
        Public ReadOnly Property PreviewThumbnailView As C1PreviewThumbnailView
        Public ReadOnly Property PreviewTextSearchPanel As C1PreviewTextSearchPanel
        Public ReadOnly Property NavigationPanel As Control
        Public ReadOnly Property ToolBars As New PreviewToolBars
        Public Property AvailablePreviewActions As C1PreviewActionFlags

        ''' <summary>The document shown; a multi-document's outline fills the outline view.</summary>
        Public Property Document As Object
            Get
                Return PreviewPane.Document
            End Get
            Set(ByVal value As Object)
                PreviewPane.Document = value
                PreviewOutlineView.Nodes.Clear()
                If TypeOf value Is C1MultiDocument Then AddOutline(PreviewOutlineView.Nodes, CType(value, C1MultiDocument).Outlines)
            End Set
        End Property

        Private Sub AddOutline(ByVal nodes As TreeNodeCollection, ByVal outline As OutlineNodeCollection)
            For Each node As OutlineNode In outline
                Dim treeNode As TreeNode = nodes.Add(node.Caption)
                treeNode.Tag = node
                AddOutline(treeNode.Nodes, node.Children)
            Next
        End Sub

        Public Property NavigationPanelVisible As Boolean
            Get
                Return NavigationPanel.Visible
            End Get
            Set(ByVal value As Boolean)
                NavigationPanel.Visible = value
            End Set
        End Property

        Public Property TopToolStripPanelVisible As Boolean
            Get
                Return m_TopToolStrip.Visible
            End Get
            Set(ByVal value As Boolean)
                m_TopToolStrip.Visible = value
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
