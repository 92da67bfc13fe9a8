' Runs one complete code-printing job. It checks the editor host, builds a combined preview
' document, renders the code chosen by ProcedureSettings.ProcessingWhat into it, then adds an
' optional index, table of contents and cover sheet, and finally previews, prints or exports the
' result. The job's state is shared through PrintHelpers (current operation, print section,
' printing flag, active project and component) and through this class's fields, which hold the
' preview window, the combined document, the two tree views and the separate cover and TOC
' documents. The cover and TOC documents and their render areas are created before the code is
' rendered, but they are filled and attached only afterwards. _isCancelled is raised for the
' length of a job, so a second call made while one is running only shows a message.
Imports System.IO
Imports BelveNex.VBEditor.Extensions
Imports BelveNex.PrintPreview
Imports BelveNexTools.Interop.VBAExtensibility

Namespace CodePrinting
Partial Friend Class CodePrintJob : Implements IDisposable
#Region " Methods "
    ''' <summary>
    ''' Entry point for a job started from the solution explorer window. The window passed in
    ''' becomes the job's progress and selection UI. A failure inside a rendering branch sets bError
    ''' and suppresses all output, while any other exception goes to PrintHelpers.ReportException
    ''' together with the file name gathered so far.
    ''' </summary>
    Friend Sub PrintCode(ByVal p_winSolutionExplorer As VBAcodePrint.SolutionExplorerWindow)

        ' Stays empty unless the remote report below is posted; after that it holds a string-table
        ' value, which the outer Catch hands to ReportException.
        Dim strFileName As String = ""
        ' Any rendering branch that shows an error message sets this to True; while it is True, no
        ' index, TOC, cover, preview, print or export is produced.
        Dim bError As Boolean
        Dim enProcWhat As PrintHelpers.enProcessingWhat

        Try

            ' Sets the log context for the entries this job writes; the third part is left empty.
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(3345), "")

            ' Without an editor instance nothing can be read, so the job ends here, before
            ' _isCancelled is raised and before any cursor or culture change, leaving nothing to
            ' reset.
            If PrintHelpers.VbeInstance Is Nothing Then
                Exit Sub
            End If

            Dim vbeApp As BelveNexTools.Interop.VBAExtensibility.VBE
            vbeApp = PrintHelpers.VbeInstance
            Dim hostApplication As BelveNex.VBEditor.IHostApplication
            ' Only the version string of the host application is kept; the reference is dropped as
            ' soon as the string has been read.
            hostApplication = vbeApp.HostApplication()
            Dim sVersion As String = hostApplication.Version()
            hostApplication = Nothing

            Dim hostName As String
            Dim sSeparator As String = EmbeddedStringTable.GetString(3358)
            ' hostName is the part of the version text that PrintHelpers.TextBefore returns for
            ' the separator read from the string table.
            hostName = PrintHelpers.TextBefore(sVersion, sSeparator)
            ' IsBusy becomes True when the version is empty or when hostName equals any of the
            ' seven names read from the string table; the report further down is posted only while
            ' IsBusy stays False.
            PrintHelpers.IsBusy = (sVersion = "") Or _
                                  (hostName = EmbeddedStringTable.GetString(3361)) Or _
                                  (hostName = EmbeddedStringTable.GetString(3366)) Or _
                                  (hostName = EmbeddedStringTable.GetString(3371)) Or _
                                  (hostName = EmbeddedStringTable.GetString(3376)) Or _
                                  (hostName = EmbeddedStringTable.GetString(3381)) Or _
                                  (hostName = EmbeddedStringTable.GetString(3386)) Or _
                                  (hostName = EmbeddedStringTable.GetString(3391))

            ' A job that is already running leaves _isCancelled True, so a reentrant call shows an
            ' information message and returns without touching the running job's windows,
            ' documents or shared flags.
            If _isCancelled Then
                PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(3396), EmbeddedStringTable.GetString(3405), _
                                       MsgBoxStyle.Information)
            Else

                ' Raised before any window or document is set up; every later exit from this
                ' branch, and the outer Catch, sets it back to False.
                _isCancelled = True

                m_winSolutionExplorer = p_winSolutionExplorer
                ' Registering this instance as the window's CodeProcessor lets the window call
                ' back into the running job.
                m_winSolutionExplorer.CodeProcessor = Me

                ' Records whether the window was hidden on entry. True means the job hides and
                ' closes the window when it ends; False leaves a window the user already had open
                ' where it is.
                _isLicenseChecked = True
                If m_winSolutionExplorer.Visibility = System.Windows.Visibility.Visible Then
                    _isLicenseChecked = False
                End If

                ' The progress tree is emptied and re-initialised so that nodes from a previous
                ' job are not rendered again.
                m_winSolutionExplorer.trwProgress.Nodes.Clear()
                m_winSolutionExplorer.InitProgress()

                ' _rightTreeview is the solution tree and _leftTreeview the progress tree. Most
                ' branches below find the node to render in the progress tree, while
                ' CustomSelection works from the solution tree.
                _rightTreeview = m_winSolutionExplorer.trwSolution
                _leftTreeview = m_winSolutionExplorer.trwProgress

                ' Times the job up to the preview setup; the elapsed time is formatted further
                ' down and shown in the window.
                _stopwatch.Start()

                ' The active project is captured once here. Without a project there is nothing to
                ' print, so the operation and _isCancelled are reset before returning.
                PrintHelpers.ActiveProject = PrintHelpers.VbeInstance.ActiveVBProject
                If PrintHelpers.ActiveProject Is Nothing Then
                    PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(3492), EmbeddedStringTable.GetString(3501), _
                                       MsgBoxStyle.Information)
                    PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.NO_OPERATION
                    _isCancelled = False
                    Exit Sub
                End If

                ' The wait cursor stays on until rendering is done; it is cleared again on every
                ' later way out of the method.
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
                bError = False

                ' Applies the document culture; each exit from this point on calls
                ' RestoreUiCulture to undo it.
                PrintHelpers.Document.ApplyCulture(True)

                ' A new preview window is created for each job; the print and export paths and the
                ' closing block further down release it.
                m_fPreview = New Global.VBAcodePrint.winPrintPreview

                m_S1MultiDocument = New S1MultiDocument
                ' The combined document keeps its pages in a temporary file and reports progress
                ' while it is generated.
                m_S1MultiDocument.SetStorage(C1.C1Preview.StorageType.TempFile)
                m_S1MultiDocument.ShowProgress = True
                m_S1MultiDocument.ProductVersion = PrintHelpers.ReportTitle
                ' Reserved follows the inverse of debug mode; it is assigned again after
                ' ValidateRegistration, so that it reflects the debug mode as it stands at that
                ' point.
                m_S1MultiDocument.Reserved = Not PrintHelpers.IsDebugMode

                ' The printer name goes to both the combined document and the preview control, so
                ' that printing from either one uses the configured printer.
                m_S1MultiDocument.Printer = PrintHelpers.Config.PrintSettings.PrinterName

                _previewControl = m_fPreview.S1PrintPreviewControl
                _previewControl.PrinterName = PrintHelpers.Config.PrintSettings.PrinterName

                ' Only when the host name was not matched above is a report posted. It carries the
                ' temp folder, the report title, the trimmed registration title and author texts,
                ' and the host name behind a string-table prefix.
                If PrintHelpers.IsBusy = False Then

                    Dim strType As String = EmbeddedStringTable.GetString(3701)
                    Dim strName As String = Trim(PrintHelpers.Config.Registration._titleText)
                    Dim strComment As String = Trim(PrintHelpers.Config.Registration._authorText)

                    RemoteReporter.PostReport(strType, { _
                        PrintHelpers.TempFolder, PrintHelpers.ReportTitle, strName, strComment, _
                        EmbeddedStringTable.GetString(3788) & hostName, strFileName})

                    ' From here on a failure is reported with this string-table value instead of
                    ' an empty file name.
                    strFileName = EmbeddedStringTable.GetString(3817)

                End If

                ' check whether to print the startpage
                If PrintHelpers.Config.Coversheet.Enabled OrElse PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.ProjectDetails Then
                    ' print the startpage cover ...

                    _secondDocument = New S1PrintDocument(PrintHelpers.Config.FontManager, False)
                    ' The cover document gets the same page setup as the code pages. It is also
                    ' needed for ProjectDetails even when the cover sheet is disabled, because
                    ' that mode's whole output is the cover built after rendering.
                    Call ApplyPageSetup(_secondDocument)

                    ' This render area belongs to the cover document;
                    ' ReportPrinter.BuildPrintLayout fills it later, and it is then added to that
                    ' document's body.
                    _footerRenderArea = New S1RenderArea(_secondDocument)

                End If

                If PrintHelpers.Config.TableOfContents.OutputTOC Then

                    ' The TOC document and its render area exist only when OutputTOC is set; the
                    ' TOC block further down tests the same setting before it uses them.
                    _thirdDocument = New S1PrintDocument(PrintHelpers.Config.FontManager, False)
                    Call ApplyPageSetup(_thirdDocument)

                    _emptyRenderArea = New S1RenderArea(_thirdDocument)

                End If


                ' ####################################################################################
                ' BEGIN setting operational variables
                ' ################################

                PrintHelpers.TotalPages = 1
                ' Per-job counters start from fixed values: one page total, one copy, no section
                ' printing, and LastTicks at 1.
                PrintHelpers.PrintCopies = 1
                PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_NOTHING
                PrintHelpers.IsPrintingActive = False
                PrintHelpers.LastTicks = 1L

                ' Clears the entries collected by a previous job, so that the index built after
                ' rendering lists only this job's components.
                _componentRenderer.ClearEntries()

                If PrintHelpers.IsPrintingActive Then
                    PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.NO_OPERATION
                    PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(3824))
                    System.Windows.Input.Mouse.OverrideCursor = Nothing
                    PrintHelpers.Document.RestoreUiCulture()
                    _isCancelled = False
                    Exit Sub
                End If

                ' Lets pending events run before rendering starts, so the cleared trees and the
                ' wait cursor can take effect.
                PrintHelpers.ProcessPendingEvents()

                ' Logs the operation, the processing mode and the print section as they stand
                ' before rendering.
                PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(3903) & PrintHelpers.CurrentOperation.ToString())
                PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(3942) & enProcWhat.ToString())
                PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(3965) & PrintHelpers.CurrentPrintSection.ToString())

                ' The registration check runs before any code is rendered; the Reserved flag is
                ' refreshed right after it.
                ValidateRegistration()
                m_S1MultiDocument.Reserved = Not PrintHelpers.IsDebugMode

                ' END of setting operational variables
                ' ##################################################


                ' ####################################################################################
                ' BEGIN doing the job
                ' ##################################################
                Select Case PrintHelpers.Config.ProcedureSettings.ProcessingWhat

                    ' Renders the whole application: the progress-tree node named after the
                    ' application is checked and passed to RenderCheckedNode.
                    Case PrintHelpers.enProcessingWhat.AllProjects

                        Try

                            PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_SOURCE_CODE
                            ' Each tree-based branch rebuilds the solution tree and unchecks the
                            ' whole progress tree first, so that only the node checked below is
                            ' rendered.
                            m_winSolutionExplorer.InitSolutionExplorer(m_winSolutionExplorer.trwSolution)
                            m_winSolutionExplorer.trwProgress.UnCheckAllNodes()

                            Dim name As String = CStr(PrintHelpers.GetApplicationName())
                            Dim p As BelveNex.Controls.TreeNode = m_winSolutionExplorer.FindNodeByName(_leftTreeview.RootNode, name)
                            p.IsChecked = True

                            RenderCheckedNode(p)

                        Catch ex As Exception

                            ' Any exception while rebuilding the trees or rendering shows a single
                            ' message and sets bError, which stops all later output.
                            PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(4014), EmbeddedStringTable.GetString(4023), MsgBoxStyle.Exclamation)
                            bError = True
                        End Try

                    ' Like AllProjects, but the node is looked up by the label FormatProjectLabel
                    ' builds for the active project.
                    Case PrintHelpers.enProcessingWhat.CurrentProject

                        Try

                            PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_SOURCE_CODE
                            m_winSolutionExplorer.InitSolutionExplorer(m_winSolutionExplorer.trwSolution)
                            m_winSolutionExplorer.trwProgress.UnCheckAllNodes()

                            Dim name As String = CStr(PrintHelpers.FormatProjectLabel(PrintHelpers.VbeInstance.ActiveVBProject))
                            Dim p As BelveNex.Controls.TreeNode = m_winSolutionExplorer.FindNodeByName(_leftTreeview.RootNode, name)
                            p.IsChecked = True

                            RenderCheckedNode(p)

                        Catch ex As Exception
                            PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(4014), EmbeddedStringTable.GetString(4023), MsgBoxStyle.Exclamation)
                            bError = True
                        End Try

                    ' Needs a selected component; without one a warning is shown and bError is
                    ' set, so nothing is output.
                    Case PrintHelpers.enProcessingWhat.CurrentComponent

                        If PrintHelpers.VbeInstance.SelectedVBComponent Is Nothing Then
                            PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(4175), EmbeddedStringTable.GetString(4184), MsgBoxStyle.Exclamation)
                            bError = True
                        Else

                            Try
                                ' define it here because it could have changed meanwhile
                                PrintHelpers.ActiveComponent = PrintHelpers.VbeInstance.SelectedVBComponent

                                PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_SOURCE_CODE
                                m_winSolutionExplorer.InitSolutionExplorer(m_winSolutionExplorer.trwSolution)
                                m_winSolutionExplorer.trwProgress.UnCheckAllNodes()

                                ' The node name is built from the active project and the selected
                                ' component, so that it matches the names used in the progress
                                ' tree.
                                Dim name As String = CStr(PrintHelpers.FormatComponentName(PrintHelpers.VbeInstance.ActiveVBProject, PrintHelpers.VbeInstance.SelectedVBComponent))
                                Dim p As BelveNex.Controls.TreeNode = m_winSolutionExplorer.FindNodeByName(_leftTreeview.RootNode, name)
                                p.IsChecked = True

                                RenderCheckedNode(p)

                            Catch ex As Exception
                                PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(4014), EmbeddedStringTable.GetString(4023), MsgBoxStyle.Exclamation)
                                bError = True
                            End Try
                        End If

                    ' Renders only the procedure under the cursor in the active code pane of the
                    ' selected component.
                    Case PrintHelpers.enProcessingWhat.CurrentProcedure

                        If PrintHelpers.VbeInstance.SelectedVBComponent Is Nothing Then
                            PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(4175), EmbeddedStringTable.GetString(4184), MsgBoxStyle.Exclamation)
                            bError = True
                        Else

                            Try
                                ' define it here because it could have changed meanwhile
                                PrintHelpers.ActiveComponent = PrintHelpers.VbeInstance.SelectedVBComponent

                                Dim codeMod = PrintHelpers.VbeInstance.ActiveCodePane.CodeModule

                                ' section starts as SectionNone and is passed with the code module
                                ' to GetSelectedProcedure, and later to FormatMemberName, to build
                                ' the member's node name.
                                Dim section As PrintHelpers.SectionKind = PrintHelpers.SectionKind.SectionNone

                                Dim sProcedureName As String = GetSelectedProcedure(section, codeMod)

                                Dim project As VBProject = PrintHelpers.VbeInstance.ActiveVBProject

                                Dim sCurrentProjectName As String = CStr(PrintHelpers.FormatComponentName( _
                                                                    project, PrintHelpers.ActiveComponent))

                                ' A blank procedure name, or a module without code, shows a
                                ' warning but leaves bError False, so the job still goes on to the
                                ' later stages with no source rendered.
                                If sProcedureName.Trim = "" Then
                                    PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(4261), EmbeddedStringTable.GetString(4270), MsgBoxStyle.Exclamation)
                                Else

                                    If Not PrintHelpers.HasCode(codeMod) Then
                                        PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(4422), EmbeddedStringTable.GetString(4270), MsgBoxStyle.Exclamation)
                                    Else

                                        PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_SOURCE_CODE

                                        m_winSolutionExplorer.InitSolutionExplorer(m_winSolutionExplorer.trwSolution)
                                        m_winSolutionExplorer.trwProgress.UnCheckAllNodes()
                                        ' Adds the selected project and module to the solution
                                        ' explorer, so that the member's node can be found under
                                        ' them.
                                        m_winSolutionExplorer.InitSolutionExplorerAddSelectionProject()
                                        m_winSolutionExplorer.InitSolutionExplorerAddSelectionModule()


                                        Dim nameModul As String = CStr(PrintHelpers.FormatMemberName( _
                                             PrintHelpers.VbeInstance.ActiveVBProject, PrintHelpers.VbeInstance.SelectedVBComponent, sProcedureName, section))
                                        Dim ps As BelveNex.Controls.TreeNode = m_winSolutionExplorer.FindNodeByName(_leftTreeview.RootNode, nameModul)

                                        ' When ExpandComponentNode returns True, the component's
                                        ' subtree is copied from the solution tree into the
                                        ' progress tree, and ps is looked up again so that it
                                        ' refers to a node that exists after the copy.
                                        If ExpandComponentNode(project, PrintHelpers.ActiveComponent) Then

                                            Dim tr As BelveNex.Controls.TreeNode = m_winSolutionExplorer.FindNodeByName(_rightTreeview.RootNode, sCurrentProjectName)
                                            Dim tl As BelveNex.Controls.TreeNode = m_winSolutionExplorer.FindNodeByName(_leftTreeview.RootNode, sCurrentProjectName)
                                            m_winSolutionExplorer.trwProgress.CloneNode(tr, tl, True)
                                            ps = m_winSolutionExplorer.FindNodeByName(_leftTreeview.RootNode, nameModul)

                                        End If

                                        ' The member node is selected and checked and its parents
                                        ' are expanded, so that the progress tree shows it before
                                        ' RenderCheckedNode renders it.
                                        With ps
                                            .IsSelected = True
                                            .SetIsChecked(True, False, False)
                                            .ExpandParents()
                                        End With
                                        ps.IsChecked = True
                                        ps.ExpandParents()
                                        RenderCheckedNode(ps)
                                    End If
                                End If


                            Catch ex As Exception
                                PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(4014), EmbeddedStringTable.GetString(4023), MsgBoxStyle.Exclamation)
                                bError = True
                            End Try
                        End If


                    ' Prints the lines selected in the selected component directly through
                    ' PrintSelectedLines; the trees are not rebuilt for this mode.
                    Case PrintHelpers.enProcessingWhat.CurrentSelection

                        If PrintHelpers.VbeInstance.SelectedVBComponent Is Nothing Then
                            PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(4175), EmbeddedStringTable.GetString(4184), MsgBoxStyle.Exclamation)
                            bError = True
                        Else
                            Try
                                ' define it here because it could have changed meanwhile
                                PrintHelpers.ActiveComponent = PrintHelpers.VbeInstance.SelectedVBComponent

                                PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_SOURCE_CODE

                                Call PrintHelpers.ProcessPendingEvents()

                                ' ### ### ###  add the selection process  ### ### ###

                                PrintSelectedLines(PrintHelpers.VbeInstance.ActiveVBProject, PrintHelpers.VbeInstance.SelectedVBComponent)

                            Catch ex As Exception

                                PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(4014), EmbeddedStringTable.GetString(4023), MsgBoxStyle.Exclamation)
                                bError = True

                            End Try
                        End If

                    Case PrintHelpers.enProcessingWhat.ProjectDetails
                        ' The project's details are its cover sheet alone, built below; no
                        ' source code is rendered.
                        PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_PROJECT_DETAILS

                    ' Renders from the solution tree as the user checked it. This branch has no
                    ' Catch of its own, so an exception here goes to the outer handler.
                    Case PrintHelpers.enProcessingWhat.CustomSelection
                        PreviewCustomSelection(_rightTreeview)
                End Select


                Call PrintHelpers.ProcessPendingEvents()

                ' Rendering is over, so the wait cursor is cleared before the optional extra parts
                ' are built.
                System.Windows.Input.Mouse.OverrideCursor = Nothing

                '###############################################

                If PrintHelpers.IsPrintingActive = False Then

                    ' The index, TOC and cover are built only after a rendering step that did not
                    ' fail.
                    If (bError = False) Then

                        ' An index document is added only when OutputIndex is on and Placement is
                        ' FlowRetry. The mode test below leaves out ProjectDetails, so a
                        ' details-only job gets no index.
                        If (PrintHelpers.Config.IndexSettings.OutputIndex And PrintHelpers.Config.IndexSettings.Placement = PrintHelpers.FlowKind.FlowRetry) Then

                            If PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentSelection _
                                Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentProcedure _
                                Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentComponent _
                                Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentProject _
                                Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CustomSelection _
                                Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.AllProjects Then

                                Dim prtModules As S1PrintDocument = New S1PrintDocument(PrintHelpers.Config.FontManager, False)
                                Call ApplyPageSetup(prtModules)

                                ' The render area built from the entries _componentRenderer
                                ' collected during rendering becomes the body of a new document
                                ' with the same page setup, which is then appended to the combined
                                ' document.
                                Dim vRet As Integer = prtModules.Body.Children.Add(_componentRenderer.BuildRenderArea(prtModules))

                                m_S1MultiDocument.AddDocument(prtModules, False)

                            End If
                        End If

                        PrintHelpers.IsPrintingActive = False

                        ' ##############################
                        ' print the TOC page
                        '

                        PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_TOC

                        Dim bIsToc_End As Boolean = False
                        ' The TOC depends on a source renderer from the rendering step; without
                        ' one no TOC is produced, even when OutputTOC is set.
                        If Not _sourceRenderer Is Nothing Then

                            If Not PrintHelpers.IsPrintingActive Then

                                If PrintHelpers.Config.TableOfContents.OutputTOC Then

                                    ' CurrentSelection is left out of this list, so a job on
                                    ' selected lines gets no table of contents even when
                                    ' TableOfContents.OutputTOC is set.
                                    If PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentProcedure _
                                        Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentComponent _
                                        Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentProject _
                                        Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CustomSelection _
                                        Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.AllProjects Then

                                        PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_TOC

                                        ' TocBuilder is given the combined document, the progress
                                        ' tree, the TOC render area and the preview window; the
                                        ' filled render area then becomes the TOC document's body.
                                        Dim clsTOC As TocBuilder = New TocBuilder
                                        clsTOC.RenderTableOfContents(m_S1MultiDocument, _leftTreeview, _emptyRenderArea, m_fPreview)


                                        ' add to the existing multi-report instance ...
                                        _thirdDocument.Body.Children.Add(_emptyRenderArea)

                                        If bIsToc_End Then
                                            m_S1MultiDocument.AddDocument(_thirdDocument, 1, PrintHelpers.Config.PageSetup.Options.IsGlobalPageNumbering)
                                        Else
                                            m_S1MultiDocument.AddDocument(_thirdDocument, 0, PrintHelpers.Config.PageSetup.Options.IsGlobalPageNumbering)
                                        End If

                                    End If
                                End If
                            End If
                        End If


                        ' Uses the same condition under which the cover document and its render
                        ' area were created, so these are the objects filled here.
                        If PrintHelpers.Config.Coversheet.Enabled OrElse PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.ProjectDetails Then
                            ' prepare the startpage cover print
                            Dim clsCoverSheet As ReportPrinter = New ReportPrinter

                            PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_COVERSHEET

                            ' The cover layout is built into the render area before that area is
                            ' added to the cover document's body.
                            Call clsCoverSheet.BuildPrintLayout(_secondDocument, _footerRenderArea)

                            ' add to the existing multi-report instance ...
                            Dim vRet As Integer = _secondDocument.Body.Children.Add(_footerRenderArea)

                            ' The cover is attached after the TOC, with position argument 0 and
                            ' the global page numbering setting.
                            m_S1MultiDocument.AddDocument(_secondDocument, 0, PrintHelpers.Config.PageSetup.Options.IsGlobalPageNumbering)

                            bIsToc_End = True
                        End If


                    End If


                    ' Outside debug mode a modal About window is shown, and the job waits until it
                    ' is closed before continuing.
                    If Not PrintHelpers.IsDebugMode Then
                        Dim wAbout As New Global.VBAcodePrint.AboutWindow
                        wAbout.ShowDialog()
                        wAbout = Nothing
                    End If

                    ' The job is past its rendering stages, so the reentry guard is lowered here,
                    ' and again at the end.
                    _isCancelled = False

                    PrintHelpers.Log.LogMessage(String.Format(EmbeddedStringTable.GetString(4431), PrintHelpers.IsDebugMode))

                    Dim szExportFileName As String = ""
                    Dim szExportDirectoryName As String = ""

                    ' Export names default to a string-table name. With a project, they come from
                    ' its file name without extension and its folder; any failure while reading
                    ' them falls back to the Documents folder and the default name.
                    If PrintHelpers.VbeInstance.ActiveVBProject Is Nothing Then
                        szExportFileName = EmbeddedStringTable.GetString(4466)
                    Else
                        Try
                            szExportFileName = DirectCast(PrintHelpers.VbeInstance.ActiveVBProject, _VBProject).FileName
                            szExportFileName = Path.GetFileNameWithoutExtension(szExportFileName)
                            szExportDirectoryName = Path.GetDirectoryName(DirectCast(PrintHelpers.VbeInstance.ActiveVBProject, _VBProject).FileName)
                        Catch

                            szExportDirectoryName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "")
                            szExportFileName = EmbeddedStringTable.GetString(4466)

                        End Try
                    End If

                    With _previewControl

                        ' Printing and saving from the preview window are allowed only in debug
                        ' mode; the other settings copy the configured colour mode, export names,
                        ' paper, printer and zoom.
                        .AllowPrint = PrintHelpers.IsDebugMode
                        .AllowSave = PrintHelpers.IsDebugMode
                        .ColorMode = PrintHelpers.Config.FontManager.ColorMode

                        .ExportDirectory = szExportDirectoryName
                        .ExportFileName = szExportFileName

                        .Landscape = PrintHelpers.Config.PageSetup.Orientation = PrintHelpers.PaperSource.PaperCustom

                        .PaperKInd = PrintHelpers.Config.PageSetup.PaperSize2

                        .PrinterName = PrintHelpers.Config.PrintSettings.PrinterName

                        .ZoomMode = PrintHelpers.Config.Preview.ZoomMode
                        .ZoomFactor = PrintHelpers.Config.Preview.ZoomFactor
                        .PreviewOutlineTabWidth = PrintHelpers.Config.Preview.OutlineWidth

                    End With

                    ' ###############################################
                    ' TIMER
                    ' ###############################################
                    _stopwatch.Stop()
                    ' The time shown comes from the stopwatch. Because "/" is floating division,
                    ' Milliseconds 457 becomes 45.7, which is passed as hundredths of a second to
                    ' the string-table format.
                    Dim Elapsed As TimeSpan = _stopwatch.Elapsed

                    Dim Time As String

                    Time = String.Format( _
                        EmbeddedStringTable.GetString(4491), _
                        Elapsed.Hours, Elapsed.Minutes, _
                        Elapsed.Seconds, Elapsed.Milliseconds / 10)

                    ' Shows the elapsed time and re-enables progress. A window that the job opened
                    ' itself is hidden again at this point.
                    m_winSolutionExplorer.ShowTimeElapsed(Time)
                    m_winSolutionExplorer.ReEnableProgress()

                    If _isLicenseChecked Then
                        m_winSolutionExplorer.Hide()
                    End If


                    ' ###############################################
                    ' END of TIMER
                    ' ###############################################
                    _stopwatch.Reset()

                    ' After a failed render, or while printing is flagged active, nothing is
                    ' shown, printed or exported; the cleanup below still runs.
                    If bError = True Or PrintHelpers.IsPrintingActive = True Then  'code printing did fail...
                        ' nothing more to do ...

                    Else

                        ' The combined document is loaded into the preview control for every
                        ' operation. A preview shows the window, while print and export generate
                        ' the document without showing it.
                        _previewControl.ShowDocument(m_S1MultiDocument)

                        If PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.PREVIEW_OPERATION Then

                            m_fPreview.Show()

                        Else ' PRINT_OPERATION or EXPORT_OPERATION

                            PrintHelpers.ProcessPendingEvents()
                            m_S1MultiDocument.Generate()

                        End If
                        System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait


                        If (PrintHelpers.IsPrintingActive = False) Then

                            ' Only print and export continue from here; a preview has already been
                            ' shown and stays open.
                            If (PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.PRINT_OPERATION) _
                               Or (PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.EXPORT_OPERATION) Then

                                ' reset the value immediately to avoid endless loop
                                PrintHelpers.IsPrintingActive = False

                                PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_SOURCE_CODE

                                If PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.PRINT_OPERATION Then

                                    ' start of PRINTING_SOURCE_CODE
                                    _previewControl.Document = m_S1MultiDocument
                                    ' Prints from the preview control, after the combined document
                                    ' has been set as its document.
                                    _previewControl.Print(True)
                                    ' end of PRINTING_SOURCE_CODE

                                    ' finally release old preview window
                                    PrintHelpers.Document.RestoreUiCulture()
                                    m_fPreview = Nothing

                                ElseIf PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.EXPORT_OPERATION Then

                                    System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                                    ' Starts from a string-table name and uses the project's file
                                    ' name only when it is not empty; an exception while reading
                                    ' the file name keeps the default. For example, a project
                                    ' saved as Report.xlsm is exported as Report.
                                    Dim strMyFullExportName As String = EmbeddedStringTable.GetString(4590)
                                    If (Not PrintHelpers.VbeInstance.ActiveVBProject Is Nothing) Then
                                        Try
                                            ' trap error if the project file is not saved
                                            If (Not (String.IsNullOrEmpty(DirectCast(PrintHelpers.VbeInstance.ActiveVBProject, _VBProject).FileName))) Then
                                                strMyFullExportName = DirectCast(PrintHelpers.VbeInstance.ActiveVBProject, _VBProject).FileName
                                            End If
                                        Catch ex As Exception
                                            ' use default filename
                                        End Try
                                    End If

                                    _previewControl.ExportFileName = Path.GetFileNameWithoutExtension(strMyFullExportName)


                                    _previewControl.Document = m_S1MultiDocument
                                    ' Saves under the name without extension that was also set as
                                    ' the control's ExportFileName.
                                    _previewControl.Save(Path.GetFileNameWithoutExtension(strMyFullExportName))

                                End If

                                ' finally release old preview window
                                PrintHelpers.Document.RestoreUiCulture()
                                m_fPreview = Nothing

                            End If
                        End If

                    End If

                End If


                ' For a print, or while printing is flagged active, any remaining preview window
                ' is closed; a preview operation keeps its window open.
                If PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.PRINT_OPERATION Or PrintHelpers.IsPrintingActive Then

                    If m_fPreview IsNot Nothing Then
                        m_fPreview.Close()
                        m_fPreview = Nothing
                    End If

                End If

                ' Runs for every outcome, including when the output block above was skipped.
                m_winSolutionExplorer.ReEnableProgress()

                If _isLicenseChecked Then
                    ' Closes the window only if the job opened it, matching the hide done after
                    ' the timer.
                    m_winSolutionExplorer.Close()
                End If

                System.Windows.Input.Mouse.OverrideCursor = Nothing

                ' ###############################################
                PrintHelpers.IsPrintingActive = False
                ' Resets all shared job state, so that the next job starts with no section, no
                ' operation and the UI culture restored.
                PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_NOTHING
                PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.NO_OPERATION
                PrintHelpers.Document.RestoreUiCulture()

                _isCancelled = False
            End If

            ' Also reached after the reentry message, when no job state was changed.
            System.Windows.Input.Mouse.OverrideCursor = Nothing
        Catch ex As Exception
            ' The cursor, window lock, busy flag and operation are reset as at the end of a job,
            ' so a later job can run.
            PrintHelpers.ReportException(ex, strFileName)
            ' Resets the same shared state as the normal end of a job, so that a later job is not
            ' blocked by _isCancelled.
            System.Windows.Input.Mouse.OverrideCursor = Nothing
            PrintHelpers.Document.RestoreUiCulture()
            PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.NO_OPERATION
            _isCancelled = False
        End Try
    End Sub



#End Region
End Class
End Namespace
