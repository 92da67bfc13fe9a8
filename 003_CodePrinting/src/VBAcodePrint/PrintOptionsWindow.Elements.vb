' Declares the controls, working state and Win32 entry points of the print-options WPF window,
' alongside preview objects from C1.C1Preview and BelveNex.PrintPreview. Every control field is
' declared WithEvents. Any method of this class that names such a field in a Handles clause is
' therefore hooked to that object's events, and reassigning the field moves those handlers to the
' new object. All of these fields belong to the one window instance, so any of its methods can
' read or replace them. The user32 imports give the window direct access to its styles, to mouse
' capture and to window messages.
Imports C1.C1Preview
Imports C1.C1Preview.Export
Imports BelveNex.PrintPreview
Imports VBAcodePrint.Options
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices

Namespace VBAcodePrint
''' <summary>
''' Interaction logic for winOptions.xaml
''' </summary>
Partial Friend Class PrintOptionsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' A fixed name kept as a private constant; being Const, its value is compiled into each place
    ''' that reads it and cannot change at run time.
    ''' </summary>
    Private Const COMPONENT_NAME As String = "winOptions"

#Region "declare ui elements"
    ''' <summary>
    ''' The preview control comes from BelveNex.PrintPreview. Like every WithEvents field here, it
    ''' starts as Nothing, so its events reach handlers only once an object is assigned to it.
    ''' </summary>
    Friend WithEvents S1PrintPreviewControl As BelveNex.PrintPreview.S1PrintPreviewControl

    ''' <summary>
    ''' Typed as the window class itself, so events of the PrintOptionsWindow object assigned here
    ''' can be caught with Handles clauses, the same way as those of any child control; it stays
    ''' Nothing until assigned.
    ''' </summary>
    Friend WithEvents winOptions As PrintOptionsWindow
    Friend WithEvents LayoutRoot As System.Windows.Controls.Grid
    Friend WithEvents ucWindowTitle As ucWindowTitle
    Friend WithEvents btnSaveAs As System.Windows.Controls.Button
    Friend WithEvents btnRestore As System.Windows.Controls.Button
    Friend WithEvents btnDone As System.Windows.Controls.Button
    Friend WithEvents btnCancel As System.Windows.Controls.Button
    Friend WithEvents lblExpanderTitle As System.Windows.Controls.Label
    Friend WithEvents lblOutputDevice As System.Windows.Controls.Label
    Friend WithEvents cboOutputDevices As System.Windows.Controls.ComboBox
    ''' <summary>
    ''' Go by the declared types when changing layout code: spExpanderContainer is a DockPanel,
    ''' svMain is a ScrollViewer and expParent is a Grid, even though the prefixes suggest other
    ''' control types.
    ''' </summary>
    Friend WithEvents spExpanderContainer As System.Windows.Controls.DockPanel
    Friend WithEvents svMain As System.Windows.Controls.ScrollViewer
    Friend WithEvents expParent As System.Windows.Controls.Grid
    ''' <summary>
    ''' Each option group from here on is an Expander followed by the controls it contains;
    ''' _activeExpander below is declared with the same Expander type.
    ''' </summary>
    Friend WithEvents expAlternativeLineColor As System.Windows.Controls.Expander
    Friend WithEvents chkUseAlternativeLineColors As System.Windows.Controls.CheckBox
    Friend WithEvents lblAlternativeLineBackgroundColor As System.Windows.Controls.Label
    ''' <summary>
    ''' Color fields use the type ucWpxColorPicker, while the numeric fields use ucWpfNumericUpDown;
    ''' the two prefixes differ and must be written exactly as declared.
    ''' </summary>
    Friend WithEvents clrAlternativeLineColor As ucWpxColorPicker
    Friend WithEvents lblTransparency As System.Windows.Controls.Label
    ''' <summary>
    ''' ucWpfNumericUpDown is also the type of txtIndentSize, txtLineNumberInterval and the four
    ''' margin fields further down.
    ''' </summary>
    Friend WithEvents txtAlternativeLineColorAlphaBlend As ucWpfNumericUpDown
    Friend WithEvents btnAlternativeLineColorDefault As System.Windows.Controls.Button
    Friend WithEvents expBitmaps As System.Windows.Controls.Expander
    Friend WithEvents chkOutputBitmaps As System.Windows.Controls.CheckBox
    Friend WithEvents lblBitmapsFoldername As System.Windows.Controls.Label
    Friend WithEvents btnBrowseBitmaps As System.Windows.Controls.Button
    Friend WithEvents txtBitmapsFolderName As System.Windows.Controls.TextBox
    Friend WithEvents lblAlignment As System.Windows.Controls.Label
    Friend WithEvents rbtnBitmapsAlignmentLeft As System.Windows.Controls.RadioButton
    Friend WithEvents rbtnBitmapsAlignmentCenter As System.Windows.Controls.RadioButton
    Friend WithEvents rbtnBitmapsAlignmentRight As System.Windows.Controls.RadioButton
    Friend WithEvents expConnectingLines As System.Windows.Controls.Expander
    Friend WithEvents chkDrawConnectingLines As System.Windows.Controls.CheckBox
    Friend WithEvents lblConnectingLinesThickness As System.Windows.Controls.Label
    Friend WithEvents cboConnectingLinesThickness As System.Windows.Controls.ComboBox
    Friend WithEvents lblConnectingLinesColor As System.Windows.Controls.Label
    Friend WithEvents clrConnectingLines As ucWpxColorPicker
    Friend WithEvents expCoversheet As System.Windows.Controls.Expander
    Friend WithEvents ChkOutputCoversheet As System.Windows.Controls.CheckBox
    Friend WithEvents lblCoversheetFilename As System.Windows.Controls.Label
    Friend WithEvents btnBrowseCoversheetFilename As System.Windows.Controls.Button
    Friend WithEvents txtCoversheetFilename As System.Windows.Controls.TextBox
    Friend WithEvents expDividers As System.Windows.Controls.Expander
    Friend WithEvents lblDividerItem As System.Windows.Controls.Label
    Friend WithEvents lstDividerItem As System.Windows.Controls.ListBox
    Friend WithEvents lblDividerKind As System.Windows.Controls.Label
    Friend WithEvents rbtnDividerKindNone As System.Windows.Controls.RadioButton
    Friend WithEvents rbtnDividerKindPageBreak As System.Windows.Controls.RadioButton
    Friend WithEvents rbtnDividerKindDrawLine As System.Windows.Controls.RadioButton
    ''' <summary>
    ''' pnlDividerLine, pnlOutputInColor and pnlOutputLineNumbers are StackPanels. A whole group of
    ''' controls can therefore be hidden through the panel's Visibility or disabled through its
    ''' IsEnabled, because WPF children inherit the disabled state and collapse with their parent.
    ''' </summary>
    Friend WithEvents pnlDividerLine As System.Windows.Controls.StackPanel
    Friend WithEvents lblDivideLineThickeness As System.Windows.Controls.Label
    Friend WithEvents cboDividerLineThickness As System.Windows.Controls.ComboBox
    Friend WithEvents lblDividerLineColor As System.Windows.Controls.Label
    Friend WithEvents clrDividerLineColor As ucWpxColorPicker
    Friend WithEvents expFontsAndColors As System.Windows.Controls.Expander
    Friend WithEvents lblDisplayItems As System.Windows.Controls.Label
    Friend WithEvents lstDisplayItems As System.Windows.Controls.ListBox
    Friend WithEvents lblFontName As System.Windows.Controls.Label
    Friend WithEvents cboFontNames As System.Windows.Controls.ComboBox
    Friend WithEvents lblFontSize As System.Windows.Controls.Label
    Friend WithEvents cboFontSizes As System.Windows.Controls.ComboBox
    Friend WithEvents chkFontBold As System.Windows.Controls.CheckBox
    Friend WithEvents chkOutputInColor As System.Windows.Controls.CheckBox
    Friend WithEvents pnlOutputInColor As System.Windows.Controls.StackPanel
    Friend WithEvents lblFontForeground As System.Windows.Controls.Label
    Friend WithEvents clrFontForeground As ucWpxColorPicker
    Friend WithEvents lblFontBackground As System.Windows.Controls.Label
    Friend WithEvents clrFontBackground As ucWpxColorPicker
    Friend WithEvents expGeneral As System.Windows.Controls.Expander
    Friend WithEvents chkKeepProcedureCodeLinesTogether As System.Windows.Controls.CheckBox
    Friend WithEvents expIndenting As System.Windows.Controls.Expander
    Friend WithEvents chkIndent As System.Windows.Controls.CheckBox
    Friend WithEvents lblIndentSize As System.Windows.Controls.Label
    Friend WithEvents txtIndentSize As ucWpfNumericUpDown
    Friend WithEvents expIndex As System.Windows.Controls.Expander
    Friend WithEvents chkOutputIndex As System.Windows.Controls.CheckBox
    Friend WithEvents rbtnIndexEndofComponent As System.Windows.Controls.RadioButton
    Friend WithEvents rbtnIndexEndofProject As System.Windows.Controls.RadioButton
    Friend WithEvents rbtnIndexEndofOutput As System.Windows.Controls.RadioButton
    Friend WithEvents expLineNumbers As System.Windows.Controls.Expander
    Friend WithEvents chkOutputLineNumbers As System.Windows.Controls.CheckBox
    Friend WithEvents pnlOutputLineNumbers As System.Windows.Controls.StackPanel
    Friend WithEvents txtLineNumberInterval As ucWpfNumericUpDown
    Friend WithEvents lblLineNumberInterval As System.Windows.Controls.Label
    Friend WithEvents grpResetLineNumber As System.Windows.Controls.GroupBox
    Friend WithEvents rbtnLineNumbersResetNever As System.Windows.Controls.RadioButton
    Friend WithEvents rbtnLineNumbersResetStartOfProcedure As System.Windows.Controls.RadioButton
    Friend WithEvents rbtnLineNumbersResetStartOfComponent As System.Windows.Controls.RadioButton
    Friend WithEvents chkSourceCodeHasLineNumbers As System.Windows.Controls.CheckBox
    Friend WithEvents expPageHeaderFooter As System.Windows.Controls.Expander
    Friend WithEvents grpHeader As System.Windows.Controls.GroupBox
    Friend WithEvents lblHeaderLeft As System.Windows.Controls.Label
    Friend WithEvents cboHeaderLeft As System.Windows.Controls.ComboBox
    Friend WithEvents lblHeaderCenter As System.Windows.Controls.Label
    Friend WithEvents cboHeaderCenter As System.Windows.Controls.ComboBox
    Friend WithEvents lblHeaderRight As System.Windows.Controls.Label
    Friend WithEvents cboHeaderRight As System.Windows.Controls.ComboBox
    Friend WithEvents grpFooter As System.Windows.Controls.GroupBox
    Friend WithEvents lblFooterLeft As System.Windows.Controls.Label
    Friend WithEvents cboFooterLeft As System.Windows.Controls.ComboBox
    Friend WithEvents lblFooterCenter As System.Windows.Controls.Label
    Friend WithEvents cboFooterCenter As System.Windows.Controls.ComboBox
    Friend WithEvents lblFooterRight As System.Windows.Controls.Label
    Friend WithEvents cboFooterRight As System.Windows.Controls.ComboBox
    Friend WithEvents expPageLayout As System.Windows.Controls.Expander
    Friend WithEvents lblPaperSize As System.Windows.Controls.Label
    Friend WithEvents cboPaperSizes As System.Windows.Controls.ComboBox
    Friend WithEvents lblOrientation As System.Windows.Controls.Label
    Friend WithEvents rbtnPageOrientationPortrait As System.Windows.Controls.RadioButton
    Friend WithEvents rbtnPageOrientationLandscape As System.Windows.Controls.RadioButton
    Friend WithEvents lblMargins As System.Windows.Controls.Label
    Friend WithEvents txtMarginLeft As ucWpfNumericUpDown
    Friend WithEvents txtMarginRight As ucWpfNumericUpDown
    Friend WithEvents txtMarginTop As ucWpfNumericUpDown
    Friend WithEvents txtMarginBottom As ucWpfNumericUpDown
    Friend WithEvents lblUnits As System.Windows.Controls.Label
    Friend WithEvents cboMarginUnits As System.Windows.Controls.ComboBox
    Friend WithEvents expSort As System.Windows.Controls.Expander
    Friend WithEvents lblComponentTypestHeader As System.Windows.Controls.Label
    Friend WithEvents lstComponentTypes As System.Windows.Controls.ListBox
    Friend WithEvents btnComponentMoveUp As System.Windows.Controls.Button
    Friend WithEvents btnComponentMoveDown As System.Windows.Controls.Button
    Friend WithEvents chkSortComponentsByName As System.Windows.Controls.CheckBox
    Friend WithEvents chkSortMembersByName As System.Windows.Controls.CheckBox
    Friend WithEvents expTOC As System.Windows.Controls.Expander
    Friend WithEvents chkOutputTOC As System.Windows.Controls.CheckBox
    Friend WithEvents chkTocIncludeMethods As System.Windows.Controls.CheckBox
    Friend WithEvents chkTocIncludeProperties As System.Windows.Controls.CheckBox
    Friend WithEvents chkTOCSortMethodsAndProperties As System.Windows.Controls.CheckBox
    Friend WithEvents expWatermark As System.Windows.Controls.Expander
    Friend WithEvents chkOutputWatermark As System.Windows.Controls.CheckBox
    Friend WithEvents lblWatermarkFilename As System.Windows.Controls.Label
    Friend WithEvents btnBrowseWatermarkFilename As System.Windows.Controls.Button
    Friend WithEvents txtWatermarkFilename As System.Windows.Controls.TextBox
    Friend WithEvents grdPrintPreview As System.Windows.Controls.Grid
