' Stand-in for ComponentOne's C1Preview library (not available here): C1PrintDocument and
' C1MultiDocument. Generate walks the tree and cuts pages at the explicit page breaks
' (BreakBefore = Page, LayoutChangeNewPage); a page is the plain text of its objects.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Drawing.Printing

Namespace C1.C1Preview

    Public Class C1PrintDocument
        Inherits Component

        ''' <summary>Height of one line of text on a generated page, in inches.</summary>
        Friend Const LineInches As Double = 0.2
        Private m_Pages As List(Of List(Of String))

        Public Shared Property MeasurementDevice As MeasurementDeviceEnum
        Public Shared Property UsePrinterForDefaultPageSettings As Boolean

        Public Sub New()
            Body = New RenderArea
            Body.m_Document = Me
            Body.Style.Parent = Style
        End Sub

        Public ReadOnly Property Body As RenderArea
        Public ReadOnly Property Style As New Style
        Public ReadOnly Property PageLayouts As New PageLayouts
        Public ReadOnly Property Dictionary As New Dictionary
        Public Property DefaultUnit As UnitTypeEnum = UnitTypeEnum.Twip
        Public Property ResolvedUnit As UnitTypeEnum = UnitTypeEnum.Twip
        Public Property TagOpenParen As String = "["
        Public Property TagCloseParen As String = "]"
        Public Property AllowNonReflowableDocs As Boolean
        Public ReadOnly Property BusyState As BusyStateEnum = BusyStateEnum.Idle

        Public ReadOnly Property PageLayout As PageLayout
            Get
                Return PageLayouts.Default
            End Get
        End Property

        ''' <summary>The pages made by the last Generate, each a list of text lines.</summary>
        Friend ReadOnly Property Pages As List(Of List(Of String))
            Get
                If m_Pages Is Nothing Then Generate()
                Return m_Pages
            End Get
        End Property

        Public ReadOnly Property PageCount As Integer
            Get
                Return Pages.Count
            End Get
        End Property

        ''' <summary>
        ''' A new page starts only at an explicit break, so a body of any length with no breaks
        ''' stays on a single page, and fragment bounds assume a fixed line height. ComponentOne's
        ''' layout, by contrast, also starts a new page when content runs past the page's printable
        ''' height.
        ''' </summary>
        Public Sub Generate()
            _BusyState = BusyStateEnum.Generating
            Dim body As New List(Of List(Of String)) From {New List(Of String)}
            For Each ro As RenderObject In Me.Body.Children
                Dim newPage As Boolean = ro.BreakBefore = BreakEnum.Page OrElse TypeOf ro.LayoutChangeBefore Is LayoutChangeNewPage
                If newPage AndAlso body.Last().Count > 0 Then body.Add(New List(Of String))
                Dim text As String = ro.GetText()
                Dim lines() As String = If(text.Length = 0, New String() {}, text.Split({vbCrLf}, StringSplitOptions.None))
                AddFragments(ro, Nothing, body.Count - 1, body.Last().Count, lines.Length)
                body.Last().AddRange(lines)
            Next
            m_Pages = New List(Of List(Of String))
            For i As Integer = 0 To body.Count - 1
                Dim page As New List(Of String)
                If PageLayout.PageHeader IsNot Nothing AndAlso (i > 0 OrElse PageLayouts.PrintHeaderOnFirstPage) Then page.Add(PageLayout.PageHeader.GetText())
                page.AddRange(body(i))
                If PageLayout.PageFooter IsNot Nothing AndAlso (i > 0 OrElse PageLayouts.PrintFooterOnFirstPage) Then page.Add(PageLayout.PageFooter.GetText())
                m_Pages.Add(page)
            Next
            _BusyState = BusyStateEnum.Ready
        End Sub

        Private Sub AddFragments(ByVal ro As RenderObject, ByVal parent As RenderFragment, ByVal page As Integer, ByVal firstLine As Integer, ByVal lineCount As Integer)
            ro.m_Fragments.Clear()
            Dim perLine As Double = LineInches / Unit.InchesPer(ResolvedUnit)
            Dim width As Double = PageLayout.PageSettings.Width.ConvertUnit(ResolvedUnit)
            Dim bounds As New RectangleD(0, firstLine * perLine, width, Math.Max(1, lineCount) * perLine)
            If TypeOf ro Is RenderTable Then
                Dim table As RenderTable = CType(ro, RenderTable)
                Dim fragment As New RenderTableFragment(table, parent, page, bounds)
                For Each cell As TableCell In table.m_Cells.Values
                    If cell.RenderObject IsNot Nothing Then AddFragments(cell.RenderObject, fragment, page, firstLine + cell.Row, 1)
                Next
            Else
                Dim fragment As New RenderFragment(ro, parent, page, bounds)
                For Each child As RenderObject In ro.Children
                    AddFragments(child, fragment, page, firstLine, lineCount)
                Next
            End If
        End Sub

        ''' <summary>The object in this document that carries the named anchor, or Nothing.</summary>
        Friend Function FindAnchor(ByVal name As String) As RenderObject
            Dim pending As New Stack(Of RenderObject)
            pending.Push(Body)
            While pending.Count > 0
                Dim ro As RenderObject = pending.Pop()
                If ro.Anchors.Any(Function(a) a.Name = name) Then Return ro
                For Each child As RenderObject In ro.Children
                    pending.Push(child)
                Next
                If TypeOf ro Is RenderTable Then
                    For Each cell As TableCell In CType(ro, RenderTable).m_Cells.Values
                        If cell.RenderObject IsNot Nothing Then pending.Push(cell.RenderObject)
                    Next
                End If
            End While
            Return Nothing
        End Function

        ''' <summary>Converts a rectangle from the document's resolved unit; pixels are counted at the given resolution.</summary>
        Public Function ConvertRectangle(ByVal r As RectangleD, ByVal u As UnitTypeEnum, ByVal dpix As Single, ByVal dpiy As Single) As RectangleD
            Dim inches As Double = Unit.InchesPer(ResolvedUnit)
            Dim fx As Double = If(u = UnitTypeEnum.Pixel, inches * dpix, inches / Unit.InchesPer(u))
            Dim fy As Double = If(u = UnitTypeEnum.Pixel, inches * dpiy, inches / Unit.InchesPer(u))
            Return New RectangleD(r.X * fx, r.Y * fy, r.Width * fx, r.Height * fy)
        End Function
    End Class

    Public Class C1MultiDocumentItem
        Public ReadOnly Property Document As C1PrintDocument
        Friend Sub New(ByVal doc As C1PrintDocument)
            Document = doc
        End Sub
    End Class

    Public Class C1MultiDocumentItemCollection
        Inherits Collection(Of C1MultiDocumentItem)

        Public Overloads Function Add(ByVal doc As C1PrintDocument) As C1MultiDocumentItem
            Dim item As New C1MultiDocumentItem(doc)
            MyBase.Add(item)
            Return item
        End Function

        Public Overloads Sub Insert(ByVal index As Integer, ByVal doc As C1PrintDocument)
            MyBase.Insert(index, New C1MultiDocumentItem(doc))
        End Sub
    End Class

    Public Class C1MultiDocument
        Inherits Component

        Private m_BusyState As BusyStateEnum = BusyStateEnum.Idle

        Public Event BusyStateChanged As EventHandler
        Public Event DocumentStarting As EventHandler
        Public Event DocumentEnded As EventHandler
        Public Event LongOperation As LongOperationEventHandler

        Public ReadOnly Property Items As New C1MultiDocumentItemCollection
        Public ReadOnly Property Outlines As New OutlineNodeCollection
        Public Property Cancel As Boolean
        Public Property DoEvents As Boolean

        Public ReadOnly Property BusyState As BusyStateEnum
            Get
                Return m_BusyState
            End Get
        End Property

        Private Sub SetBusyState(ByVal value As BusyStateEnum)
            m_BusyState = value
            RaiseEvent BusyStateChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The stand-in keeps its pages in memory, whatever the storage asked for.</summary>
        Public Sub SetStorage(ByVal t As StorageType)
        End Sub

        ''' <summary>Generates each document in turn, reporting the fraction done; Cancel stops it.</summary>
        Public Sub Generate()
            Cancel = False
            SetBusyState(BusyStateEnum.Generating)
            RaiseEvent DocumentStarting(Me, EventArgs.Empty)
            For i As Integer = 0 To Items.Count - 1
                If Cancel Then Exit For
                Items(i).Document.Generate()
                RaiseEvent LongOperation(Me, New LongOperationEventArgs((i + 1) / Items.Count))
                If DoEvents Then Application.DoEvents()
            Next
            ResolveOutlines(Outlines)
            SetBusyState(BusyStateEnum.Ready)
            RaiseEvent DocumentEnded(Me, EventArgs.Empty)
        End Sub

        Private Sub ResolveOutlines(ByVal nodes As OutlineNodeCollection)
            For Each node As OutlineNode In nodes
                Dim target As C1LinkTargetAnchor = TryCast(node.LinkTarget, C1LinkTargetAnchor)
                If target IsNot Nothing Then
                    node.Location = Items.Select(Function(i) i.Document.FindAnchor(target.AnchorName)).FirstOrDefault(Function(ro) ro IsNot Nothing)
                End If
                ResolveOutlines(node.Children)
            Next
        End Sub

        ''' <summary>The pages of all the documents, in order.</summary>
        Friend ReadOnly Property Pages As List(Of List(Of String))
            Get
                Return Items.SelectMany(Function(i) i.Document.Pages).ToList()
            End Get
        End Property

        Public Sub Print(ByVal ps As PrinterSettings, ByVal pgs As PageSettings, ByVal showProgress As Boolean)
            PagePrinter.Print(Pages, ps, pgs)
        End Sub

        Public Sub Print(ByVal ps As PrinterSettings, ByVal showProgress As Boolean)
            PagePrinter.Print(Pages, ps, Nothing)
        End Sub
    End Class

    ''' <summary>Prints and writes out the text pages of a document.</summary>
    Friend Module PagePrinter

        Friend Function PagesOf(ByVal document As Object) As List(Of List(Of String))
            If TypeOf document Is C1MultiDocument Then Return CType(document, C1MultiDocument).Pages
            If TypeOf document Is C1PrintDocument Then Return CType(document, C1PrintDocument).Pages
            Return New List(Of List(Of String))
        End Function

        ''' <summary>Draws each page's lines on the printer that the settings name.</summary>
        Friend Sub Print(ByVal pages As List(Of List(Of String)), ByVal ps As PrinterSettings, ByVal pgs As PageSettings)
            Dim pageIndex As Integer = 0
            Using doc As New PrintDocument, f As New Font("Courier New", 9)
                If ps IsNot Nothing Then doc.PrinterSettings = ps
                If pgs IsNot Nothing Then doc.DefaultPageSettings = pgs
                AddHandler doc.PrintPage, Sub(sender As Object, e As PrintPageEventArgs)
                                              If pages.Count > 0 Then DrawPage(e.Graphics, pages(pageIndex), e.MarginBounds, f)
                                              pageIndex += 1
                                              e.HasMorePages = pageIndex < pages.Count
                                          End Sub
                doc.Print()
            End Using
        End Sub

        Friend Sub DrawPage(ByVal g As Graphics, ByVal lines As List(Of String), ByVal bounds As Rectangle, ByVal f As Font)
            Dim y As Single = bounds.Top
            For Each line As String In lines
                g.DrawString(line, f, Brushes.Black, bounds.Left, y)
                y += f.GetHeight(g)
            Next
        End Sub

        ''' <summary>Writes the pages' text, in order, a form feed between pages.</summary>
        Friend Sub WriteText(ByVal pages As IEnumerable(Of List(Of String)), ByVal fileName As String)
            IO.File.WriteAllText(fileName, String.Join(vbCrLf & vbFormFeed & vbCrLf, pages.Select(Function(p) String.Join(vbCrLf, p))))
        End Sub
    End Module

    Public Class OutputRange
        Public ReadOnly Property FromPage As Integer
        Public ReadOnly Property ToPage As Integer
        Public Sub New(ByVal from As Integer, ByVal [to] As Integer)
            FromPage = from
            ToPage = [to]
        End Sub
    End Class

End Namespace

Namespace C1.C1Preview.Export

    ''' <summary>Writes a document's text to a file: no real PDF or RTF (see README).</summary>
    Public MustInherit Class Exporter
        Public Property Document As Object
        Public Property ShowOptions As Boolean
        Public Property Preview As Boolean
        Public Property Range As OutputRange
        Public Event LongOperation As LongOperationEventHandler

        ''' <summary>
        ''' ShowOptions and Preview are never read, so no options dialog appears and the written
        ''' file is not opened afterwards. ComponentOne's exporters do both when these are set.
        ''' </summary>
        Public Sub Export(ByVal fileName As String)
            Dim pages As List(Of List(Of String)) = PagePrinter.PagesOf(Document)
            If Range IsNot Nothing Then pages = pages.Skip(Range.FromPage - 1).Take(Range.ToPage - Range.FromPage + 1).ToList()
            PagePrinter.WriteText(pages, fileName)
            RaiseEvent LongOperation(Me, New LongOperationEventArgs(1))
        End Sub
    End Class

    Public Class PdfSecurityOptions
        Public Property AllowCopyContent As Boolean = True
        Public Property AllowEditContent As Boolean = True
        Public Property AllowPrint As Boolean = True
        Public Property OwnerPassword As String
    End Class

    Public Class PdfExporter
        Inherits Exporter
        Public Property EmbedTrueTypeFonts As Boolean
        Public Property UseOutlines As Boolean
        Public ReadOnly Property Security As New PdfSecurityOptions
    End Class

    Public Class RtfExporter
        Inherits Exporter
        Public Property FixedPositioning As Boolean
        Public Property OpenXmlDocument As Boolean
        Public Property Paginated As Boolean
        Public Property UseDrawingCanvas As Boolean
    End Class

    Public Class C1dxExporter
        Inherits Exporter
    End Class

    Public Class ExportProvider
        Private ReadOnly m_Factory As Func(Of Exporter)
        Friend Sub New(ByVal factory As Func(Of Exporter))
            m_Factory = factory
        End Sub
        Public Function NewExporter() As Exporter
            Return m_Factory()
        End Function
    End Class

    Public NotInheritable Class ExportProviders
        Public Shared ReadOnly Property PdfExportProvider As New ExportProvider(Function() New PdfExporter)
        Public Shared ReadOnly Property RtfExportProvider As New ExportProvider(Function() New RtfExporter)
    End Class

End Namespace

Namespace C1.C1Preview.Forms

    Public NotInheritable Class ProgressForm
        ''' <summary>Runs the export to the named file.</summary>
        Public Shared Sub DoExport(ByVal exporter As Object, ByVal fileName As String)
            CType(exporter, Export.Exporter).Export(fileName)
        End Sub
    End Class

End Namespace
