' Wires the watermark and indent options of the print options window to the shared configuration
' in PrintHelpers, and builds a sample preview from a fixed list of Visual Basic keyword lines.
' Each initialiser copies configuration values into its controls before attaching change handlers,
' and those handlers write control state back into the configuration. PrintHelpers.IsTocEnabled
' acts as a shared guard: the handlers do nothing while it is set, and an indent size change sets
' it around its own update before queuing ResetStyle on the dispatcher. GeneratePreview rebuilds
' the preview documents from scratch into the control that InitializePreviewControl hosts in
' grdPrintPreview.
Imports System.Windows
Imports System.Windows.Threading
Imports BelveNex.PrintPreview
Imports CodePrinting

Namespace VBAcodePrint

Partial Friend Class PrintOptionsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Parameterless delegate type that lets RebuildPreview hand ResetStyle to
    ''' Dispatcher.BeginInvoke, which takes a Delegate.
    ''' </summary>
    Private Delegate Sub RefreshCallback()
    ''' <summary>The renderer of the sample code in the preview.</summary>
    Private _sourceRenderer As SourceCodeRenderer

    ''' <summary>
    ''' Copies the checkbox state into the watermark configuration and enables the filename label,
    ''' box and browse button only while watermark output is on. Does nothing while
    ''' PrintHelpers.IsTocEnabled is set. IsChecked.Value throws if the checkbox is in its
    ''' indeterminate (Nothing) state, and the Catch reports that instead of letting it escape.
    ''' </summary>
    Private Sub chkOutputWatermark_Changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim cFunctionName As String = "chkOutputWatermark_Changed"

        If (PrintHelpers.IsTocEnabled) Then Return

        Try
            PrintHelpers.Config.Watermark.OutputWatermark = chkOutputWatermark.IsChecked.Value
            lblWatermarkFilename.IsEnabled = PrintHelpers.Config.Watermark.OutputWatermark
            txtWatermarkFilename.IsEnabled = PrintHelpers.Config.Watermark.OutputWatermark
            btnBrowseWatermarkFilename.IsEnabled = PrintHelpers.Config.Watermark.OutputWatermark

        Catch ex As Exception
            PrintHelpers.ReportException(ex, cFunctionName)
        End Try

    End Sub

    ''' <summary>
    ''' Loads the watermark controls from configuration. The checkbox state is assigned before the
    ''' Checked and Unchecked handlers are attached, so this first assignment does not run
    ''' chkOutputWatermark_Changed and write back into the configuration.
    ''' </summary>
    Private Sub InitializeWatermarkOptions()
        PrintHelpers.Labels.ApplyToControls(Me, chkOutputWatermark, lblWatermarkFilename)

        lblWatermarkFilename.IsEnabled = PrintHelpers.Config.Watermark.OutputWatermark
        txtWatermarkFilename.Text = PrintHelpers.Config.Watermark.WatermarkFilename

        chkOutputWatermark.IsChecked = PrintHelpers.Config.Watermark.OutputWatermark
        txtWatermarkFilename.IsEnabled = PrintHelpers.Config.Watermark.OutputWatermark
        btnBrowseWatermarkFilename.IsEnabled = PrintHelpers.Config.Watermark.OutputWatermark

        AddHandler chkOutputWatermark.Checked, AddressOf chkOutputWatermark_Changed
        AddHandler chkOutputWatermark.Unchecked, AddressOf chkOutputWatermark_Changed
        AddHandler btnBrowseWatermarkFilename.Click, AddressOf btnBrowseWatermark_Click

        ' Whichever of this method and InitializeIndentOptions runs later leaves keyboard focus on
        ' its own checkbox.
        chkOutputWatermark.Focus()
    End Sub

    ''' <summary>
    ''' Queues ResetStyle on the window's dispatcher instead of running it now, so it runs after the
    ''' current handler returns. When called from OnIndentSizeChanged, that is after IsTocEnabled
    ''' has been cleared again.
    ''' </summary>
    Public Sub RebuildPreview()
        Dispatcher.BeginInvoke(New RefreshCallback(AddressOf ResetStyle))
    End Sub

    ''' <summary>
    ''' Creates the preview control and hosts it in a WindowsFormsHost. Printing and saving from the
    ''' preview are off and no document is attached yet; GeneratePreview supplies the document and
    ''' replaces the custom zoom with whole-page zoom.
    ''' </summary>
    Private Sub InitializePreviewControl()
        Dim S1PPWindowsHost As System.Windows.Forms.Integration.WindowsFormsHost = New System.Windows.Forms.Integration.WindowsFormsHost

        S1PrintPreviewControl = New BelveNex.PrintPreview.S1PrintPreviewControl
        S1PrintPreviewControl.AllowPrint = False
        S1PrintPreviewControl.AllowSave = False
        S1PrintPreviewControl.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        S1PrintPreviewControl.ColorMode = True
        S1PrintPreviewControl.Document = Nothing
        S1PrintPreviewControl.ExportDirectory = Nothing
        S1PrintPreviewControl.ExportFileName = Nothing
        S1PrintPreviewControl.Landscape = False
        S1PrintPreviewControl.Name = "S1PrintPreviewControl1"
        S1PrintPreviewControl.NavigationPanel = False
        S1PrintPreviewControl.PaperKInd = System.Drawing.Printing.PaperKind.Custom
        S1PrintPreviewControl.PrintDocument = Nothing
        S1PrintPreviewControl.S1MultiDocument = Nothing
        S1PrintPreviewControl.ShowToolBars = True
        S1PrintPreviewControl.ZoomFactor = 0.316783577169519
        S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.Custom
        S1PrintPreviewControl.AvailablePreviewActions = CType(40894496L, C1.Win.C1Preview.C1PreviewActionFlags)
        S1PrintPreviewControl.ShowNavigationPanel = False
        S1PrintPreviewControl.ShowPrintableArea = False
        S1PrintPreviewControl.Padding = New System.Windows.Forms.Padding(0, 0, 0, 0)
        S1PrintPreviewControl.StatusBarVisible = False

        S1PPWindowsHost.Child = S1PrintPreviewControl
        S1PPWindowsHost.Visibility = Visibility.Visible

        ' Clearing first keeps exactly one host in the grid even if this method runs again.
        grdPrintPreview.Children.Clear()
        grdPrintPreview.Children.Add(S1PPWindowsHost)
    End Sub

    ''' <summary>
    ''' Rebuilds the sample preview from scratch: disposes the previous documents, creates new ones
    ''' from the current configuration, renders each sample line through the source renderer and
    ''' generates the result into the preview control. _isPrintingPreview makes a nested call return
    ''' at once. The cleanup after the Try block runs after success and after a reported exception
    ''' alike, resetting the renderer, the job, the guard flag and the wait cursor.
    ''' </summary>
    Friend Overloads Sub GeneratePreview(Optional ByVal alreadyRunning As Boolean = False)
        Dim cFunctionName As String = "PrintPreview"

        Dim line As String = ""

        If _isPrintingPreview Then Return
        Try
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

            If Not (_printDocument Is Nothing) Then
                _printDocument.Dispose()
                _printDocument = Nothing
            End If

            _printDocument = Nothing

            If (_multiDocument IsNot Nothing) Then
                _multiDocument.Dispose()
                _multiDocument = Nothing
            End If

            ' Set only after the old documents are disposed, and cleared again at the end of the
            ' method.
            _isPrintingPreview = True

            _multiDocument = New S1MultiDocument
            _multiDocument.Reserved = False
            _multiDocument.Printer = PrintHelpers.Config.PrintSettings.PrinterName
            _printDocument = New S1PrintDocument(PrintHelpers.Config.FontManager, False)
            _printSettings = New CodePrintJob
            ' The page setup is applied to the new print document before anything is rendered into
            ' it.
            _printSettings.ApplyPageSetup(_printDocument)

            _renderSource = New S1RenderSourceCode(_printDocument)
            _footerStyle = _printDocument.getStyle(BelveNex.PrintPreview.enFonts.en_Code_Comment)

            ' The footer timestamp comes from Now at the moment the preview is built.
            _printDocument.SetPageHeaderFooter(EmbeddedStringTable.GetString(26553), "Printed: " + Format(Now, "dddd, MMMM dd, yyyy Thh:mm:ss tt") + EmbeddedStringTable.GetString(26663), 0, False, True)

            ' The control stays hidden while the document is built and is shown again once
            ' Generate has run, or by the Catch when building fails.
            With S1PrintPreviewControl
                .Document = _multiDocument
                .Visible = False
                .AvailablePreviewActions = CType(40894496L, C1.Win.C1Preview.C1PreviewActionFlags)
                .ShowNavigationPanel = False

                _printSettings.InitializePreview(_printDocument, S1PrintPreviewControl, _renderArea, _renderSource)

                _sourceRenderer = _printSettings.RenderTarget
                ' The renderer is read from the job only after InitializePreview has been given
                ' the document, control, render area and source renderer.
                _sourceRenderer.Lines = _printSettings.BuildLineEntries(New Integer() {9, 23})

                ' The sample lines are added only once; _itemsCollection keeps them across later
                ' previews, so every build renders the same lines. The collection is 1-based,
                ' matching the loop from 1 to Count below, and the two empty entries render as
                ' blank lines.
                If _itemsCollection.Count = 0 Then
                    With _itemsCollection
                        .Add("Dim", Nothing, Nothing)
                        .Add("HelpContextId", Nothing, Nothing)
                        .Add("", Nothing, Nothing)
                        .Add("Private Const", Nothing, Nothing)
                        .Add("Public Const", Nothing, Nothing)
                        .Add("Const", Nothing, Nothing)
                        .Add("Public Function", Nothing, Nothing)
                        .Add("Private Function", Nothing, Nothing)
                        .Add("Public Sub", Nothing, Nothing)
                        .Add("Private Sub", Nothing, Nothing)
                        .Add("Public Property Get", Nothing, Nothing)
                        .Add("Private Property Get", Nothing, Nothing)
                        .Add("Public Property Let", Nothing, Nothing)
                        .Add("Private Property Let", Nothing, Nothing)
                        .Add("Public Property Set", Nothing, Nothing)
                        .Add("Private Property Set", Nothing, Nothing)
                        .Add("End Function", Nothing, Nothing)
                        .Add("End Sub", Nothing, Nothing)
                        .Add("", Nothing, Nothing)
                        .Add("MsgBox", Nothing, Nothing)
                        .Add("Err", Nothing, Nothing)
                        .Add("Private Function", Nothing, Nothing)
                        .Add("GoTo", Nothing, Nothing)
                        .Add("Exit Property", Nothing, Nothing)
                        .Add("Resume Next", Nothing, Nothing)
                        .Add("End Property", Nothing, Nothing)
                        .Add("If", Nothing, Nothing)
                        .Add("Then", Nothing, Nothing)
                        .Add("Else", Nothing, Nothing)
                        .Add("ElseIf", Nothing, Nothing)
                        .Add("End If", Nothing, Nothing)
                        .Add("For", Nothing, Nothing)
                    End With
                End If

                Dim keywordCounter As Integer
                Dim lengthKeyword As Boolean
                Dim enumSourceCodeBlock As PrintHelpers.HeaderKind

                keywordCounter = 1

                PrintHelpers.PrintCopies = 1
                ' Indent spacing is read from configuration at build time, so a changed indent
                ' size appears only in the next build.
                _renderSource.IndentSize = PrintHelpers.Config.Indent.IndentSpacing

                For xmlCounter = 1 To _itemsCollection.Count
                    PrintHelpers.TotalPages = xmlCounter
                    line = _itemsCollection.Item(xmlCounter) & vbCr
                    If line.IndexOf("Private Function") >= 0 Then
                        If PrintHelpers.Config.DividerLineOptions(1).Kind <> 0 Then
                            enumSourceCodeBlock = PrintHelpers.HeaderKind.HeaderPage
                        End If
                    Else
                        _sourceRenderer.ProcessLine(xmlCounter,
                                                    line,
                                                    "",
                                                    lengthKeyword,
                                                    True,
                                                    False,
                                                    False,
                                                    False,
                                                    False,
                                                    enumSourceCodeBlock,
                                                    True,
                                                    False)

                        keywordCounter = keywordCounter + 1
                    End If
                Next

                ' Finalising happens after every line is processed and before the document is
                ' added to the multi-document and generated.
                _renderSource.FinaliseSourceCodeLines()

                _multiDocument.AddDocument(_printDocument, False)
                _multiDocument.Generate()

                .Visible = True
            End With

            ' Whole-page zoom is set only after a successful build; on failure the control keeps
            ' its previous zoom.
            S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.WholePage
            S1PrintPreviewControl.ZoomFactor = 1

        Catch ex As Exception
            PrintHelpers.ReportException(ex, cFunctionName)
            ' Shows the control again so a failed build does not leave the preview area hidden.
            S1PrintPreviewControl.Visible = True
        End Try

        ' The renderer and the job live only for one build; the job is disposed here, while the
        ' print document and multi-document stay alive for the preview control to display.
        _sourceRenderer = Nothing

        If (_printSettings IsNot Nothing) Then
            _printSettings.Dispose()
            _printSettings = Nothing
        End If

        _isPrintingPreview = False
        System.Windows.Input.Mouse.OverrideCursor = Nothing

    End Sub

    ''' <summary>
    ''' Loads the indent controls from configuration before attaching handlers, as
    ''' InitializeWatermarkOptions does. It also limits the line number interval to whole numbers
    ''' from 1 to 10 in steps of 1.
    ''' </summary>
    Private Sub InitializeIndentOptions()
        PrintHelpers.Labels.ApplyToControls(Me, chkIndent, lblIndentSize)

        chkIndent.IsChecked = PrintHelpers.Config.Indent.IndentCode
        txtIndentSize.Value = PrintHelpers.Config.Indent.IndentSpacing
        lblIndentSize.IsEnabled = PrintHelpers.Config.Indent.IndentCode
        txtIndentSize.IsEnabled = PrintHelpers.Config.Indent.IndentCode
        With txtLineNumberInterval
            .DecimalPlaces = 0
            .Minimum = 1
            .Maximum = 10
            .Increment = 1
        End With

        AddHandler chkIndent.Checked, AddressOf chkIndent_Changed
        AddHandler chkIndent.Unchecked, AddressOf chkIndent_Changed
        AddHandler txtIndentSize.ValueChanged, AddressOf OnIndentSizeChanged

        chkIndent.Focus()
    End Sub

    ''' <summary>
    ''' Mirrors chkOutputWatermark_Changed for indentation: stores the checkbox state and enables
    ''' the size label and box only while indenting is on. It does not rebuild the preview.
    ''' </summary>
    Private Sub chkIndent_Changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim cFunctionName As String = "chkIndent_Changed"

        If (PrintHelpers.IsTocEnabled) Then Return

        Try
            PrintHelpers.Config.Indent.IndentCode = chkIndent.IsChecked.Value
            lblIndentSize.IsEnabled = PrintHelpers.Config.Indent.IndentCode
            txtIndentSize.IsEnabled = PrintHelpers.Config.Indent.IndentCode

        Catch ex As Exception
            PrintHelpers.ReportException(ex, cFunctionName)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the new indent size and queues a preview rebuild. IsTocEnabled is set meanwhile so
    ''' the checkbox handlers ignore changes and a re-entrant call returns at once. Convert.ToInt32
    ''' rounds a Decimal to the nearest integer with ties to even, so 2.5 becomes 2 and 3.5 becomes
    ''' 4.
    ''' </summary>
    Private Sub OnIndentSizeChanged(newValue As System.Decimal)
        If (PrintHelpers.IsTocEnabled) Then Return

        PrintHelpers.IsTocEnabled = True

        PrintHelpers.Config.Indent.IndentSpacing = Convert.ToInt32(newValue)
        RebuildPreview()

        PrintHelpers.IsTocEnabled = False
    End Sub
End Class
End Namespace
