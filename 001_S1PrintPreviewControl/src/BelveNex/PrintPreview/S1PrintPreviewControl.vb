' Hosts a C1 print preview control that shows a document, prints it with stored printer and page
' settings, exports it to PDF or RTF through a Save dialog, and marks the outline entry the user
' picks. The constructor runs InitializeComponent and then Initialise, which hooks two Paint
' handlers on the preview pane and the outline view's AfterSelect. ShowDocument sets the document,
' binds the toolbar Print and Save buttons to Print_Clicked and Save_Clicked, and arms
' PreviewPending so that the next pane paint raises PreviewReady. An outline selection stores its
' render object in SelectedRenderObject and repaints, and the paint handler then draws a green
' triangle beside it. Progress from the multi-document and the exporters is passed on as
' LongOperation, followed by Application.DoEvents.
Option Strict Off

Imports C1.C1Preview
Imports C1.C1Preview.Export
Imports C1.Win.C1Preview

Namespace BelveNex.PrintPreview
Partial Public Class S1PrintPreviewControl

    Friend WithEvents PageSetupDialog1 As System.Windows.Forms.PageSetupDialog
    Private WithEvents CdxExporter As C1.C1Preview.Export.C1dxExporter
    Private WithEvents PdfExporter As C1.C1Preview.Export.PdfExporter
    ''' <summary>
    ''' Being WithEvents, each assignment moves the BusyStateChanged and LongOperation handlers to
    ''' the new object; a Nothing value forwards no events.
    ''' </summary>
    Private WithEvents MultiDocument As S1MultiDocument
    Private WithEvents RtfExporter As C1.C1Preview.Export.RtfExporter

    ''' <summary>
    ''' The file name the Save dialog offers first, set through ExportFileName.
    ''' </summary>
    Private ExportFileNameValue As String
    ''' <summary>
    ''' The render object of the selected outline node; while it is Nothing, the paint handler draws
    ''' no marker.
    ''' </summary>
    Private SelectedRenderObject As RenderObject = Nothing
    Private SelectionPen As System.Drawing.Pen = Nothing
    ''' <summary>
    ''' Set by ShowDocument; the pane's next paint, once the window that holds the control shows
    ''' the pages, raises PreviewReady.
    ''' </summary>
    Private PreviewPending As Boolean

    ''' <summary>
    ''' The Save dialog's filter; its order gives the FilterIndex that Save reads: 1 is PDF, 2 is RTF.
    ''' </summary>
    Private Const msgSave As String = "PDF (*.pdf)|*.pdf|RTF (*.rtf)|*.rtf"
    ''' <summary>
    ''' The printer used by Print_Clicked and by Print(Boolean).
    ''' </summary>
    Private PrinterNameValue As String
    Private ExportDirectoryValue As String
    ''' <summary>
    ''' Starts True, so pages print in colour unless ColorMode is set to False.
    ''' </summary>
    Private ColorModeValue As Boolean = True
    Private LandscapeValue As Boolean
    ''' <summary>
    ''' Print copies a printer paper size only when its Kind equals this value; with no match, the
    ''' printer's default paper stays.
    ''' </summary>
    Private PaperKindValue As System.Drawing.Printing.PaperKind = System.Drawing.Printing.PaperKind.Custom
    Private StatusBarVisibleValue As Boolean
    ''' <summary>
    ''' Set by HideOPagesTab so that HideOutlineTab removes the right index once the tab list has
    ''' shifted.
    ''' </summary>
    Private PagesTabHidden As Boolean