#End Region

#Region "Declare variables"
    ''' <summary>
    ''' Holds one Expander reference, or Nothing until one is assigned.
    ''' </summary>
    Private _activeExpander As System.Windows.Controls.Expander
    ''' <summary>
    ''' This is the non-generic SortedList. Entries stay ordered by key, and keys must be unique and
    ''' non-null: adding a duplicate key throws ArgumentException. Values come back as Object and
    ''' need a cast.
    ''' </summary>
    Private _sortedItems As System.Collections.SortedList
    ''' <summary>
    ''' These Boolean flags all start as False, while _currentFolder starts as Nothing, so any code
    ''' that reads the folder must allow for Nothing before the first assignment.
    ''' </summary>
    Private _isPrintingPreview As Boolean
    Private _currentFolder As String
    Private _hasChanges As Boolean
    Private _isRefreshing As Boolean

    ''' <summary>
    ''' ComponentOne preview Style objects; all three Style fields are Nothing until they are
    ''' created.
    ''' </summary>
    Private _previewStyle As C1.C1Preview.Style
    ''' <summary>
    ''' These S1 document, render and print objects are held in fields, so they live as long as the
    ''' window does.
    ''' </summary>
    Private _multiDocument As S1MultiDocument
    Private _renderSource As S1RenderSourceCode
    Private _printDocument As S1PrintDocument
    Private _headerStyle As C1.C1Preview.Style
    Private _footerStyle As C1.C1Preview.Style

    ''' <summary>
    ''' Despite its name, this field holds a CodePrinting.CodePrintJob.
    ''' </summary>
    Private _printSettings As CodePrinting.CodePrintJob
    Private _renderArea As S1RenderArea
    Private _isPreviewLoaded As Boolean
#End Region

    ''' <summary>
    ''' Win32 message code for a left-button press in a window's non-client area.
    ''' </summary>
    Private Const WM_NCLBUTTONDOWN As Integer = 161 '&HA1
    ''' <summary>
    ''' Hit-test value for the title bar. Passed as wParam with WM_NCLBUTTONDOWN, it makes Windows
    ''' treat the press as a click on the caption and start its own window-move loop. This is the
    ''' usual way to drag a window that has no system title bar.
    ''' </summary>
    Private Const HT_CAPTION As Integer = 2
    ''' <summary>
    ''' Declared Friend Shared, so code anywhere in the assembly can call it without an instance.
    ''' SendMessage is synchronous: it returns only after the target window procedure has processed
    ''' the message.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Friend Shared Function SendMessage(hwnd As IntPtr, msg As Integer, wparam As Integer, lparam As Integer) As Integer
    End Function
    ''' <summary>
    ''' Reads a 32-bit value stored for the window at index nIndex, such as its style or extended
    ''' style. A WPF Window has no window handle until its source has been created, so calls need a
    ''' handle obtained after that point.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Private Shared Function GetWindowLong(hwnd As IntPtr, nIndex As Integer) As Integer
    End Function
    ''' <summary>
    ''' Writes the value at nIndex and returns the previous one, or zero on failure. The usual
    ''' pattern reads the current style with GetWindowLong, changes only the needed bits, then
    ''' writes it back so the other bits survive. Both functions are Private and usable only inside
    ''' this class.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetWindowLong")>
    Private Shared Function SetWindowLong(hwnd As IntPtr, nIndex As Integer, dw As Integer) As Integer
    End Function

    ''' <summary>
    ''' Releases the mouse capture held by a window of the calling thread. It has to run before
    ''' WM_NCLBUTTONDOWN is sent with HT_CAPTION, because while capture is held the mouse input
    ''' keeps going to the capturing window instead of the system move loop.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="ReleaseCapture")>
    Friend Shared Function ReleaseCapture() As Boolean
    End Function

End Class
End Namespace
