' Builds and removes the add-in's presence in the VBA editor: a toolbar with a scope combo box and
' buttons, a submenu under the Tools menu, and a submenu in the code window's context menu.
' Start-up goes through TryStartAddIn. It first removes anything left from an earlier start, then
' checks the settings file and the shared helper objects, and only then builds the toolbar and
' menus. Each menu button carries an operation and a scope in its Parameter string; ProcessMenu
' splits that string, sets the scope in the shared configuration and dispatches to the print,
' preview, export or dialog routines. Those routines share the codeProcessor and
' _winSolutionExplorer fields and the PrintHelpers.CurrentOperation flag, and they build a fresh
' print job and explorer window for a run and release both afterwards.
Imports BelveNexTools.Interop.VBAExtensibility
Imports BelveNexTools.Interop.Office
Imports System.Windows.Interop
Imports System.Windows
Imports System.Reflection
Imports System.ComponentModel
Imports Microsoft.VisualBasic.CompilerServices

Namespace CodePrinting
    ''' <summary>
    ''' Creates and handles the add-in toolbar in the VBA editor
    ''' </summary>
    ''' <remarks></remarks>
    Partial Friend Class PrintAddIn

#Region "Constants"

        ' ***** Private *****

        Private Const csMENU_NAME As String = "clsMenu"
        ''' <summary>
        ''' Caption of both the popup added under the Tools menu and the popup added to the code
        ''' window's context menu.
        ''' </summary>
        Private Const csVBE_APPLICATION_NAME As String = "VBAcodePrint"
        Private Const csVBE_MENU_BAR_STANDARD As String = "Standard"
        ''' <summary>
        ''' BuildMenus uses these captions to find the editor's menu bar and its Tools menu by name;
        ''' if a host's bars carry other captions, the lookup throws and BuildMenus reports the
        ''' error.
        ''' </summary>
        Private Const csVBE_MENU_BAR_MENU_BAR As String = "Menu Bar"
        Private Const csVBE_MENU_BAR_MENU_TOOLS As String = "Tools"
        ''' <summary>
        ''' The command bar that BuildMenus extends with the add-in's context-menu popup.
        ''' </summary>
        Private Const csVBE_MENU_BAR_MENU_CODE_WINDOW As String = "Code Window"

#End Region

#Region "Private Variables"

        ''' <summary>
        ''' Set while the options dialog is open and reset to Nothing in the Finally of
        ''' DisplayOptionsForSolutionsAndProjects, so it refers to a window only during that dialog.
        ''' </summary>
        Friend CurrentExportWindow As VBAcodePrint.PrintOptionsWindow
        ''' <summary>
        ''' The add-in's own toolbar; MenuIntializedProperly creates it, and SetUpTriggers deletes
        ''' it on the next Initialize.
        ''' </summary>
        Private addInBar As CommandBar
        ''' <summary>
        ''' CleanUpAllControlsAndMenus deletes this popup's three submenus by caption and then the
        ''' popup itself.
        ''' </summary>
        Private contextMenuPopup As CommandBarPopup = Nothing
        Private menuControl As CommandBarControl = Nothing
        Private menuPrintControl As CommandBarControl = Nothing
        Private menuPreviewControl As CommandBarControl = Nothing
        Private printControl As CommandBarControl = Nothing
        ''' <summary>
        ''' Popup under the Tools menu that holds the print, preview and export submenus and the
        ''' options, register, help and about buttons; CleanUpMainMenuButtons deletes it last.
        ''' </summary>
        Private printPopup As CommandBarPopup
        Private previewControl As CommandBarControl = Nothing
        Private exportControl As CommandBarControl = Nothing
        ''' <summary>
        ''' Editor whose command bars receive the toolbar and menus; only the constructor that takes
        ''' an editor sets it.
        ''' </summary>
        Private VbeHost As VBE
        ''' <summary>
        ''' Print job of the running operation or of the open explorer window; the Process routines
        ''' dispose it and set it to Nothing when done, and the explorer's Unloaded handler also
        ''' clears it.
        ''' </summary>
        Private codeProcessor As CodePrintJob

        ''' <summary>
        ''' The _WinSolutionExplorer variable holds the solution explorer instance 
        ''' </summary>
        ''' <remarks></remarks>
        Private WithEvents _winSolutionExplorer As VBAcodePrint.SolutionExplorerWindow

        ''' <summary>
        ''' Assigning a button to one of these WithEvents fields attaches ProcessMenu to its Click
        ''' event through the Handles clause, and setting the field to Nothing detaches it;
        ''' BuildMenus wires the buttons this way and the clean-up routines unwire them.
        ''' </summary>
        Private WithEvents _AboutButton As CommandBarButton
        Private WithEvents _ContextMenuExportAllProjectsButton As CommandBarButton
        Private WithEvents _ContextMenuExportCurrentComponentButton As CommandBarButton
        Private WithEvents _ContextMenuExportCurrentProcedureButton As CommandBarButton
        Private WithEvents _ContextMenuExportCurrentProjectButton As CommandBarButton
        Private WithEvents _ContextMenuExportCurrentSelectionButton As CommandBarButton
        Private WithEvents _ContextMenuPreviewAllProjectsButton As CommandBarButton
        Private WithEvents _ContextMenuPreviewCurrentComponentButton As CommandBarButton
        Private WithEvents _ContextMenuPreviewCurrentProcedureButton As CommandBarButton
        Private WithEvents _ContextMenuPreviewCurrentProjectButton As CommandBarButton
        Private WithEvents _ContextMenuPreviewCurrentSelectionButton As CommandBarButton
        Private WithEvents _ContextMenuPrintAllProjectsButton As CommandBarButton
        Private WithEvents _ContextMenuPrintCurrentComponentButton As CommandBarButton
        Private WithEvents _ContextMenuPrintCurrentProcedureButton As CommandBarButton
        Private WithEvents _ContextMenuPrintCurrentProjectButton As CommandBarButton
        Private WithEvents _ContextMenuPrintCurrentSelectionButton As CommandBarButton
        Private WithEvents _CustomSelectionButton As CommandBarButton
        Private WithEvents _ExportAllProjectsButton As CommandBarButton
        Private WithEvents _ExportCurrentComponentButton As CommandBarButton
        Private WithEvents _ExportCurrentProcedureButton As CommandBarButton
        Private WithEvents _ExportCurrentProjectButton As CommandBarButton
        Private WithEvents _ExportCurrentSelectionButton As CommandBarButton
        Private WithEvents _ExportProjectDetailsButton As CommandBarButton
        Private WithEvents _HelpButton As CommandBarButton
        Private WithEvents _OptionsButton As CommandBarButton
        Private WithEvents _PreviewAllProjectsButton As CommandBarButton
        Private WithEvents _PreviewCurrentComponentButton As CommandBarButton
        Private WithEvents _PreviewCurrentProcedureButton As CommandBarButton
        Private WithEvents _PreviewCurrentProjectButton As CommandBarButton
        Private WithEvents _PreviewCurrentSelectionButton As CommandBarButton
        Private WithEvents _PreviewProjectDetailsButton As CommandBarButton
        Private WithEvents _PrintAllProjectsButton As CommandBarButton
        Private WithEvents _PrintCurrentComponentButton As CommandBarButton
        Private WithEvents _PrintCurrentProcedureButton As CommandBarButton
        Private WithEvents _PrintCurrentProjectButton As CommandBarButton
        Private WithEvents _PrintCurrentSelectionButton As CommandBarButton
        Private WithEvents _PrintProjectDetailsButton As CommandBarButton
        Private WithEvents _RegisterButton As CommandBarButton
        ''' <summary>
        ''' Toolbar controls; their clicks go to the dedicated handlers below, not to ProcessMenu,
        ''' and those handlers act on the scope chosen in cbcPrintWhat.
        ''' </summary>
        Private WithEvents cbcExport As CommandBarButton
        Private WithEvents cbcHelp As CommandBarButton
        Private WithEvents cbcOptions As CommandBarButton
        Private WithEvents cbcPreview As CommandBarButton
        Private WithEvents cbcPrint As CommandBarButton
        ''' <summary>
        ''' Scope combo box; its one-based ListIndex maps to the zero-based Toolbar.WhatToPrint
        ''' setting in both directions.
        ''' </summary>
        Private WithEvents cbcPrintWhat As CommandBarComboBox