#Region "S1PrintPreview public objects "
#Region "<<Events>>"
    ' An event raised to indicate the busy state change
    '-------------------------------------------------
    Public Event BusyStateChanged(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Because PdfExporter is WithEvents, Save's assignment of a new exporter attaches this handler
    ''' to that exporter's progress.
    ''' </summary>
    <System.ComponentModel.Description("An event raised to indicate long PDF exporting operation.")> _
    Private Sub ExportProgress_Event(ByVal sender As Object, ByVal e As LongOperationEventArgs) _
    Handles PdfExporter.LongOperation
        ' The cursor is only changed when it differs, and Save sets it back to Default once
        ' DoExport returns.
        If PrintPreviewControl.PreviewPane.Cursor <> Cursors.AppStarting Then
            PrintPreviewControl.PreviewPane.Cursor = Cursors.AppStarting
        End If
        ' Passes the exporter's progress on to the host, and DoEvents then pumps pending window
        ' messages so the form can repaint during the export.
        RaiseEvent LongOperation(sender, e)
        Application.DoEvents()
    End Sub

    Private Sub BusyStateChanged_Event(ByVal sender As Object, ByVal e As EventArgs) Handles MultiDocument.BusyStateChanged
        ' The document's sender and arguments are passed on unchanged.
        RaiseEvent BusyStateChanged(sender, e)
    End Sub
    'END OF BusyStateChanging

    ' An event raised to indicate long operation
    '--------------------------------------------------
    Public Event LongOperation(ByVal sender As Object, ByVal e As LongOperationEventArgs)

    ' An event raised when a shown document's pages are ready in the preview
    '--------------------------------------------------
    Public Event PreviewReady()

#End Region

    <System.ComponentModel.Description("Toolbar Print button click handler.")> _
    Public Sub Print_Clicked(ByVal sender As Object, ByVal e As EventArgs)
        ' Prints to the printer named by the PrinterName property.
        Print(True, PrinterName)
    End Sub

    <System.ComponentModel.Description("Toolbar Save button click handler.")> _
    Public Sub Save_Clicked(ByVal sender As Object, ByVal e As EventArgs)
        Save(Me.ToString)
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first, because Initialise reads PrintPreviewControl and its
    ''' pane, which the designer code creates.
    ''' </summary>
    Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Make sure you add any initialization after the InitializeComponent() call.
        Initialise()
    End Sub

    '--------------------------
    ' Operation
    '--------------------------
    ' Prints the document in the preview.
    ' Parameters:
    ' - ShowPrintSetupDialog [ByVal] [Boolean]
    '       If true a standart page setup dialog will be displayed prior to printing.
    ' - PrinterName (String)
    '       The name of the printer that wiil be used to printing.
    ' Return value:
    '       None
    '---------------------------
    <System.ComponentModel.Description("Prints the dpocument in the preview.")> _
    Public Sub Print(ByVal ShowPrintSetupDialog As Boolean, ByVal PrinterName As String)
        Dim myPrinterSettings As System.Drawing.Printing.PrinterSettings
        Dim myPageSettings As System.Drawing.Printing.PageSettings
        Dim IsPrinterInstalled As Boolean
        Dim VeiwNewDocument As S1MultiDocument
        Try
            ' Any exception, including a shown document that is not an S1MultiDocument, is caught
            ' below, reported, and ends the method.
            VeiwNewDocument = CType(Me.PrintPreviewControl.Document, S1MultiDocument)

            ' A new PrinterSettings starts on the default printer; naming a printer switches it to
            ' that one.
            myPrinterSettings = New System.Drawing.Printing.PrinterSettings

            myPrinterSettings.PrinterName = PrinterName
            ' Each read of DefaultPageSettings gives a new object, so the page settings are built
            ' once and handed on with the printer settings.
            myPageSettings = New System.Drawing.Printing.PageSettings(myPrinterSettings)
            myPageSettings.Color = ColorMode
            myPageSettings.Landscape = Landscape
            ' If several sizes share the requested Kind, the last one listed wins. For example,
            ' with PaperKInd set to A4 and a printer listing Letter and A4, the A4 size is
            ' applied.
            For Each size As System.Drawing.Printing.PaperSize In myPrinterSettings.PaperSizes
                If size.Kind = PaperKInd Then myPageSettings.PaperSize = size
            Next

            ' IsValid is False when the name matches no installed printer, and that case goes to
            ' the question below.
            IsPrinterInstalled = myPrinterSettings.IsValid

            If IsPrinterInstalled = False Then
                ' The message is built from the PrinterMissing resource with the printer name.
                ' Answering No ends the method without printing.
                If MsgBox(String.Format(My.Resources.PrinterMissing, PrinterName), _
                MsgBoxStyle.YesNo Or MsgBoxStyle.MsgBoxSetForeground) = MsgBoxResult.Yes Then
                    ShowPrintSetupDialog = True
                    If ShowPrintSetupDialog Then
                        ' The document receives no printer or page settings here, only Nothing for
                        ' both.
                        VeiwNewDocument.Print(Nothing, Nothing, True)
                    Else
                        VeiwNewDocument.Print(Nothing, True)
                    End If
                End If
            Else
                ' The printer is valid, so the document prints with the settings and paper built
                ' above.
                VeiwNewDocument.Print(myPrinterSettings, myPageSettings, True)
            End If
        Catch ex As Exception
            ' Any error is reported under the print action label and is not rethrown.
            ShowException(ex, My.Resources.PrintAction)
        Finally
        End Try
    End Sub
    'END OF PRINT SUB

    ''' <summary>
    ''' Prints the document in the preview on the printer named by PrinterName.
    ''' </summary>
    Public Sub Print(ByVal ShowPrintSetupDialog As Boolean)
        ' Uses the printer stored in the PrinterName property.
        Print(ShowPrintSetupDialog, PrinterName)
    End Sub

    '---------------------------
    ' Save the document.
    ' Parameters:
    ' - Name [ByVal] [String]
    '       The name of the exporting provider.
    ' Return value:
    '       None
    '---------------------------
    <System.ComponentModel.Description("Save the document in the preview to a foprmat selected by the user.")> _
    Public Sub Save(ByVal Name As String)

        Dim vMySaveFileDialog As System.Windows.Forms.FileDialog
        Dim objPagesExporter As C1.C1Preview.Export.PdfExporter
        Dim vResultSaveDialog As Boolean
        Dim IsReserved As Boolean
        ' Only a document of type S1MultiDocument or S1PrintDocument with Reserved set switches
        ' this to True.
        IsReserved = False
        Try
            ' Sets the trace logger's context for the save action before any dialog or export
            ' runs.
            BasPrintPreviewMain._traceLogger.Configure(My.Resources.SaveSource, My.Resources.SaveModule, My.Resources.SaveAction)
            vMySaveFileDialog = New System.Windows.Forms.SaveFileDialog()
            With vMySaveFileDialog
                ' The default folder is the reports subfolder, named by a resource, under the
                ' user's Personal folder.
                .InitialDirectory = IO.Path.Combine(System.Environment.GetFolderPath _
                (System.Environment.SpecialFolder.Personal), My.Resources.reports)
                ' A non-empty ExportDirectory replaces that default.
                If Not String.IsNullOrEmpty(ExportDirectory) Then .InitialDirectory = ExportDirectory
                .FileName = ExportFileNameValue
                .Filter = msgSave
                .Title = My.Resources.SaveTitle
            End With
            ' Only OK continues; on Cancel nothing is exported and the cursor is not touched.
            vResultSaveDialog = vMySaveFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK
            If vResultSaveDialog Then
                Me.PrintPreviewControl.PreviewPane.Cursor = Cursors.WaitCursor
                ' FilterIndex counts from 1 in the order of msgSave, so 1 selects PDF and 2
                ' selects RTF.
                Select Case vMySaveFileDialog.FilterIndex
                    Case 1
                        ' Assigning the WithEvents field connects ExportProgress_Event to this new
                        ' exporter before the export starts.
                        PdfExporter = CType(ExportProviders.PdfExportProvider.NewExporter(), C1.C1Preview.Export.PdfExporter)
                        objPagesExporter = PdfExporter
                        objPagesExporter.Document = Me.PrintPreviewControl.Document
                        objPagesExporter.ShowOptions = True
                        objPagesExporter.EmbedTrueTypeFonts = True
                        objPagesExporter.Preview = False
                        objPagesExporter.UseOutlines = True
                        ' Exports from page 1 up to the number of pages the pane currently holds.
                        objPagesExporter.Range = New OutputRange(1, Me.PrintPreviewControl.PreviewPane.Pages.Count)
                        ' Reserved is checked on either document type; a document of any other
                        ' type is exported unrestricted.
                        If TypeOf Me.PrintPreviewControl.Document Is S1MultiDocument Then
                            If CType(Me.PrintPreviewControl.Document, S1MultiDocument).Reserved Then
                                IsReserved = True
                            End If
                        ElseIf TypeOf Me.PrintPreviewControl.Document Is S1PrintDocument Then
                            If CType(Me.PrintPreviewControl.Document, S1PrintDocument).Reserved Then
                                IsReserved = True
                            End If
                        End If
                        ' A reserved document is exported without copy, edit or print rights, and
                        ' an owner password is set.
                        If IsReserved Then
                            objPagesExporter.Security.AllowCopyContent = False
                            objPagesExporter.Security.AllowEditContent = False
                            objPagesExporter.Security.AllowPrint = False
                            objPagesExporter.Security.OwnerPassword = BasPrintPreviewMain.ConvertLegacyCharset("<pdf-owner-password>")
                        Else
                            objPagesExporter.Security.AllowCopyContent = True
                            objPagesExporter.Security.AllowEditContent = True
                            objPagesExporter.Security.AllowPrint = True
                        End If
                        ' Clearing the local variable leaves the exporter in the PdfExporter
                        ' field, which DoExport uses next.
                        objPagesExporter = Nothing
                        ' DoExport runs the export to the chosen file, and progress arrives
                        ' through ExportProgress_Event.
                        C1.C1Preview.Forms.ProgressForm.DoExport(PdfExporter, vMySaveFileDialog.FileName)
                    Case 2
                        ' As with PDF, the assignment attaches LongRTFExportOperation to this
                        ' exporter's progress.
                        RtfExporter = CType(ExportProviders.RtfExportProvider.NewExporter(), C1.C1Preview.Export.RtfExporter)
                        With RtfExporter
                            .Document = Me.PrintPreviewControl.Document
                            .ShowOptions = True
                            .Paginated = True
                            .UseDrawingCanvas = True
                            .Preview = False
                            .FixedPositioning = True
                            .OpenXmlDocument = False
                        End With
                        C1.C1Preview.Forms.ProgressForm.DoExport(RtfExporter, vMySaveFileDialog.FileName)
                End Select

                ' Restores the cursor that the progress handlers set to AppStarting.
                Me.PrintPreviewControl.PreviewPane.Cursor = Cursors.Default

            End If
        Catch ex As Exception
            ' Restores the cursor on failure too, before the error is reported under the save
            ' action label.
            Me.PrintPreviewControl.PreviewPane.Cursor = Cursors.Default
            ShowException(ex, My.Resources.SaveAction)
        End Try
    End Sub


    ''' <summary>
    ''' Removes the first tab in the navigation panel, then records this so that HideOutlineTab can
    ''' allow for the shift.
    ''' </summary>
    Public Sub HideOPagesTab()
        ' Removing a tab shifts the remaining tabs down by one: once the pages tab at index 0 is
        ' gone, the outline tab is at index 0.
        Me.PrintPreviewControl.NavigationPanel.Controls.RemoveAt(0)
        PagesTabHidden = True
    End Sub

    Public Sub HideOutlineTab()
        ' For example, with the pages tab still present the outline tab is at index 1; after
        ' HideOPagesTab it is at index 0.
        Me.PrintPreviewControl.NavigationPanel.Controls.RemoveAt(If(PagesTabHidden, 0, 1))
    End Sub

#End Region

    '--------------------------
    ' Initialisation
    '--------------------------
    ' Initialise the printer.
    '---------------------------
    <System.ComponentModel.Description("Initialise the printer.")> _
    Public Sub Initialise()

        Dim lOutlineView As C1.Win.C1Preview.C1PreviewOutlineView

        ' The label shown with any error raised during initialisation.
        Dim lStrErrSource As String = My.Resources.Initialise
        Try
            BasPrintPreviewMain._traceLogger.Configure(My.Resources.S1PrintPreviewCotrol, My.Resources.PrintPreviewControl, My.Resources.ReadingComponent)

            ' Keeps a Graphics for this control in a module-wide field and measures it in Document
            ' units.
            BasPrintPreviewMain._previewGraphics = PrintPreviewControl.CreateGraphics()
            BasPrintPreviewMain._previewGraphics.PageUnit = Drawing.GraphicsUnit.Document

            With PrintPreviewControl
                .NavigationPanelVisible = True
                ' Zoom and mouse modes are set from numeric enum values.
                .PreviewPane.ZoomMode = CType(3, ZoomModeEnum)
                .PreviewPane.MouseMode = CType(1, MouseModeEnum)
                .PreviewPane.AntiAliased = True
                .PreviewPane.CompatibilityOptions.UseGdiPlusTextRendering = True
                ' Handlers run in the order added, so the outline marker is drawn before
                ' PreviewReady is raised on the same paint.
                AddHandler .PreviewPane.Paint, AddressOf S1PrintPreviewControl_Paint
                AddHandler .PreviewPane.Paint, AddressOf RaisePreviewReady
            End With

            ' Searches the control's child tree for the outline view; if none is found, outline
            ' selections mark nothing.
            lOutlineView = CType(GetPreviewControl(PrintPreviewControl, GetType(C1.Win.C1Preview.C1PreviewOutlineView)), C1.Win.C1Preview.C1PreviewOutlineView)

            If Not lOutlineView Is Nothing Then
                AddHandler lOutlineView.AfterSelect, AddressOf ChangeOutlineNode
            End If
        Catch ex As Exception
            ShowException(ex, lStrErrSource)
        End Try
    End Sub

    ''' <summary>
    ''' Reacts to an outline selection. A node whose Tag is Nothing, or whose location is Nothing,
    ''' leaves the current mark unchanged.
    ''' </summary>
    Private Sub ChangeOutlineNode(ByVal sender As Object, ByVal e As TreeViewEventArgs)
        Dim lOutlineNode As OutlineNode
        Dim lRenderObject As RenderObject
        lOutlineNode = CType(e.Node.Tag, OutlineNode)
        If Not lOutlineNode Is Nothing Then
            lRenderObject = CType(lOutlineNode.Location, RenderObject)
            If Not lRenderObject Is Nothing Then
                SetDocumentRenderObject(lRenderObject)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refresh repaints the pane at once, so S1PrintPreviewControl_Paint draws the marker at the
    ''' newly selected object.
    ''' </summary>
    Private Sub SetDocumentRenderObject(ByVal RenderObject As RenderObject)
        SelectedRenderObject = RenderObject
        Me.PrintPreviewControl.PreviewPane.Refresh()
    End Sub

    '---------------------------
    ' Find a control in the parents collection by its type.
    '
    ' Parameters:
    '   lCollectionOrControl [ByVal] [Control]
    '       A collection or control to be analized. All registered controls
    '       of this collection will be tested together with owning container
    '       and the parent control if passed.
    '   lType [ByVal] [Type]
    '       The type of the searched control
    '
    ' Return value:
    '   The control found or Nothing otherwise.
    '---------------------------
    Private Function GetPreviewControl(ByVal lCollectionOrControl As System.Windows.Forms.Control, ByVal lType As _
    Type) As System.Windows.Forms.Control
        ' Depth-first search: each child is tested, then its own children are searched before its
        ' later siblings. The starting control itself is never tested. Example: if a panel that is
        ' the first child contains the outline view, that view is returned before the second child
        ' is looked at.
        Dim lNested As System.Windows.Forms.Control
        For Each lCurrent As System.Windows.Forms.Control In lCollectionOrControl.Controls
            If lType.IsAssignableFrom(lCurrent.GetType()) Then
                GetPreviewControl = lCurrent
                Exit Function
            Else
                lNested = GetPreviewControl(lCurrent, lType)
                If Not lNested Is Nothing Then
                    GetPreviewControl = lNested
                    Exit Function
                End If
            End If
        Next
        ' Reached only when no descendant matches.
        GetPreviewControl = Nothing
    End Function
    'END OF GETPREVIEWCONTROL

    <System.ComponentModel.Description("An event raised to indicate long printing operation.")> _
    Private Sub PrintLongOperation(ByVal sender As Object, ByVal e As LongOperationEventArgs) Handles MultiDocument.LongOperation
        ' Passes the document's printing progress to the host and lets the UI process messages.
        RaiseEvent LongOperation(sender, e)
        System.Windows.Forms.Application.DoEvents()
    End Sub
    'END OF PRINTLONGOPERATION


    <System.ComponentModel.Description("An event raised to indicate long RTF exporting operation.")> _
    Private Sub LongRTFExportOperation(ByVal sender As Object, ByVal e As LongOperationEventArgs) Handles RtfExporter.LongOperation
        ' Same cursor handling as the PDF progress handler; Save restores it afterwards.
        If PrintPreviewControl.PreviewPane.Cursor <> Cursors.AppStarting Then
            PrintPreviewControl.PreviewPane.Cursor = Cursors.AppStarting
        End If
        RaiseEvent LongOperation(sender, e)
        System.Windows.Forms.Application.DoEvents()
    End Sub
    'END OF LONGRTFEXPORTOPERATION


    <System.ComponentModel.Description("Flushes the contents of the current " & _
        "line and generates the document.")> _
    Public Sub ShowDocument(ByVal doc As Object)
        ' Accepts any object. MultiDocument is set only when the object is an S1MultiDocument;
        ' otherwise it becomes Nothing and no busy or progress events are forwarded.
        PrintPreviewControl.Document = doc
        MultiDocument = TryCast(doc, S1MultiDocument)
        ' An outline item marked in the previous document is not marked in this one.
        SelectedRenderObject = Nothing
        ' Removing before adding keeps exactly one handler per button even when ShowDocument is
        ' called many times; removing a handler that is not attached does nothing.
        RemoveHandler PrintPreviewControl.ToolBars.File.Print.Click, AddressOf Print_Clicked
        AddHandler PrintPreviewControl.ToolBars.File.Print.Click, AddressOf Print_Clicked
        RemoveHandler PrintPreviewControl.ToolBars.File.Save.Click, AddressOf Save_Clicked
        AddHandler PrintPreviewControl.ToolBars.File.Save.Click, AddressOf Save_Clicked
        PrintPreviewControl.ToolBars.File.Print.Tag = Nothing
        PrintPreviewControl.ToolBars.File.Save.Tag = Nothing
        ' Arms a single PreviewReady for the next paint of the pane.
        PreviewPending = True
    End Sub
    'END OF SHOWDOCUMENT

    Private Sub RaisePreviewReady(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Fires once per ShowDocument: later paints return here until ShowDocument arms the flag
        ' again.
        If Not PreviewPending Then Exit Sub
        PreviewPending = False
        RaiseEvent PreviewReady()
    End Sub

#Region "<< Properties >>"
    Public ReadOnly Property PreviewPane() As C1.Win.C1Preview.C1PreviewPane
        Get
            Return PrintPreviewControl.PreviewPane
        End Get
    End Property

    ''' <summary>
    ''' The width of the navigation panel that holds the outline tab, in pixels.
    ''' </summary>
    Public Property PreviewOutlineTabWidth() As Integer
        Get
            ' Gets or sets the width of the navigation panel, in pixels.
            Return PrintPreviewControl.NavigationPanel.Width
        End Get
        Set(ByVal value As Integer)
            PrintPreviewControl.NavigationPanel.Width = value
        End Set
    End Property

    ''' <summary>
    ''' The printer that Print uses.
    ''' </summary>
    Public Property PrinterName() As String
        Get
            Return PrinterNameValue
        End Get
        Set(ByVal value As String)
            PrinterNameValue = value
        End Set
    End Property

    ''' <summary>
    ''' Enables the toolbar's Print button.
    ''' </summary>
    Public WriteOnly Property AllowPrint() As Boolean
        Set(ByVal value As Boolean)
            ' Takes effect immediately on the toolbar's Print button.
            PrintPreviewControl.ToolBars.File.Print.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Enables the toolbar's Save button.
    ''' </summary>
    Public WriteOnly Property AllowSave() As Boolean
        Set(ByVal value As Boolean)
            PrintPreviewControl.ToolBars.File.Save.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Print in colour (True) or in black and white.
    ''' </summary>
    Public Property ColorMode() As Boolean
        Get
            Return ColorModeValue
        End Get
        Set(ByVal value As Boolean)
            ColorModeValue = value
        End Set
    End Property

    ''' <summary>
    ''' The folder that the Save dialog opens in; Nothing or empty for the reports folder.
    ''' </summary>
    Public Property ExportDirectory() As String
        Get
            Return ExportDirectoryValue
        End Get
        Set(ByVal value As String)
            ExportDirectoryValue = value
        End Set
    End Property

    ''' <summary>
    ''' Print in landscape.
    ''' </summary>
    Public Property Landscape() As Boolean
        Get
            Return LandscapeValue
        End Get
        Set(ByVal value As Boolean)
            LandscapeValue = value
        End Set
    End Property

    ''' <summary>
    ''' The paper that Print picks on the printer, where the printer has it.
    ''' </summary>
    Public Property PaperKInd() As System.Drawing.Printing.PaperKind
        Get
            Return PaperKindValue
        End Get
        Set(ByVal value As System.Drawing.Printing.PaperKind)
            PaperKindValue = value
        End Set
    End Property

    ''' <summary>
    ''' The multi-document shown, whose busy state and progress this control passes on.
    ''' </summary>
    Public Property S1MultiDocument() As S1MultiDocument
        Get
            ' Unlike ShowDocument, the setter below neither rebinds the toolbar buttons nor arms
            ' PreviewReady, and it keeps the current outline mark.
            Return MultiDocument
        End Get
        Set(ByVal value As S1MultiDocument)
            MultiDocument = value
            PrintPreviewControl.Document = value
        End Set
    End Property

    Public Property StatusBarVisible() As Boolean
        Get
            Return StatusBarVisibleValue
        End Get
        Set(ByVal value As Boolean)
            StatusBarVisibleValue = value
        End Set
    End Property

    Public Property ZoomFactor() As Double
        Get
            ' Passes through to the pane; nothing is stored here.
            ZoomFactor = PrintPreviewControl.PreviewPane.ZoomFactor
        End Get
        Set(ByVal value As Double)
            PrintPreviewControl.PreviewPane.ZoomFactor = value
        End Set
    End Property
    'END OF ZOOMFACTOR

    Public WriteOnly Property ShowPrintableArea() As Boolean
        Set(ByVal value As Boolean)
            PrintPreviewControl.PreviewPane.ShowPrintableArea = value
        End Set
    End Property
    'END OF SHOWPRINTABLE

    Public Property ZoomMode() As C1.Win.C1Preview.ZoomModeEnum
        Get
            ZoomMode = PrintPreviewControl.PreviewPane.ZoomMode
        End Get
        Set(ByVal value As C1.Win.C1Preview.ZoomModeEnum)
            PrintPreviewControl.PreviewPane.ZoomMode = value
        End Set
    End Property
    'END OF ZOOMMODE

    Public Property AvailablePreviewActions() As C1.Win.C1Preview.C1PreviewActionFlags
        Get
            AvailablePreviewActions = PrintPreviewControl.AvailablePreviewActions
        End Get
        Set(ByVal value As C1.Win.C1Preview.C1PreviewActionFlags)
            PrintPreviewControl.AvailablePreviewActions = value
        End Set
    End Property
    'END OF AVAILABLEPREVIEW

    Public Property PrintDocument() As S1MultiDocument
        Get
            ' Unlike Document, setting this leaves MultiDocument unchanged, so the new document's
            ' busy and progress events are not forwarded.
            Return CType(PrintPreviewControl.Document, S1MultiDocument)
        End Get
        Set(ByVal value As S1MultiDocument)
            PrintPreviewControl.Document = value
        End Set
    End Property
    'GET MULTIDOUMENT AND SET

    Public ReadOnly Property Images() As System.Windows.Forms.ImageList.ImageCollection
        Get
            ' The images held by the designer's ImageList1.
            Images = ImageList1.Images
        End Get
    End Property
    'END OF IMAGES

    Public Property NavigationPanel() As Boolean
        Get
            ' Reads and writes the same panel visibility as ShowNavigationPanel.
            NavigationPanel = PrintPreviewControl.NavigationPanelVisible
        End Get
        Set(ByVal value As Boolean)
            PrintPreviewControl.NavigationPanelVisible = value
        End Set
    End Property

    Public Property ExportFileName() As String
        Get
            ' The value read by Save as the dialog's first file name.
            ExportFileName = ExportFileNameValue
        End Get
        Set(ByVal Value As String)
            ExportFileNameValue = Value
        End Set
    End Property

    <System.ComponentModel.Description("Returns PrintDocument object.")> _
    Public Property Document() As S1MultiDocument
        Get
            Document = CType(PrintPreviewControl.Document, S1MultiDocument)
        End Get
        Set(ByVal Value As S1MultiDocument)
            ' Sets the shown document and the event source together, without the toolbar rebinding
            ' that ShowDocument performs.
            PrintPreviewControl.Document = Value
            MultiDocument = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue(True), _
    System.ComponentModel.Browsable(False), _
    System.ComponentModel.Description("Show or hide the navigation panel ")> _
    Public Property ShowNavigationPanel() As Boolean
        Get
            Return PrintPreviewControl.NavigationPanelVisible
        End Get
        Set(ByVal Value As Boolean)
            PrintPreviewControl.NavigationPanelVisible = Value
        End Set
    End Property

    Public WriteOnly Property ShowSave() As Boolean
        Set(ByVal value As Boolean)
            ' Hides or shows the toolbar's Save button, which is separate from AllowSave's enabled
            ' state.
            PrintPreviewControl.ToolBars.File.Save.Visible = value
        End Set
    End Property
    'end property ShowSave

    <System.ComponentModel.Description("Returns or set if Top ToolStrip Panel is visble.")> _
    Public Property ShowToolBars() As Boolean
        Get
            Return PrintPreviewControl.TopToolStripPanelVisible
        End Get
        Set(ByVal Value As Boolean)
            ' Shows or hides the whole top tool strip area.
            PrintPreviewControl.TopToolStripPanelVisible = Value
        End Set
    End Property

    <System.ComponentModel.Description("Returns true if Top ToolStrip Panel is visble.")> _
    Public ReadOnly Property ToolBars() As C1.Win.C1Preview.C1PrintPreviewControl.PreviewToolBars
        Get
            ToolBars = PrintPreviewControl.ToolBars
        End Get
    End Property
#End Region

    Private Sub S1PrintPreviewControl_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        ' With no outline selection there is nothing to mark.
        If SelectedRenderObject Is Nothing Then
            Exit Sub
        End If

        Dim selectedFragment As C1.C1Preview.RenderFragment
        Dim markerFragment As C1.C1Preview.RenderFragment
        Dim pane As C1.Win.C1Preview.C1PreviewPane
        Dim rect1 As C1.C1Preview.RectangleD
        Dim rect2 As C1.C1Preview.RectangleD
        Dim pixelRect1 As C1.C1Preview.RectangleD
        Dim pixelRect2 As C1.C1Preview.RectangleD
        Dim rect1F As System.Drawing.RectangleF
        Dim rect2F As System.Drawing.RectangleF
        Dim x, y As Double
        Dim SideOfTriangle As Double
        Dim trianglePoints() As System.Drawing.Point

        ' Only the first fragment is used, so an object spanning several pages is marked on its
        ' first page.
        selectedFragment = SelectedRenderObject.Fragments(0)

        ' The marker fragment comes through late-bound members whose names are held in resources:
        ' a property of the document, then an indexed member read at index 0.
        markerFragment = CType(CallByName(CallByName(Me.PrintPreviewControl.Document, My.Resources.PaintSourceMember, CallType.Get), _
                  My.Resources.PaintFragmentMember, CallType.Get, 0), C1.C1Preview.RenderFragment)

        pane = Me.PrintPreviewControl.PreviewPane
        rect1 = selectedFragment.Bounds
        rect2 = markerFragment.Bounds
        ' Both bounds are converted with the pane's horizontal and vertical DPI into the unit that
        ' PageToClient receives.
        pixelRect1 = SelectedRenderObject.Document.ConvertRectangle(rect1, CType(5, C1.C1Preview.UnitTypeEnum), pane.DpiX, pane.DpiY)
        pixelRect2 = markerFragment.Document.ConvertRectangle(rect2, CType(5, C1.C1Preview.UnitTypeEnum), pane.DpiX, pane.DpiY)

        ' Both rectangles are placed using the selected fragment's page index, so the marker
        ' appears on that page.
        rect1F = pane.PageToClient(selectedFragment.PageIndex, pixelRect1.ToRectangle())
        rect2F = pane.PageToClient(selectedFragment.PageIndex, pixelRect2.ToRectangle())

        ' The triangle starts 10 units left of the marker fragment, at the top of the selected
        ' object, and its height equals the marker's height.
        x = rect2F.X - 10
        y = rect1F.Y
        SideOfTriangle = rect2F.Height

        ' Worked example: rect2F.X of 100, rect2F.Height of 12 and rect1F.Y of 40 give the points
        ' (90,40), (96,46) and (90,52), a triangle pointing right.
        ReDim trianglePoints(2)
        trianglePoints(0) = New System.Drawing.Point(CInt(x), CInt(y))
        trianglePoints(1) = New System.Drawing.Point(CInt(x + SideOfTriangle / 2), CInt(y + SideOfTriangle / 2))
        trianglePoints(2) = New System.Drawing.Point(CInt(x), CInt(y + SideOfTriangle))
        Dim mySolidBrush As New System.Drawing.SolidBrush(System.Drawing.Color.Green)

        e.Graphics.FillPolygon(mySolidBrush, trianglePoints, _
            System.Drawing.Drawing2D.FillMode.Winding)
        ' The brush is created on each paint and released right after the fill.
        mySolidBrush.Dispose()
    End Sub


End Class
End Namespace
