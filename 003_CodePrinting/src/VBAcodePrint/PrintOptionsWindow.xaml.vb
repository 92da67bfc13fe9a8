' A modal window for editing print options, with one Expander per settings section and a live
' preview. Each section's controls are filled only the first time its expander opens, and a
' Boolean field records that the section is loaded; opening one expander collapses its siblings.
' PrintHelpers.IsTocEnabled is set True around any code that changes controls, and the change
' handlers shown here do nothing while it is True, so loading never writes back to
' PrintHelpers.Config or rebuilds the preview. There are three ways to close: Done saves to file,
' Cancel passes a temp backup file to AttributeSynchronizer and reloads settings, and the
' title-bar close also saves. Restore loads another option set, clears every section flag and
' re-expands the open sections so they reload at once.
Imports System.Collections.ObjectModel
Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.ApplicationServices
Imports CodePrinting

Namespace VBAcodePrint
Partial Class PrintOptionsWindow
    Inherits Window

#Region "Constructors"
    ''' <summary>
    ''' The constructor localizes the controls after InitializeComponent because the named controls
    ''' do not exist until then, and it sets the title control's Version from
    ''' PrintHelpers.ReportTitle.
    ''' </summary>
    Friend Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        LocalizeControls()
       
      Me.ucWindowTitle.Version = PrintHelpers.ReportTitle
      
    End Sub
#End Region

#Region "Fields"
  ''' <summary>
  ''' Expander_Expanded sets one of these flags once a section is loaded; the pairing comes from
  ''' that method, not from the names (for example, _isColorChanging marks expFontsAndColors).
  ''' _isUpdatingUi and _isFontChanging are never set here, only reset by RestoreOptions.
  ''' </summary>
  Private _isLoadingOptions As Boolean = False
  Private _suppressSelectionEvents As Boolean = False
  Private _isDirty As Boolean = False
  Private _isUpdatingUi As Boolean = False
  Private _isInitialized As Boolean = False
  Private _isPreviewRefreshPending As Boolean = False
  Private _isFontChanging As Boolean = False
  Private _isColorChanging As Boolean = False
  Private _isOutputChanging As Boolean = False
  Private _isPageLayoutChanging As Boolean = False
  Private _isSortChanging As Boolean = False
  Private _isWatermarkChanging As Boolean = False
  Private _isHeaderChanging As Boolean = False
  Private _isFooterChanging As Boolean = False
  Private _isMarginChanging As Boolean = False
  Private _isIndexChanging As Boolean = False
  Private _isLineNumberChanging As Boolean = False
  ''' <summary>
  ''' Stays True while Expander_Expanded collapses sibling expanders, so the Expanded and Collapsed
  ''' events they raise skip their own handling.
  ''' </summary>
  Private _isExpanderSyncing As Boolean = False
  Private _itemsCollection As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
  Private _blocksCollection As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
  Private _isLoadingFonts As Boolean = False
  Private ComponentTypes As ObservableCollection(Of String) = New ObservableCollection(Of String)
  ''' <summary>
  ''' Backing field for winSolutionExplorer; the caller assigns it.
  ''' </summary>
  Private _solutionExplorerWindow As SolutionExplorerWindow
#End Region

#Region "WPF Components"

#End Region

#Region "Window Methods"
    ''' <summary>
    ''' Hands the click to Windows as a non-client press; wParam HT_CAPTION is the caption hit-test
    ''' code, so the window can be dragged from any point on its body.
    ''' </summary>
    Private Sub Window_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
    ' ReleaseCapture runs before the message so that WPF's mouse capture does not hold the press
    ' that Windows then treats as a caption drag.
    If e.LeftButton = MouseButtonState.Pressed Then
      ReleaseCapture()
      ' The native handle comes from the window's HwndSource, which exists here because a
      ' MouseDown needs a shown window.
      Dim hwndSrc As HwndSource = DirectCast(PresentationSource.FromVisual(Me), HwndSource)
      Dim hWndSourceHandle As IntPtr = hwndSrc.Handle

      SendMessage(hWndSourceHandle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
    End If
  End Sub

    ''' <summary>
    ''' Only the controls in this array are passed to PrintHelpers.Labels.ApplyToControls, together
    ''' with the window itself.
    ''' </summary>
    Private Sub LocalizeControls()
    Call PrintHelpers.Labels.ApplyToControls(Me, New Object() {btnCancel, btnDone, btnRestore, btnSaveAs,
                                                                expAlternativeLineColor,
                                                                expBitmaps,
                                                                expConnectingLines,
                                                                expCoversheet,
                                                                expDividers,
                                                                expFontsAndColors,
                                                                expGeneral,
                                                                expIndenting,
                                                                expIndex,
                                                                expLineNumbers,
                                                                expPageHeaderFooter,
                                                                expPageLayout,
                                                                expSort,
                                                                expTOC,
                                                                expWatermark,
                                                                lblExpanderTitle,
                                                                lblOutputDevice})


  End Sub


  ''' <summary>
  ''' A collapse made by the sibling sync keeps _activeExpander. A collapse by the user clears it,
  ''' and RestoreOptions then has no section to re-expand.
  ''' </summary>
  Private Sub Expander_Collapsed(sender As Object, e As System.Windows.RoutedEventArgs)
    If _isExpanderSyncing Then
      e.Handled = False
    Else
      _activeExpander = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Handles Expanded for every section expander; the nested Expanded and Collapsed events raised
  ''' by the sibling collapses below fall into the _isExpanderSyncing branch.
  ''' </summary>
  Private Sub Expander_Expanded(sender As Object, e As System.Windows.RoutedEventArgs)

    If _isExpanderSyncing Then
      e.Handled = False
    Else
      _isExpanderSyncing = True

      ' The implicit conversion from Object depends on late binding and would fail for a sender
      ' that is not an Expander.
      Dim _expExpander As Expander = sender
      _activeExpander = _expExpander

      'Suspend options processing while we load each expander
      If sender Is expAlternativeLineColor AndAlso Not _isLoadingOptions Then
        ' Each branch follows the same pattern. Suppression is on while the loader sets controls,
        ' so their change handlers stay idle. The section flag is then set, so later openings skip
        ' the reload until RestoreOptions clears the flags.
        PrintHelpers.IsTocEnabled = True
        Call LoadAlternativeLineOptions()
        _isLoadingOptions = True
        PrintHelpers.IsTocEnabled = False

      ElseIf sender Is expBitmaps AndAlso Not _suppressSelectionEvents Then
        PrintHelpers.IsTocEnabled = True
        Call LoadBitmapOptions()
        _suppressSelectionEvents = True
        PrintHelpers.IsTocEnabled = False

      ElseIf sender Is expConnectingLines AndAlso Not _isDirty Then
        PrintHelpers.IsTocEnabled = True

        Call LoadConnectingLinesOptions()
        _isDirty = True
        PrintHelpers.IsTocEnabled = False

      ElseIf sender Is expCoversheet AndAlso Not _isInitialized Then
        PrintHelpers.IsTocEnabled = True

        Call LoadCoversheetOptions()
        _isInitialized = True
        PrintHelpers.IsTocEnabled = False

      ElseIf sender Is expDividers AndAlso Not _isPreviewRefreshPending Then
        PrintHelpers.IsTocEnabled = True

        Call InitializeDividerItems()
        _isPreviewRefreshPending = True
        PrintHelpers.IsTocEnabled = False

      ElseIf sender Is expFontsAndColors AndAlso Not _isColorChanging Then
        PrintHelpers.IsTocEnabled = True

        Call InitializeComponents()
        _isColorChanging = True
        PrintHelpers.IsTocEnabled = False

      ElseIf sender Is expGeneral AndAlso Not _isOutputChanging Then
        PrintHelpers.IsTocEnabled = True

        Call LoadKeepProcedureState()
        _isOutputChanging = True
        PrintHelpers.IsTocEnabled = False

      ElseIf sender Is expIndenting AndAlso Not _isPageLayoutChanging Then
        PrintHelpers.IsTocEnabled = True

        Call InitializeIndentOptions()
        _isPageLayoutChanging = True
        PrintHelpers.IsTocEnabled = False

      ElseIf sender Is expIndex AndAlso Not _isSortChanging Then
        PrintHelpers.IsTocEnabled = True

        Call LoadOutputIndexState()
        _isSortChanging = True
        PrintHelpers.IsTocEnabled = False

      ElseIf sender Is expLineNumbers AndAlso Not _isWatermarkChanging Then
        PrintHelpers.IsTocEnabled = True

        Call LoadLineNumberState()
        _isWatermarkChanging = True
        PrintHelpers.IsTocEnabled = False

      ElseIf sender Is expPageHeaderFooter AndAlso Not _isHeaderChanging Then
        PrintHelpers.IsTocEnabled = True

        Call InitializeHeaderFooterOptions()
        _isHeaderChanging = True
        PrintHelpers.IsTocEnabled = False

      ElseIf sender Is expPageLayout AndAlso Not _isFooterChanging Then
        PrintHelpers.IsTocEnabled = True

        Call InitializeControls()
        _isFooterChanging = True
        PrintHelpers.IsTocEnabled = False


      ElseIf sender Is expSort AndAlso Not _isMarginChanging Then
        PrintHelpers.IsTocEnabled = True

        Call InitializeComponentTypeOptions()
        _isMarginChanging = True
        PrintHelpers.IsTocEnabled = False

      ElseIf sender Is expTOC AndAlso Not _isIndexChanging Then
        PrintHelpers.IsTocEnabled = True

        Call InitializeTocOptions()
        _isIndexChanging = True
        PrintHelpers.IsTocEnabled = False

      ElseIf sender Is expWatermark AndAlso Not _isLineNumberChanging Then
        PrintHelpers.IsTocEnabled = True

        Call InitializeWatermarkOptions()
        _isLineNumberChanging = True
        PrintHelpers.IsTocEnabled = False

      End If


      ' DirectCast throws InvalidCastException if the sender is not an Expander.
      Dim expCurrent As Expander = DirectCast(sender, Expander)

      'make sure other expanders are collapsed
      Dim key As Object = expCurrent.Parent
      ' Walks a member of the parent fetched by a late-bound name. It compares each sibling
      ' Expander's late-bound property with the sender's. Where the two values differ, it sets
      ' another property to False, so a sibling whose compared value equals the sender's is left
      ' alone.
      For Each behavior As Object In CallByName(key, EmbeddedStringTable.GetString(25438), CallType.Get)
        If TypeOf behavior Is Expander Then
          If CallByName(behavior, EmbeddedStringTable.GetString(13471), CallType.Get) <> CallByName(sender, EmbeddedStringTable.GetString(13471), CallType.Get) Then
            CallByName(behavior, EmbeddedStringTable.GetString(25449), CallType.Let, False)
          End If
        End If
      Next


      ' The guard is released only after every sibling is processed. Marking the event handled
      ' stops the bubbling Expanded event from reaching handlers on enclosing elements.
      _isExpanderSyncing = False
      e.Handled = True
    End If

  End Sub

#End Region

#Region "Output Device"

  ''' <summary>
  ''' Builds a new Collection on every read, keyed by printer name. Collection.Add throws
  ''' ArgumentException on a duplicate key, so two printers with the same name would fail here.
  ''' InstalledPrinters is zero-based, hence 0 to Count - 1.
  ''' </summary>
  Private ReadOnly Property Printers As Microsoft.VisualBasic.Collection
    Get
      Dim Output = New Microsoft.VisualBasic.Collection

      Dim i As Integer
      For i = 0 To PrinterSettings.InstalledPrinters.Count - 1 Step 1
        Dim PrinterName As String = PrinterSettings.InstalledPrinters(i)

        Output.Add(Item:=PrinterName, Key:=PrinterName)
      Next

      Return Output
    End Get
  End Property

  ''' <summary>
  ''' Microsoft.VisualBasic.Collection is one-based, so the copy runs from 1 to Count. With no
  ''' printers installed the combo box is left empty.
  ''' </summary>
  Private Sub LoadOutputDevices()
    Dim xColl As Microsoft.VisualBasic.Collection = Printers

    cboOutputDevices.Items.Clear()

    Dim i As Integer
    For i = 1 To xColl.Count Step 1
      cboOutputDevices.Items.Add(xColl(i))
    Next
  End Sub

  ''' <summary>
  ''' The match depends on the ComboBox comparing items, which are plain strings here, so win_Loaded
  ''' trims the stored name before calling.
  ''' </summary>
  Private Sub SelectOutputDevice(sPrinter As String)
    'Set combobox to show target printer
    cboOutputDevices.SelectedItem = sPrinter
  End Sub


  ''' <summary>
  ''' While suppression is on, this handler does nothing. That matters during LoadOutputDevices,
  ''' where clearing Items can change the selection to Nothing and ToString would then throw.
  ''' Re-selecting the name just stored leaves the selection as it is.
  ''' </summary>
  Private Sub cboOutputDevices_SelectedionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboOutputDevices.SelectionChanged
    If Not PrintHelpers.IsTocEnabled Then
      PrintHelpers.Config.PrintSettings.PrinterName = cboOutputDevices.SelectedItem.ToString()

      SelectOutputDevice(PrintHelpers.Config.PrintSettings.PrinterName)
      Call RebuildPreview()
    End If
  End Sub

#End Region

#Region "Window Open/Close"


  Private Sub win_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    Dim sCatchMessage As String = ""
    Try

      _isPrintingPreview = False

      ' Suppression covers clearing and refilling the list so the SelectionChanged handler never
      ' reads an empty selection.
      PrintHelpers.IsTocEnabled = True
      LoadOutputDevices()
      PrintHelpers.IsTocEnabled = False


      ' The preview control is set up before the printer selection because that selection can
      ' reach RebuildPreview through the change handler.
      Call InitializePreviewControl()

      'Set SelectedOutputDevice from options file
      SelectOutputDevice(Trim(PrintHelpers.Config.PrintSettings.PrinterName))

      Call RebuildPreview()


      expAlternativeLineColor.Focus()

    Catch ex As Exception
      ' sCatchMessage is never assigned, so the handler receives an empty message.
      PrintHelpers.ReportException(ex, sCatchMessage)
    End Try
  End Sub

  ''' <summary>
  ''' Done and Cancel set DialogResult, which closes the window, after their own work. A close by
  ''' the title-bar button leaves it unset, so the options are saved here and DialogResult is True
  ''' on that path as well.
  ''' </summary>
  Private Sub winOptions_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
    If Me.DialogResult.HasValue Then Exit Sub
    Call SaveOptions()

    Me.DialogResult = True
  End Sub

  ''' <summary>
  ''' SaveOptions catches its own exceptions, so Done still returns True even if the save failed.
  ''' </summary>
  Private Sub btnDone_Click(sender As Object, e As RoutedEventArgs)
    Call SaveOptions()
    Me.DialogResult = True
    Me.Close()
  End Sub

  ''' <summary>
  ''' CancelAndDiscardOptions sets DialogResult to False before Close, so the Closing handler sees a
  ''' value and does not save.
  ''' </summary>
  Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
    Call CancelAndDiscardOptions()


    Me.Close()
  End Sub


#End Region

#Region "Options Buttons"


  Private Sub btnSaveAsOptions_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    Call SaveOptionsAs()
    e.Handled = True
  End Sub

  Private Sub btnRestoreOptions_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
    Call RestoreOptions()
    e.Handled = True
  End Sub

  Private Sub SaveOptions()
    Dim sCatchMessage As String = ""
    Try
    PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(13264), EmbeddedStringTable.GetString(19059), "")

    ' Done and Cancel are disabled for the rest of this window's life; the window closes right
    ' after a save by either route.
    btnCancel.IsEnabled = False
    btnDone.IsEnabled = False

    Me.Cursor = Cursors.Wait
    ' The second argument is empty here, while SaveOptionsAs passes the user's chosen path in the
    ' same position.
    Call PrintHelpers.Config.SaveSettingsToFile(EmbeddedStringTable.GetString(25470), "")

    Me.Cursor = Cursors.None
    Catch ex As Exception
      PrintHelpers.ReportException(ex, sCatchMessage)
    End Try
  End Sub

  'Save Options to file
  Private Sub SaveOptionsAs()
    Dim sCatchMessage As String = ""
    Dim sFilename As String = ""
    Try
      PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(13264), EmbeddedStringTable.GetString(19059), "")

      Dim dlgSave As New SaveFileDialog


      With dlgSave
        .Filter = EmbeddedStringTable.GetString(25515)
        ' FilterIndex is one-based, so 2 selects the second pair in the filter string.
        .FilterIndex = 2
        .DefaultExt = EmbeddedStringTable.GetString(25610)
        .CheckPathExists = True
        .FileName = EmbeddedStringTable.GetString(6697)

        ' ShowDialog returns a nullable Boolean. Nothing and False both skip the save, so a file
        ' is written only when the user confirms.
        If .ShowDialog() Then

          sFilename = .FileName

          Call PrintHelpers.Config.SaveSettingsToFile(EmbeddedStringTable.GetString(25617), sFilename)

        End If
      End With

    Catch ex As Exception
      PrintHelpers.ReportException(ex, sCatchMessage)
    End Try


  End Sub


  Private Sub CancelAndDiscardOptions()
    Dim appAssemblyInfo As New AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
    ' The backup path is built from the temp folder, the executing assembly's name and a fixed
    ' suffix, so it is the same on every run of the same assembly.
    Dim sBackupFile As String = Path.Combine(Path.GetTempPath(), appAssemblyInfo.AssemblyName & EmbeddedStringTable.GetString(25666))

    btnCancel.IsEnabled = False
    btnDone.IsEnabled = False

    ' Mouse.OverrideCursor applies to the whole application and is reset to Nothing before the
    ' method returns.
    Mouse.OverrideCursor = Cursors.Wait

    Dim synchronizer As New AttributeSynchronizer
    ' SyncFiles receives the temp backup path first and the details path second. The file step
    ' comes before LoadPrintSettings, so the reload reads what SyncFiles leaves on disk.
    synchronizer.SyncFiles(sBackupFile, PrintHelpers.CreateDetailsPath())
    synchronizer = Nothing

    PrintHelpers.Config.LoadPrintSettings()

    Me.Cursor = Cursors.None
    Mouse.OverrideCursor = Nothing
    ' Setting DialogResult on a modally shown window also closes it.
    Me.DialogResult = False
  End Sub


  Private Sub RestoreOptions()
    Dim w As New LoadOptionsDialog
    Dim bDone As Boolean? = w.ShowDialog

    ' Nothing changes unless the dialog returned True.
    If w.DialogResult.HasValue And w.DialogResult.Value Then
      Call PrintHelpers.Config.LoadPrintSettings()
      ' Suppression is on and every section flag is cleared, so each expander reloads from the
      ' newly loaded settings the next time it opens.
      PrintHelpers.IsTocEnabled = True
      _isLoadingOptions = False
      _suppressSelectionEvents = False
      _isDirty = False
      _isUpdatingUi = False
      _isInitialized = False
      _isPreviewRefreshPending = False
      _isFontChanging = False
      _isColorChanging = False
      _isOutputChanging = False
      _isPageLayoutChanging = False
      _isSortChanging = False
      _isWatermarkChanging = False
      _isHeaderChanging = False
      _isFooterChanging = False
      _isMarginChanging = False
      _isIndexChanging = False
      _isLineNumberChanging = False

      If Not _activeExpander Is Nothing Then
        Dim expLast As Expander = _activeExpander
        Dim key As Object = expLast.Parent
        ' Collapsing and re-expanding each open sibling raises Expanded again, which reloads that
        ' section now instead of on the next opening.
        For Each behavior As Expander In CallByName(key, EmbeddedStringTable.GetString(25438), CallType.Get)
          If (behavior.IsExpanded = True) Then
            behavior.IsExpanded = False
            behavior.IsExpanded = True
          End If
        Next
      End If


      ' The preview is rebuilt once, after all sections are reloaded, and the confirmation message
      ' is shown only on this path.
      PrintHelpers.IsTocEnabled = False

      Call RebuildPreview()

      PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(25675), EmbeddedStringTable.GetString(25684), MsgBoxStyle.Information)


    End If

    w.Close()
    w = Nothing

  End Sub
#End Region

#Region "Options Buttons Properties"

  Friend Property winSolutionExplorer As SolutionExplorerWindow
    Get
      Return _solutionExplorerWindow
    End Get
    Set(value As SolutionExplorerWindow)
      _solutionExplorerWindow = value
    End Set
  End Property
#End Region

#Region "Default Button Clicks"
  ''' <summary>
  ''' The method does nothing while suppression is already on. It sets the controls first with
  ''' suppression on, then copies their values into PrintHelpers.Config.AlternativeLineSettings, so
  ''' the controls and the config hold the same values. The preview is rebuilt once, not once per
  ''' control change.
  ''' </summary>
  Private Sub btnAlternativeLineColorDefault_Click(sender As Object, e As RoutedEventArgs)
    Dim sCatchMessage As String = ""
    If Not PrintHelpers.IsTocEnabled Then
      Try
        PrintHelpers.IsTocEnabled = True


        clrAlternativeLineColor.Color = System.Drawing.Color.LightSlateGray
        txtAlternativeLineColorAlphaBlend.Value = 30D


        PrintHelpers.Config.AlternativeLineSettings.Color = clrAlternativeLineColor.Color
        PrintHelpers.Config.AlternativeLineSettings.AlphaBlend = txtAlternativeLineColorAlphaBlend.Value
        Call RebuildPreview()

        PrintHelpers.IsTocEnabled = False
      Catch ex As Exception
        PrintHelpers.ReportException(ex, sCatchMessage)
      End Try
    End If
  End Sub

#End Region

End Class
End Namespace