#End Region

#Region "Parameterized Constructors"

        ' ***** Parameterized Constructors *****

        Friend Sub New()
            ' Default constructor
        End Sub

        ''' <summary>
        ''' Keeps the editor so MenuIntializedProperly and BuildMenus can reach its command bars; an
        ''' instance made with the parameterless constructor has no editor, so building the toolbar
        ''' throws and the start is reported as failed.
        ''' </summary>
        Friend Sub New(ByVal pVBE As VBE)
            VbeHost = pVBE
        End Sub

#End Region

#Region "Private Method Definitions"

        ''' <summary>
        ''' Config is refreshed before each action, so the action works from refreshed settings.
        ''' The toolbar's buttons print what its "print what" box shows.
        ''' </summary>
        Private Sub cbcExport_Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean) Handles cbcExport.Click
            ' Picks up settings changed on disk since the last load before the scope is read on
            ' the next line.
            PrintHelpers.Config.ReloadIfChanged()
            ' Copies the combo box's scope into the procedure settings the print job reads,
            ' replacing any scope a menu click left there.
            PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.Config.Toolbar.WhatToPrint
            ProcessExportCode()
        End Sub

        Private Sub ExportMenuItem_Click(ByVal Ctrl As Object, ByRef CancelDefault As Boolean)
            PrintHelpers.Config.ReloadIfChanged()
            ProcessExportCode()
        End Sub

        ''' <summary>
        ''' Opens the same output page as the Help item in the Tools menu.
        ''' </summary>
        Private Sub HelpMenuItem_Click(ByVal Ctrl As Object, ByRef CancelDefault As Boolean) Handles cbcHelp.Click
            SetupShowCurrentProjectSettings()
        End Sub

        Private Sub OptionsMenuItem_Click(ByVal Ctrl As Object, ByRef CancelDefault As Boolean) Handles cbcOptions.Click
            ' Reloads settings so the dialog opens on current values.
            PrintHelpers.Config.ReloadIfChanged()
            DisplayOptionsForSolutionsAndProjects()
        End Sub

        ''' <summary>
        ''' Preview runs without the debug-mode check that the print and export routines apply.
        ''' </summary>
        Private Sub PreviewMenuItem_Click(ByVal Ctrl As Object, ByRef CancelDefault As Boolean) Handles cbcPreview.Click
            PrintHelpers.Config.ReloadIfChanged()
            PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.Config.Toolbar.WhatToPrint
            ProcessPriviewCode()
        End Sub

        Private Sub PrintMenuItem_Click(ByVal Ctrl As Object, ByRef CancelDefault As Boolean) Handles cbcPrint.Click
            PrintHelpers.Config.ReloadIfChanged()
            PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.Config.Toolbar.WhatToPrint
            ProcessPrintCode()
        End Sub

        ''' <summary>
        ''' Sets the owner of the dialog to the VBA editor main window
        ''' </summary>
        ''' <param name="pWindow"></param>
        ''' <remarks></remarks>
        Friend Shared Sub SetOwnerWindow(ByVal pWindow As Window)

            ' The editor's main-window handle comes back as an Integer and is widened to an IntPtr
            ' for the WPF owner, which keeps the dialog in front of the editor; callers set the
            ' owner before ShowDialog and clear it afterwards.
            Dim objHandle As Integer = PrintHelpers.VbeInstance.MainWindow.HWnd

            'Set the owner for the dialog
            Dim objWindowInteropHelper As New WindowInteropHelper(pWindow) With {.Owner = New IntPtr(objHandle)}

        End Sub

        Friend Shared Sub ClearOwnerWindow(ByVal pWindow As Window)
            ' VbeInstance is Nothing once the add-in is shutting down, so nothing is cleared then;
            ' any failure while clearing is swallowed, so it does not reach the caller.
            If Not PrintHelpers.VbeInstance Is Nothing Then 'Check to make sure the app is not shutting down

                Try
                    Dim objHandle As Integer = PrintHelpers.VbeInstance.MainWindow.HWnd

                    'Clear the owner for the dialog
                    Dim objWindowInteropHelper As New WindowInteropHelper(pWindow) With {.Owner = Nothing}
                Catch ex As Exception 'failed to do this but don't stop, just let the code run
                End Try

            End If
        End Sub

        ''' <summary>
        ''' Returns True only when the settings file is readable, the shared helper objects exist
        ''' and the toolbar and menus were built; any unexpected error is reported and becomes False
        ''' instead of reaching the host.
        ''' </summary>
        Friend Function TryStartAddIn() As Boolean

            Dim strMessagePart1 As String = ""

            Try

                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8970), EmbeddedStringTable.GetString(8985), "")

                Dim AddInLoadedProperly As Boolean = False

                ' Clean-up must come before the checks: it saves settings and removes any toolbar
                ' or menus from an earlier start, and it reports its own errors without stopping
                ' start-up.
                Initialize()

                ' The nested checks stop at the first failure, so a missing settings file leaves
                ' the toolbar and menus unbuilt and the result False.
                If CheckFileOpen() Then
                    If VariableConstructorSucessful() Then
                        If MenuIntializedProperly() Then
                            AddInLoadedProperly = True
                        End If
                    End If
                End If

                Return AddInLoadedProperly

            Catch ex As Exception

                PrintHelpers.ReportException(ex, strMessagePart1)
                Return False

            End Try

        End Function

        ''' <summary>
        ''' True when the settings file that the options were loaded from exists and can be read.
        ''' </summary>
        Private Function CheckFileOpen() As Boolean

            Dim strMessagePart1 As String = ""
            Dim bSuccess As Boolean = True

            Try

                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8970), "CheckFileOpen", "")

                ' The path is kept in strMessagePart1 so an error report names the file that could
                ' not be opened.
                strMessagePart1 = PrintHelpers.CreateDetailsPath()
                ' Opening the stream and closing it at once proves only that the file exists and
                ' can be read; its contents are not checked here.
                Using settings As IO.FileStream = IO.File.OpenRead(strMessagePart1)
                End Using

            Catch ex As Exception

                PrintHelpers.ReportException(ex, strMessagePart1)
                bSuccess = False

            End Try

            Return bSuccess

        End Function

        ''' <summary>
        ''' True when the objects the add-in works with were all created: the editor, the options,
        ''' the labels, the culture switcher and the log.
        ''' </summary>
        Private Function VariableConstructorSucessful() As Boolean

            Dim strMessagePart1 As String = ""
            Dim bSuccess As Boolean = False

            Try

                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8970), "VariableConstructorSucessful", "")

                ' AndAlso stops at the first missing object; only VbeInstance, Config, Labels and
                ' Document are tested, and a missing log already fails at the SetContext call
                ' above, whose exception the Catch turns into False.
                bSuccess = PrintHelpers.VbeInstance IsNot Nothing AndAlso PrintHelpers.Config IsNot Nothing AndAlso
                           PrintHelpers.Labels IsNot Nothing AndAlso PrintHelpers.Document IsNot Nothing

            Catch ex As Exception

                PrintHelpers.ReportException(ex, strMessagePart1)
                bSuccess = False

            End Try

            Return bSuccess

        End Function

        Friend Sub Initialize()

            Dim strMessagePart1 As String = ""

            Try

                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8970), EmbeddedStringTable.GetString(9014), "")

                ' Settings are written out before the old toolbar and menus are torn down.
                PrintHelpers.Config.SaveSettingsToFile(EmbeddedStringTable.GetString(9037), "")

                ' Order is context menu, then Tools menu, then toolbar; each routine swallows its
                ' own errors, so a piece missing from an earlier run does not stop the rest.
                CleanUpAllControlsAndMenus()
                CleanUpMainMenuButtons()
                SetUpTriggers()

            Catch ex As Exception

                PrintHelpers.ReportException(ex, strMessagePart1)

            End Try

        End Sub

        ''' <summary>
        ''' Creates a sub menu option
        ''' </summary>
        ''' <param name="cbPopup"></param>
        ''' <param name="strCaption"></param>
        ''' <param name="strParameter"></param>
        ''' <param name="BitmapID"></param>
        ''' <param name="bIsFirstInTheGroup"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function AddSubMenuItem(ByVal cbPopup As CommandBarControl, ByVal strCaption As String, ByVal strParameter As String, ByVal BitmapID As Integer,
                                            ByVal bIsFirstInTheGroup As Boolean) As CommandBarButton
            Dim strMessagePart1 As String = ""
            Dim cobc As CommandBarButton = Nothing

            Try

                ' Reads the popup's controls collection by late binding, because the parameter is
                ' typed as the general CommandBarControl; the member name comes from the string
                ' table.
                Dim objControls As Object = NewLateBinding.LateGet(cbPopup, Nothing, EmbeddedStringTable.GetString(9062), New Object() {}, Nothing, Nothing, Nothing)
                Dim strAddMember As String = EmbeddedStringTable.GetString(9079)
                Dim arrArguments As Object() = New Object(0) {}
                arrArguments(0) = MsoControlType.msoControlButton
                ' Adds one button by late binding, passing the button control type under an
                ' argument name from the string table, and casts the result to CommandBarButton.
                cobc = CType(NewLateBinding.LateGet(objControls, Nothing, strAddMember, arrArguments, New String() {EmbeddedStringTable.GetString(9086)}, Nothing, Nothing), CommandBarButton)

                With cobc
                    .Caption = strCaption
                    ' A BitmapID of 0 or less leaves the button without a face image, as
                    ' BuildMenus does for the custom selection, register and about items.
                    If BitmapID > 0 Then
                        .FaceId = BitmapID
                    End If
                    .Parameter = strParameter
                    If bIsFirstInTheGroup Then
                        .BeginGroup = True
                    End If
                    ' Buttons whose Parameter begins with the export or print operation string are
                    ' disabled outside debug mode, matching the debug-mode checks in
                    ' ProcessExportCode and ProcessPrintCode.
                    If .Parameter.StartsWith(EmbeddedStringTable.GetString(9095)) Or .Parameter.StartsWith(EmbeddedStringTable.GetString(9108)) Then
                        If Not PrintHelpers.IsDebugMode Then .Enabled = False
                    End If
                End With

            Catch ex As Exception

                ' The error is reported and cobc is returned as it stands: Nothing if the add
                ' failed, or a partly set up button if a later step failed.
                PrintHelpers.ReportException(ex, strMessagePart1)

            End Try

            Return cobc

        End Function

        ''' <summary>
        ''' Creates a top level menu item
        ''' </summary>
        ''' <param name="cbPopup"></param>
        ''' <param name="strCaption"></param>
        ''' <param name="bIsFirstInTheGroup"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function AddMenuItem(ByVal cbPopup As CommandBarPopup, ByVal strCaption As String,
                                           ByVal bIsFirstInTheGroup As Boolean) As CommandBarControl
            Dim strMessagePart1 As String = ""
            Dim cobc As CommandBarControl = Nothing

            Try

                ' Adds a popup so that the caller can place further buttons under it; on failure
                ' the error is reported and Nothing is returned, which callers then cast and pass
                ' on.
                cobc = cbPopup.Controls.Add(MsoControlType.msoControlPopup)

                cobc.Caption = strCaption
                cobc.BeginGroup = bIsFirstInTheGroup

            Catch ex As Exception

                PrintHelpers.ReportException(ex, strMessagePart1)

            End Try

            Return cobc

        End Function

        ''' <summary>
        ''' Looks up the control on the add-in toolbar
        ''' </summary>
        ''' <param name="objButton"></param>
        ''' <remarks></remarks>
        Private Sub DeleteMenuItem(ByVal objButton As CommandBarButton)

            Try

                Dim menu As CommandBarButton = CType(addInBar.Controls(objButton), CommandBarButton)
                menu = Nothing

            Catch ' skip error if menu item does not exist

            End Try

        End Sub

        ''' <summary>
        ''' Removes the toolbar buttons and the toolbar
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub SetUpTriggers()

            Try

                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8970), EmbeddedStringTable.GetString(9119), "")

                ' On a first start addInBar is still Nothing and nothing is removed; errors here
                ' are swallowed so Initialize carries on.
                If Not addInBar Is Nothing Then

                    DeleteMenuItem(cbcExport)
                    DeleteMenuItem(cbcHelp)
                    DeleteMenuItem(cbcOptions)
                    DeleteMenuItem(cbcPreview)
                    DeleteMenuItem(cbcPrint)
                    If Not cbcPrintWhat Is Nothing Then cbcPrintWhat.Delete()

                    'Delete the toolbar after all of its items
                    addInBar.Delete()

                End If

            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Opens a page from the output folder with the shell's default handler, logging the path
        ''' first so a failed launch can be traced.
        ''' </summary>
        Private Sub SetupShowCurrentProjectSettings()

            Dim strUrl As String = PrintHelpers.GetOutputPath(EmbeddedStringTable.GetString(9148))

            PrintHelpers.Log.AppendLine(String.Format(EmbeddedStringTable.GetString(9189), strUrl))
            Process.Start(strUrl)

        End Sub

        ''' <summary>
        ''' Processes the export request
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ProcessExportCode()

            ' Export runs only in debug mode; otherwise an information message is shown.
            If PrintHelpers.IsDebugMode Then

                ' Refuses to start while another operation is flagged; a menu click clears the
                ' flag before dispatching here, so this check matters for calls from the toolbar
                ' button.
                If PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.NO_OPERATION Then

                    PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.EXPORT_OPERATION

                    ' A fresh job and explorer window are made for this run; the window is set up
                    ' and handed to the job, without the PopulateTree and ShowExplorer calls that
                    ' ShowSolutionExplorer makes.
                    codeProcessor = New CodePrintJob

                    Me._winSolutionExplorer = New VBAcodePrint.SolutionExplorerWindow
                    Me._winSolutionExplorer.SetupDisplay()

                    Me.codeProcessor.PrintCode(Me._winSolutionExplorer)

                    ' After the job returns, the window is closed and both fields are cleared, so
                    ' ShowSolutionExplorer builds a new explorer next time.
                    Me._winSolutionExplorer.Close()
                    Me._winSolutionExplorer = Nothing

                    'Release the object so that things get cleared out
                    Me.codeProcessor.Dispose()
                    Me.codeProcessor = Nothing

                Else

                    PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(9226), EmbeddedStringTable.GetString(9235), MsgBoxStyle.Information)

                End If

            Else

                PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(9306), EmbeddedStringTable.GetString(9315), MsgBoxStyle.Information)

            End If

        End Sub

        Private Sub DisplayOptionsForSolutionsAndProjects()

            Dim strMessagePart1 As String = ""

            Try

                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8970), EmbeddedStringTable.GetString(9404), "")

                Dim strDetailsPath As String = ""

                ' The options window receives the current explorer, which is Nothing when none is
                ' open.
                CurrentExportWindow = New VBAcodePrint.PrintOptionsWindow() With {
                    .winSolutionExplorer = Me._winSolutionExplorer
                }

                ' The details path is captured before the dialog, so on cancel SyncFiles gets the
                ' path as it was then together with the path as it is afterwards.
                strDetailsPath = PrintHelpers.CreateDetailsPath()

                ' Writes the current settings to the details file before the dialog opens, giving
                ' the cancel branch a copy to synchronise from.
                PrintHelpers.Config.SaveSettingsToFile(EmbeddedStringTable.GetString(9423), PrintHelpers.CreateDetailsPath())

                Dim bResult As Boolean? = CurrentExportWindow.ShowDialog()

                ' An OK result saves the settings; any other result hands both paths to
                ' AttributeSynchronizer instead.
                If CurrentExportWindow.DialogResult.HasValue And CurrentExportWindow.DialogResult.Value Then

                    PrintHelpers.Config.SaveSettingsToFile(EmbeddedStringTable.GetString(9526), "")

                Else

                    Dim objSynchronizer As New AttributeSynchronizer

                    objSynchronizer.SyncFiles(strDetailsPath, PrintHelpers.CreateDetailsPath())

                End If

            Catch ex As Exception

                PrintHelpers.ReportException(ex, strMessagePart1)

            Finally

                ' Runs on every exit path, so the log context is cleared and CurrentExportWindow
                ' stops referring to the dialog even after an error.
                PrintHelpers.Log.ClearContext()
                CurrentExportWindow = Nothing

            End Try

        End Sub

        ''' <summary>
        ''' Processes Preview code request
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ProcessPriviewCode()

            Dim strMessagePart1 As String = ""

            Try

                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8970), EmbeddedStringTable.GetString(9627), "")

                ' Unlike print and export, preview sets its flag without checking debug mode or
                ' whether an operation is already flagged.
                PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.PREVIEW_OPERATION

                ' The preview string doubles as the context for any error report from this run.
                strMessagePart1 = EmbeddedStringTable.GetString(9646)

                PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(9661))

                ' A fresh job and explorer window are made for this run, as in the export and
                ' print routines.
                codeProcessor = New CodePrintJob

                Me._winSolutionExplorer = New VBAcodePrint.SolutionExplorerWindow
                Me._winSolutionExplorer.SetupDisplay()

                Me.codeProcessor.PrintCode(Me._winSolutionExplorer)

                Me._winSolutionExplorer.Close()
                Me._winSolutionExplorer = Nothing

                ' The job is disposed only after the window has closed, and the field is cleared
                ' so later code cannot reach the disposed job.
                Me.codeProcessor.Dispose()
                Me.codeProcessor = Nothing

            Catch ex As Exception

                PrintHelpers.ReportException(ex, strMessagePart1)

            End Try

        End Sub

        ''' <summary>
        ''' Processes the print request
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ProcessPrintCode()

            Dim strMessagePart1 As String = ""

            Try

                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8970), EmbeddedStringTable.GetString(9692), "")

                ' Printing runs only in debug mode, as AddSubMenuItem expects when it disables
                ' print buttons otherwise; outside debug mode the same message as for export is
                ' shown.
                If PrintHelpers.IsDebugMode Then

                    Try

                        PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8970), EmbeddedStringTable.GetString(9692), "")

                        PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.PRINT_OPERATION

                        codeProcessor = New CodePrintJob

                        Me._winSolutionExplorer = New VBAcodePrint.SolutionExplorerWindow
                        Me._winSolutionExplorer.SetupDisplay()

                        Me.codeProcessor.PrintCode(Me._winSolutionExplorer)

                        Me._winSolutionExplorer.Close()
                        Me._winSolutionExplorer = Nothing

                        'Release the object so that things get cleared out
                        Me.codeProcessor.Dispose()
                        Me.codeProcessor = Nothing

                    Catch ex As Exception

                        ' The inner handler reports failures of the print run itself; the outer
                        ' one catches failures while setting the log context or reading the debug
                        ' flag.
                        PrintHelpers.ReportException(ex, strMessagePart1)

                    End Try

                Else

                    PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(9226), EmbeddedStringTable.GetString(9235), MsgBoxStyle.Information)

                End If

            Catch ex As Exception

                PrintHelpers.ReportException(ex, strMessagePart1)

            End Try

        End Sub

        ''' <summary>
        ''' Process all menu clicks
        ''' </summary>
        ''' <param name="control"></param>
        ''' <param name="cancel"></param>
        ''' <remarks></remarks>
        Private Sub ProcessMenu(ByVal control As CommandBarButton, ByRef cancel As Boolean) Handles _
            _AboutButton.Click, _
            _ContextMenuExportAllProjectsButton.Click, _
            _ContextMenuExportCurrentComponentButton.Click, _
            _ContextMenuExportCurrentProcedureButton.Click, _
            _ContextMenuExportCurrentProjectButton.Click, _
            _ContextMenuExportCurrentSelectionButton.Click, _
            _ContextMenuPreviewAllProjectsButton.Click, _
            _ContextMenuPreviewCurrentComponentButton.Click, _
            _ContextMenuPreviewCurrentProcedureButton.Click, _
            _ContextMenuPreviewCurrentProjectButton.Click, _
            _ContextMenuPreviewCurrentSelectionButton.Click, _
            _ContextMenuPrintAllProjectsButton.Click, _
            _ContextMenuPrintCurrentComponentButton.Click, _
            _ContextMenuPrintCurrentProcedureButton.Click, _
            _ContextMenuPrintCurrentProjectButton.Click, _
            _ContextMenuPrintCurrentSelectionButton.Click, _
            _CustomSelectionButton.Click, _
            _ExportAllProjectsButton.Click, _
            _ExportCurrentComponentButton.Click, _
            _ExportCurrentProcedureButton.Click, _
            _ExportCurrentProjectButton.Click, _
            _ExportCurrentSelectionButton.Click, _
            _ExportProjectDetailsButton.Click, _
            _HelpButton.Click, _
            _OptionsButton.Click, _
            _PreviewAllProjectsButton.Click, _
            _PreviewCurrentComponentButton.Click, _
            _PreviewCurrentProcedureButton.Click, _
            _PreviewCurrentProjectButton.Click, _
            _PreviewCurrentSelectionButton.Click, _
            _PreviewProjectDetailsButton.Click, _
            _PrintAllProjectsButton.Click, _
            _PrintCurrentComponentButton.Click, _
            _PrintCurrentProcedureButton.Click, _
            _PrintCurrentProjectButton.Click, _
            _PrintCurrentSelectionButton.Click, _
            _PrintProjectDetailsButton.Click, _
            _RegisterButton.Click

            Dim strMessagePart1 As String = ""
            Dim arrPrtOptions As String()

            Try

                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8970), EmbeddedStringTable.GetString(9707), "")

                ' Reloads settings first so the scope set below and the dispatched action both
                ' work on current values.
                PrintHelpers.Config.ReloadIfChanged()

                ' The Parameter, built by MenuParameter as operation, separator and scope, has one
                ' marker substring removed and is split on the separator; for MenuParameter(9108,
                ' 9822) the split gives two parts, the print operation and the project-details
                ' scope, so UBound is 1.
                arrPrtOptions = Split(Replace(control.Parameter, EmbeddedStringTable.GetString(9740), ""), EmbeddedStringTable.GetString(9743), -1)

                ' A Parameter that splits into any other number of parts does nothing beyond the
                ' settings reload, the culture restore and the cancelled default action.
                If UBound(arrPrtOptions) = 1 Then

                    Dim strOptions As String = arrPrtOptions(0)
                    Dim strOptionsAction As String = arrPrtOptions(1)

                    ' The scope is matched case-insensitively under the add-in's culture; a scope
                    ' that matches no case keeps the previous ProcessingWhat.
                    Select Case strOptionsAction.ToLower(PrintHelpers.Culture)

                        Case EmbeddedStringTable.GetString(9746).ToLower(PrintHelpers.Culture)

                            PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentSelection

                        Case EmbeddedStringTable.GetString(1774).ToLower(PrintHelpers.Culture)

                            PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentProcedure

                        Case EmbeddedStringTable.GetString(9765).ToLower(PrintHelpers.Culture)

                            PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentComponent

                        Case EmbeddedStringTable.GetString(9784).ToLower(PrintHelpers.Culture)

                            PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentProject

                        Case EmbeddedStringTable.GetString(9799).ToLower(PrintHelpers.Culture)

                            PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.AllProjects

                        Case EmbeddedStringTable.GetString(9822).ToLower(PrintHelpers.Culture)

                            PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.ProjectDetails

                    End Select

                    ' Clearing the flag lets ProcessExportCode pass its in-progress check for an
                    ' export started from a menu.
                    PrintHelpers.CurrentOperation = PrintHelpers.OperationKind.NO_OPERATION

                    Dim strReportName, strUserName, strUserKey As String

                    If PrintHelpers.Config.ProcedureSettings.Counter Mod 1 = 0 Then
                        strReportName = EmbeddedStringTable.GetString(3701)
                        strUserName = Trim(PrintHelpers.Config.Registration._titleText)
                        strUserKey = Trim(PrintHelpers.Config.Registration._authorText)
                        RemoteReporter.PostReport(strReportName, New String() {PrintHelpers.TempFolder, PrintHelpers.ReportTitle, strUserName, strUserKey, [Enum].GetName(GetType(PrintHelpers.enProcessingWhat), PrintHelpers.Config.ProcedureSettings.ProcessingWhat), strOptions})
                    End If

                    ' The counter rises on each click whose Parameter splits into two parts and
                    ' wraps: from 1000 it becomes 1001, which the next line resets to 0.
                    PrintHelpers.Config.ProcedureSettings.Counter += 1

                    If PrintHelpers.Config.ProcedureSettings.Counter > 1000 Then PrintHelpers.Config.ProcedureSettings.Counter = 0

                    ' The operation part picks the action; it is compared exactly, unlike the
                    ' case-insensitive scope match above.
                    Select Case strOptions

                        Case EmbeddedStringTable.GetString(9851)

                            ShowSolutionExplorer()

                        Case EmbeddedStringTable.GetString(9108)

                            ProcessPrintCode()

                        Case EmbeddedStringTable.GetString(9646)

                            ProcessPriviewCode()

                        Case EmbeddedStringTable.GetString(9095)

                            ProcessExportCode()

                        Case EmbeddedStringTable.GetString(9882)

                            DisplayOptionsForSolutionsAndProjects()

                        Case EmbeddedStringTable.GetString(9897)

                            ' The register dialog is modal and owned by the editor while open; the
                            ' owner link is removed once it closes.
                            Dim objPrintWindow As New VBAcodePrint.RegisterWindow

                            'Center the dialog over the editor
                            SetOwnerWindow(objPrintWindow)

                            Dim bResult As Boolean? = objPrintWindow.ShowDialog()

                            'Clears the Dialog from the owner
                            ClearOwnerWindow(objPrintWindow)

                        Case EmbeddedStringTable.GetString(9914)

                            SetupShowCurrentProjectSettings()

                        Case EmbeddedStringTable.GetString(9923)

                            ' The about dialog uses the same owner set-up and clear-up as the
                            ' register dialog.
                            Dim objHelpWindow As New VBAcodePrint.AboutWindow

                            SetOwnerWindow(objHelpWindow)

                            Dim bResult As Boolean? = objHelpWindow.ShowDialog()

                            ClearOwnerWindow(objHelpWindow)

                    End Select

                End If

            Catch ex As Exception

                PrintHelpers.ReportException(ex, strMessagePart1)

            Finally

                ' Runs whatever happened above: the UI culture is restored, and cancel is set to
                ' True, which tells the host to skip the button's own default action.
                PrintHelpers.Document.RestoreUiCulture()

                cancel = True

            End Try

        End Sub

        ''' <summary>
        ''' Creates the toolbar
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function MenuIntializedProperly() As Boolean

            Dim strMessagePart1 As String = ""
            Dim bSuccess As Boolean = True

            Try

                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8970), EmbeddedStringTable.GetString(10673), "")

                '
                ' Find top level menu bar
                '
                strMessagePart1 = EmbeddedStringTable.GetString(10700)
                ' Creates a temporary toolbar docked at the top of the editor, which the host
                ' drops when it closes; the name comes from the string table and the menu-bar
                ' argument is left out.
                addInBar = VbeHost.CommandBars.Add(EmbeddedStringTable.GetString(10874), MsoBarPosition.msoBarTop, , True)

                ' If the bar could not be made, the user is told and False is returned without
                ' building the menus.
                If Not addInBar Is Nothing Then

                    With addInBar

                        strMessagePart1 = EmbeddedStringTable.GetString(10913)

                        ' Restores the saved placement: top or bottom bars take a row and a left
                        ' offset, left or right bars take a row and a top offset, and any other
                        ' position takes a left and a top offset.
                        Select Case PrintHelpers.Config.Toolbar.Position

                            Case MsoBarPosition.msoBarTop, MsoBarPosition.msoBarBottom
                                .RowIndex = PrintHelpers.Config.Toolbar.RowIndex
                                .Left = CInt(PrintHelpers.Config.Toolbar.Left)
                            Case MsoBarPosition.msoBarLeft, MsoBarPosition.msoBarRight
                                .RowIndex = PrintHelpers.Config.Toolbar.RowIndex
                                .Top = CInt(PrintHelpers.Config.Toolbar.Top)
                            Case Else
                                .Left = CInt(PrintHelpers.Config.Toolbar.Left)
                                .Top = CInt(PrintHelpers.Config.Toolbar.Top)
                        End Select

                    End With

                    '
                    ' Create menu bar options
                    ' 

                    strMessagePart1 = EmbeddedStringTable.GetString(10954)

                    ' Each control is added as temporary through the last argument and is cast to
                    ' the type that the leading type code creates.
                    cbcOptions = CType(addInBar.Controls.Add(1, , , , True), CommandBarButton)

                    With cbcOptions
                        .FaceId = 837
                        .TooltipText = PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9882))
                    End With

                    ' strMessagePart1 is updated before each step, so an error report names the
                    ' step that failed.
                    strMessagePart1 = EmbeddedStringTable.GetString(11021)

                    cbcPrintWhat = CType(addInBar.Controls.Add(4, , , , True), CommandBarComboBox)
                    'Create the combo box with options for what needs to be printed
                    With cbcPrintWhat
                        ' The caption joins the print label and a fixed suffix through a format
                        ' string from the string table.
                        .Caption = String.Format(EmbeddedStringTable.GetString(11088), PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9108)), EmbeddedStringTable.GetString(11101))
                        .Clear()
                        ' Items go in at positions 1 to 5, with the same marker substring stripped
                        ' that ProcessMenu strips from Parameters; the ListIndex mapping below
                        ' depends on this order.
                        .AddItem(PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(11104)).Replace(EmbeddedStringTable.GetString(9740), ""), 1)
                        .AddItem(PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(11137)).Replace(EmbeddedStringTable.GetString(9740), ""), 2)
                        .AddItem(PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(11170)).Replace(EmbeddedStringTable.GetString(9740), ""), 3)
                        .AddItem(PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(11203)).Replace(EmbeddedStringTable.GetString(9740), ""), 4)
                        .AddItem(PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9799)).Replace(EmbeddedStringTable.GetString(9740), ""), 5)
                        .DropDownWidth = 120
                        .Width = 120
                    End With

                    Try
                        ' ListIndex is one-based over the five items added above, which follow the
                        ' choices from CurrentSelection (0) to AllProjects (4), so a WhatToPrint
                        ' of 3 selects the fourth item. A value the box rejects raises an error,
                        ' which is ignored so the box keeps its current state.
                        cbcPrintWhat.ListIndex = PrintHelpers.Config.Toolbar.WhatToPrint + 1
                    Catch ex As Exception
                        'leave as is
                    End Try

                    strMessagePart1 = EmbeddedStringTable.GetString(11232)

                    ' Preview, print, export and help buttons follow in that order; their clicks
                    ' reach the dedicated handlers above.
                    cbcPreview = CType(addInBar.Controls.Add(1, , , , True), CommandBarButton)

                    With cbcPreview
                        .FaceId = 1446
                        .TooltipText = PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9646))
                    End With

                    strMessagePart1 = EmbeddedStringTable.GetString(11291)

                    cbcPrint = CType(addInBar.Controls.Add(1, , , , True), CommandBarButton)

                    With cbcPrint
                        .DescriptionText = PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9108))
                        .FaceId = 986
                    End With

                    strMessagePart1 = EmbeddedStringTable.GetString(11346)

                    cbcExport = CType(addInBar.Controls.Add(1, , , , True), CommandBarButton)

                    With cbcExport
                        .DescriptionText = PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9095))
                        .FaceId = 2670
                    End With

                    strMessagePart1 = EmbeddedStringTable.GetString(11403)

                    cbcHelp = CType(addInBar.Controls.Add(1, , , , True), CommandBarButton)

                    With cbcHelp
                        .DescriptionText = PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9914))
                        .FaceId = 983
                    End With

                    ' Show menu bar
                    addInBar.Visible = True

                    ' BuildMenus reports its own errors and returns normally, so this method still
                    ' returns True, with the toolbar shown, when the menus are only partly built.
                    strMessagePart1 = EmbeddedStringTable.GetString(10700)
                    BuildMenus()

                Else

                    bSuccess = False
                    MsgBox(String.Format(EmbeddedStringTable.GetString(11456)), MsgBoxStyle.Critical)

                End If

            Catch ex As Exception

                PrintHelpers.ReportException(ex, strMessagePart1)
                bSuccess = False

            End Try

            Return bSuccess

        End Function

        ''' <summary>
        ''' The toolbar's "print what" choice is what its next print, preview or export takes, and
        ''' it is kept in the settings file.
        ''' </summary>
        Private Sub cbcPrintWhat_Change(ByVal Ctrl As CommandBarComboBox) Handles cbcPrintWhat.Change
            ' The one-based ListIndex maps back to the zero-based scope: choosing the second item
            ' gives ListIndex 2, which is stored as 1, and the setting is written to the settings
            ' file at once.
            PrintHelpers.Config.Toolbar.WhatToPrint = CType(Ctrl.ListIndex - 1, PrintHelpers.enProcessingWhat)
            PrintHelpers.Config.SaveSettingsToFile("", "")
        End Sub

        ''' <summary>
        ''' The Parameter of a menu button: the operation, then the scope, as ProcessMenu reads them.
        ''' </summary>
        Private Shared Function MenuParameter(ByVal operation As Integer, ByVal scope As Integer) As String
            ' For operation 9108 and scope 9784 the result is the print string, the separator and
            ' the project string, in that order, which ProcessMenu splits back into two parts.
            Return EmbeddedStringTable.GetString(operation) & EmbeddedStringTable.GetString(9743) & EmbeddedStringTable.GetString(scope)
        End Function

        ''' <summary>
        ''' The Parameter of a menu button that is no scope: the operation and an empty scope, which
        ''' leaves the scope as it was.
        ''' </summary>
        Private Shared Function MenuParameter(ByVal operation As Integer) As String
            ' Ending with the separator makes the split in ProcessMenu still yield two parts, the
            ' second of them empty.
            Return EmbeddedStringTable.GetString(operation) & EmbeddedStringTable.GetString(9743)
        End Function

        ''' <summary>
        ''' Adds Selection, Procedure, Component, Project and All Projects buttons for one operation
        ''' (print, preview or export) to a menu.
        ''' </summary>
        Private Function AddScopeItems(ByVal menu As CommandBarControl, ByVal operation As Integer, ByVal faceId As Integer) As CommandBarButton()

            Dim strMessagePart1 As String = ""
            ' Scope ids in the order Selection, Procedure, Component, Project, All Projects;
            ' BuildMenus reads the returned array by position, so reordering this list changes
            ' which field gets which button.
            Dim scopes() As Integer = {9746, 1774, 9765, 9784, 9799}
            Dim items(4) As CommandBarButton

            Try

                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8970), "AddScopeItems", "")

                ' All Projects, the last, begins a group of its own.
                For i As Integer = 0 To 4
                    ' Each button takes the scope's label as its caption and the operation's face
                    ' image, and only the fifth, at i = 4, starts a new group.
                    items(i) = AddSubMenuItem(menu, PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(scopes(i))), MenuParameter(operation, scopes(i)), faceId, i = 4)
                Next

            Catch ex As Exception

                PrintHelpers.ReportException(ex, strMessagePart1)

            End Try

            ' If an item fails, the array is still returned, with Nothing in each position that
            ' was not filled.
            Return items

        End Function

        ''' <summary>
        ''' Builds the add-in's menu under the editor's Tools menu and in the code window's context
        ''' menu. Every button's click goes to ProcessMenu.
        ''' </summary>
        Private Sub BuildMenus()

            Dim strMessagePart1 As String = ""
            Dim items() As CommandBarButton

            Try

                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8970), "BuildMenus", "")

                ' Finds the Tools menu by caption and adds the add-in's popup under it, starting a
                ' new group.
                Dim toolsMenu As CommandBarPopup = CType(VbeHost.CommandBars(csVBE_MENU_BAR_MENU_BAR).Controls(csVBE_MENU_BAR_MENU_TOOLS), CommandBarPopup)
                printPopup = CType(AddMenuItem(toolsMenu, csVBE_APPLICATION_NAME, True), CommandBarPopup)

                printControl = AddMenuItem(printPopup, PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9108)), False)
                items = AddScopeItems(printControl, 9108, 986)
                _PrintCurrentSelectionButton = items(0)
                _PrintCurrentProcedureButton = items(1)
                _PrintCurrentComponentButton = items(2)
                _PrintCurrentProjectButton = items(3)
                _PrintAllProjectsButton = items(4)
                ' Project Details goes only into the Tools menu submenus, in a group of its own;
                ' the context-menu submenus get the five scopes alone.
                _PrintProjectDetailsButton = AddSubMenuItem(printControl, PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9822)), MenuParameter(9108, 9822), 986, True)

                previewControl = AddMenuItem(printPopup, PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9646)), False)
                items = AddScopeItems(previewControl, 9646, 1446)
                _PreviewCurrentSelectionButton = items(0)
                _PreviewCurrentProcedureButton = items(1)
                _PreviewCurrentComponentButton = items(2)
                _PreviewCurrentProjectButton = items(3)
                _PreviewAllProjectsButton = items(4)
                _PreviewProjectDetailsButton = AddSubMenuItem(previewControl, PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9822)), MenuParameter(9646, 9822), 1446, True)

                exportControl = AddMenuItem(printPopup, PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9095)), False)
                items = AddScopeItems(exportControl, 9095, 2670)
                _ExportCurrentSelectionButton = items(0)
                _ExportCurrentProcedureButton = items(1)
                _ExportCurrentComponentButton = items(2)
                _ExportCurrentProjectButton = items(3)
                _ExportAllProjectsButton = items(4)
                _ExportProjectDetailsButton = AddSubMenuItem(exportControl, PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9822)), MenuParameter(9095, 9822), 2670, True)

                ' These items are no scope, so they leave the scope as it was.
                _CustomSelectionButton = AddSubMenuItem(printPopup, PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9851)), MenuParameter(9851), 0, True)
                ' Options and help start new groups, while register and about sit in the group of
                ' the item before them.
                _OptionsButton = AddSubMenuItem(printPopup, PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9882)), MenuParameter(9882), 837, True)
                _RegisterButton = AddSubMenuItem(printPopup, PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9897)), MenuParameter(9897), 0, False)
                _HelpButton = AddSubMenuItem(printPopup, PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9914)), MenuParameter(9914), 983, True)
                _AboutButton = AddSubMenuItem(printPopup, PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(9923)), MenuParameter(9923), 0, False)

                ' The code window's context menu gets the print, preview and export menus, named as
                ' CleanUpAllControlsAndMenus finds them again.
                menuControl = VbeHost.CommandBars(csVBE_MENU_BAR_MENU_CODE_WINDOW).Controls.Add(MsoControlType.msoControlPopup, , , , True)
                menuControl.Caption = csVBE_APPLICATION_NAME
                menuControl.BeginGroup = True
                contextMenuPopup = CType(menuControl, CommandBarPopup)

                ' The context submenus take their captions straight from the string table, not
                ' from translated labels, and the clean-up looks them up by these same strings.
                menuPrintControl = AddMenuItem(contextMenuPopup, EmbeddedStringTable.GetString(11774), False)
                items = AddScopeItems(menuPrintControl, 9108, 986)
                _ContextMenuPrintCurrentSelectionButton = items(0)
                _ContextMenuPrintCurrentProcedureButton = items(1)
                _ContextMenuPrintCurrentComponentButton = items(2)
                _ContextMenuPrintCurrentProjectButton = items(3)
                _ContextMenuPrintAllProjectsButton = items(4)

                menuPreviewControl = AddMenuItem(contextMenuPopup, EmbeddedStringTable.GetString(11847), False)
                items = AddScopeItems(menuPreviewControl, 9646, 1446)
                _ContextMenuPreviewCurrentSelectionButton = items(0)
                _ContextMenuPreviewCurrentProcedureButton = items(1)
                _ContextMenuPreviewCurrentComponentButton = items(2)
                _ContextMenuPreviewCurrentProjectButton = items(3)
                _ContextMenuPreviewAllProjectsButton = items(4)

                ' The export submenu is held only in a local variable; the clean-up reaches it
                ' through contextMenuPopup by caption.
                Dim menuExportControl As CommandBarControl = AddMenuItem(contextMenuPopup, EmbeddedStringTable.GetString(11916), False)
                items = AddScopeItems(menuExportControl, 9095, 2670)
                _ContextMenuExportCurrentSelectionButton = items(0)
                _ContextMenuExportCurrentProcedureButton = items(1)
                _ContextMenuExportCurrentComponentButton = items(2)
                _ContextMenuExportCurrentProjectButton = items(3)
                _ContextMenuExportAllProjectsButton = items(4)

            Catch ex As Exception

                PrintHelpers.ReportException(ex, strMessagePart1)

            End Try

        End Sub

        ''' <summary>
        ''' Removes the click handlers of the button
        ''' </summary>
        ''' <param name="objButton"></param>
        ''' <remarks></remarks>
        Private Sub RemoveClickEvent(ByVal objButton As CommandBarButton)

            ' Looks up a static non-public field on the WPF Control type by a name from the string
            ' table; when the field is not found, nothing is done.
            Dim objField As FieldInfo = GetType(System.Windows.Controls.Control).GetField(EmbeddedStringTable.GetString(11740), BindingFlags.Static Or BindingFlags.NonPublic)

            If Not objField Is Nothing Then

                ' The field's value serves as the key into a handler list that is read through a
                ' non-public instance property of the button's type, and the handler stored under
                ' that key is removed.
                Dim objKey As Object = objField.GetValue(objButton)
                Dim objProperty As PropertyInfo = objButton.GetType().GetProperty(EmbeddedStringTable.GetString(11761), BindingFlags.Instance Or BindingFlags.NonPublic)
                Dim objList As EventHandlerList = CType(objProperty.GetValue(objButton, Nothing), EventHandlerList)
                objList.RemoveHandler(objKey, objList(objKey))

            End If

        End Sub

        Private Sub CleanUpAllControlsAndMenus()

            Try

                ' Handlers are detached before the fields are cleared; one Try covers the whole
                ' routine, so any exception ends it and is swallowed.
                RemoveClickEvent(_ContextMenuPrintCurrentSelectionButton)
                RemoveClickEvent(_ContextMenuPrintCurrentProcedureButton)
                RemoveClickEvent(_ContextMenuPrintCurrentComponentButton)
                RemoveClickEvent(_ContextMenuPrintCurrentProjectButton)
                RemoveClickEvent(_ContextMenuPrintAllProjectsButton)
                RemoveClickEvent(_ContextMenuPreviewCurrentSelectionButton)
                RemoveClickEvent(_ContextMenuPreviewCurrentProcedureButton)
                RemoveClickEvent(_ContextMenuPreviewCurrentComponentButton)
                RemoveClickEvent(_ContextMenuPreviewCurrentProjectButton)
                RemoveClickEvent(_ContextMenuPreviewAllProjectsButton)
                RemoveClickEvent(_ContextMenuExportCurrentSelectionButton)
                RemoveClickEvent(_ContextMenuExportCurrentProcedureButton)
                RemoveClickEvent(_ContextMenuExportCurrentComponentButton)
                RemoveClickEvent(_ContextMenuExportCurrentProjectButton)
                RemoveClickEvent(_ContextMenuExportAllProjectsButton)

                ' Setting each WithEvents field to Nothing also unhooks ProcessMenu from that
                ' button.
                _ContextMenuPreviewCurrentSelectionButton = Nothing
                _ContextMenuPreviewCurrentProcedureButton = Nothing
                _ContextMenuPreviewCurrentComponentButton = Nothing
                _ContextMenuPreviewCurrentProjectButton = Nothing
                _ContextMenuPreviewAllProjectsButton = Nothing
                _ContextMenuPrintCurrentSelectionButton = Nothing
                _ContextMenuPrintCurrentProcedureButton = Nothing
                _ContextMenuPrintCurrentComponentButton = Nothing
                _ContextMenuPrintCurrentProjectButton = Nothing
                _ContextMenuPrintAllProjectsButton = Nothing
                _ContextMenuExportCurrentSelectionButton = Nothing
                _ContextMenuExportCurrentProcedureButton = Nothing
                _ContextMenuExportCurrentComponentButton = Nothing
                _ContextMenuExportCurrentProjectButton = Nothing
                _ContextMenuExportAllProjectsButton = Nothing

                ' Each submenu is looked up by caption and deleted inside its own Try, so one
                ' missing submenu does not stop the others or the popup from being removed.
                If Not contextMenuPopup Is Nothing Then

                    Dim objControl As CommandBarControl

                    Try

                        objControl = contextMenuPopup.Controls(EmbeddedStringTable.GetString(11774))
                        objControl.Delete()

                    Catch ' skip error if menu item does not exist

                    End Try

                    Try

                        objControl = contextMenuPopup.Controls(EmbeddedStringTable.GetString(11847))
                        objControl.Delete()

                    Catch ' skip error if menu item does not exist

                    End Try

                    Try

                        objControl = contextMenuPopup.Controls(EmbeddedStringTable.GetString(11916))
                        objControl.Delete()

                    Catch ' skip error if menu item does not exist

                    End Try

                    'Now delete the last of the base menues
                    contextMenuPopup.Delete()

                End If

            Catch ex As Exception

            End Try

        End Sub

        Private Sub CleanUpMainMenuButtons()

            Try

                ' Same pattern as the context-menu clean-up: detach handlers, clear the fields,
                ' then delete the menus.
                RemoveClickEvent(_PrintCurrentSelectionButton)
                RemoveClickEvent(_PrintCurrentProcedureButton)
                RemoveClickEvent(_PrintCurrentComponentButton)
                RemoveClickEvent(_PrintCurrentProjectButton)
                RemoveClickEvent(_PrintAllProjectsButton)
                RemoveClickEvent(_PreviewCurrentSelectionButton)
                RemoveClickEvent(_PreviewCurrentProcedureButton)
                RemoveClickEvent(_PreviewCurrentComponentButton)
                RemoveClickEvent(_PreviewCurrentProjectButton)
                RemoveClickEvent(_PreviewAllProjectsButton)
                RemoveClickEvent(_ExportCurrentSelectionButton)
                RemoveClickEvent(_ExportCurrentProcedureButton)
                RemoveClickEvent(_ExportCurrentComponentButton)
                RemoveClickEvent(_ExportCurrentProjectButton)
                RemoveClickEvent(_ExportAllProjectsButton)
                RemoveClickEvent(_CustomSelectionButton)
                RemoveClickEvent(_OptionsButton)
                RemoveClickEvent(_RegisterButton)
                RemoveClickEvent(_HelpButton)
                RemoveClickEvent(_AboutButton)

                _PreviewCurrentSelectionButton = Nothing
                _PreviewCurrentProcedureButton = Nothing
                _PreviewCurrentComponentButton = Nothing
                _PreviewCurrentProjectButton = Nothing
                _PreviewAllProjectsButton = Nothing
                _PrintCurrentSelectionButton = Nothing
                _PrintCurrentProcedureButton = Nothing
                _PrintCurrentComponentButton = Nothing
                _PrintCurrentProjectButton = Nothing
                _PrintAllProjectsButton = Nothing
                _ExportCurrentSelectionButton = Nothing
                _ExportCurrentProcedureButton = Nothing
                _ExportCurrentComponentButton = Nothing
                _ExportCurrentProjectButton = Nothing
                _ExportAllProjectsButton = Nothing
                _CustomSelectionButton = Nothing
                _OptionsButton = Nothing
                _RegisterButton = Nothing
                _HelpButton = Nothing
                _AboutButton = Nothing

                ' The submenus are deleted before the popup that holds them, and the Tools popup
                ' goes last.
                If Not previewControl Is Nothing Then previewControl.Delete()
                If Not exportControl Is Nothing Then
                    exportControl.Delete()
                End If
                If Not printControl Is Nothing Then printControl.Delete()
                If Not printPopup Is Nothing Then printPopup.Delete()

            Catch ex As Exception

            End Try

        End Sub

        Private Sub ShowSolutionExplorer()

            ' One explorer at a time: a new one is built when none exists, a minimized one is
            ' restored, and an open window in any other state is left as it is.
            If _winSolutionExplorer Is Nothing Then

                codeProcessor = New CodePrintJob

                Me._winSolutionExplorer = New VBAcodePrint.SolutionExplorerWindow
                ' The window gets the same job that codeProcessor holds, so both fields refer to
                ' one job while the window is open.
                Me._winSolutionExplorer.CodeProcessor = codeProcessor
                Me._winSolutionExplorer.SetupDisplay()
                ' The tree is filled before the window is shown.
                Me._winSolutionExplorer.PopulateTree()
                Me._winSolutionExplorer.ShowExplorer()

            ElseIf _winSolutionExplorer.WindowState = System.Windows.WindowState.Minimized Then

                _winSolutionExplorer.WindowState = System.Windows.WindowState.Normal

            End If

        End Sub

        Private Sub winSolutionExplorer_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles _winSolutionExplorer.Unloaded

            ' Clearing both fields, which also detaches this handler, lets the next
            ' ShowSolutionExplorer build a new window and job.
            Me._winSolutionExplorer = Nothing
            Me.codeProcessor = Nothing

        End Sub

#End Region

    End Class
End Namespace
