Imports System.Windows.Markup
Imports BelveNex.Utilities
Imports BelveNex.Utilities.FileIO
Imports BelveNex.PrintPreview
Imports C1.C1Preview
Imports System.ComponentModel
Imports VB = Microsoft.VisualBasic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace VBAcodePrint


#Region " Options "
Partial Friend Class PrintOptionsWindow
    Inherits Window

#Region " Private "
#End Region

#Region " Layout "
    Public Sub InitializeComponent()
        winOptions = Me
        Name = "winOptions"

        LayoutRoot = New Grid() With {.Name = "LayoutRoot"}
        LayoutRoot.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        LayoutRoot.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        LayoutRoot.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        LayoutRoot.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(380)})
        LayoutRoot.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        ' Title bar
        ucWindowTitle = New ucWindowTitle() With {.Name = "ucWindowTitle"}
        Grid.SetRow(ucWindowTitle, 0)
        Grid.SetColumnSpan(ucWindowTitle, 2)
        LayoutRoot.Children.Add(ucWindowTitle)

        ' Buttons
        btnSaveAs = New Button() With {.Name = "btnSaveAs", .Content = "Save As...", .Margin = New Thickness(4), .MinWidth = 75}
        AddHandler btnSaveAs.Click, AddressOf btnSaveAsOptions_Click
        btnRestore = New Button() With {.Name = "btnRestore", .Content = "Restore...", .Margin = New Thickness(4), .MinWidth = 75}
        AddHandler btnRestore.Click, AddressOf btnRestoreOptions_Click
        btnDone = New Button() With {.Name = "btnDone", .Content = "Done", .Margin = New Thickness(4), .MinWidth = 75}
        AddHandler btnDone.Click, AddressOf btnDone_Click
        btnCancel = New Button() With {.Name = "btnCancel", .Content = "Cancel", .Margin = New Thickness(4), .MinWidth = 75}
        AddHandler btnCancel.Click, AddressOf btnCancel_Click
        Dim pnlButtons As StackPanel = NewRow(btnSaveAs, btnRestore, btnDone, btnCancel)
        pnlButtons.HorizontalAlignment = HorizontalAlignment.Right
        Grid.SetRow(pnlButtons, 2)
        Grid.SetColumnSpan(pnlButtons, 2)
        LayoutRoot.Children.Add(pnlButtons)

        ' Options column
        lblExpanderTitle = New Label() With {.Name = "lblExpanderTitle", .FontWeight = FontWeights.Bold}
        lblOutputDevice = New Label() With {.Name = "lblOutputDevice", .Content = "Output device:"}
        cboOutputDevices = New ComboBox() With {.Name = "cboOutputDevices", .MinWidth = 200}
        Dim pnlOutputDevice As StackPanel = NewRow(lblOutputDevice, cboOutputDevices)

        spExpanderContainer = New DockPanel() With {.Name = "spExpanderContainer"}
        DockPanel.SetDock(lblExpanderTitle, Dock.Top)
        spExpanderContainer.Children.Add(lblExpanderTitle)
        DockPanel.SetDock(pnlOutputDevice, Dock.Top)
        spExpanderContainer.Children.Add(pnlOutputDevice)

        svMain = New ScrollViewer() With {.Name = "svMain", .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        expParent = New Grid() With {.Name = "expParent"}
        svMain.Content = expParent
        spExpanderContainer.Children.Add(svMain)
        Grid.SetRow(spExpanderContainer, 1)
        Grid.SetColumn(spExpanderContainer, 0)
        LayoutRoot.Children.Add(spExpanderContainer)

        ' Alternative line color
        expAlternativeLineColor = NewExpander("expAlternativeLineColor", "Alternative Line Color")
        chkUseAlternativeLineColors = New CheckBox() With {.Name = "chkUseAlternativeLineColors", .Content = "Use alternative line colors"}
        lblAlternativeLineBackgroundColor = New Label() With {.Name = "lblAlternativeLineBackgroundColor", .Content = "Background color:"}
        clrAlternativeLineColor = New ucWpxColorPicker() With {.Name = "clrAlternativeLineColor"}
        lblTransparency = New Label() With {.Name = "lblTransparency", .Content = "Transparency:"}
        txtAlternativeLineColorAlphaBlend = New ucWpfNumericUpDown() With {.Name = "txtAlternativeLineColorAlphaBlend"}
        btnAlternativeLineColorDefault = New Button() With {.Name = "btnAlternativeLineColorDefault", .Content = "Default"}
        expAlternativeLineColor.Content = NewStack(chkUseAlternativeLineColors, lblAlternativeLineBackgroundColor, clrAlternativeLineColor, lblTransparency, txtAlternativeLineColorAlphaBlend, btnAlternativeLineColorDefault)
        AddExpander(expAlternativeLineColor)

        ' Bitmaps
        expBitmaps = NewExpander("expBitmaps", "Bitmaps")
        chkOutputBitmaps = New CheckBox() With {.Name = "chkOutputBitmaps", .Content = "Output bitmaps"}
        lblBitmapsFoldername = New Label() With {.Name = "lblBitmapsFoldername", .Content = "Folder:"}
        btnBrowseBitmaps = New Button() With {.Name = "btnBrowseBitmaps", .Content = "..."}
        txtBitmapsFolderName = New TextBox() With {.Name = "txtBitmapsFolderName"}
        lblAlignment = New Label() With {.Name = "lblAlignment", .Content = "Alignment:"}
        rbtnBitmapsAlignmentLeft = New RadioButton() With {.Name = "rbtnBitmapsAlignmentLeft", .Content = "Left"}
        rbtnBitmapsAlignmentCenter = New RadioButton() With {.Name = "rbtnBitmapsAlignmentCenter", .Content = "Center"}
        rbtnBitmapsAlignmentRight = New RadioButton() With {.Name = "rbtnBitmapsAlignmentRight", .Content = "Right"}
        expBitmaps.Content = NewStack(chkOutputBitmaps, NewRow(lblBitmapsFoldername, btnBrowseBitmaps), txtBitmapsFolderName, lblAlignment, NewRow(rbtnBitmapsAlignmentLeft, rbtnBitmapsAlignmentCenter, rbtnBitmapsAlignmentRight))
        AddExpander(expBitmaps)

        ' Connecting lines
        expConnectingLines = NewExpander("expConnectingLines", "Connecting Lines")
        chkDrawConnectingLines = New CheckBox() With {.Name = "chkDrawConnectingLines", .Content = "Draw connecting lines"}
        lblConnectingLinesThickness = New Label() With {.Name = "lblConnectingLinesThickness", .Content = "Thickness:"}
        cboConnectingLinesThickness = New ComboBox() With {.Name = "cboConnectingLinesThickness"}
        lblConnectingLinesColor = New Label() With {.Name = "lblConnectingLinesColor", .Content = "Color:"}
        clrConnectingLines = New ucWpxColorPicker() With {.Name = "clrConnectingLines"}
        expConnectingLines.Content = NewStack(chkDrawConnectingLines, lblConnectingLinesThickness, cboConnectingLinesThickness, lblConnectingLinesColor, clrConnectingLines)
        AddExpander(expConnectingLines)

        ' Coversheet
        expCoversheet = NewExpander("expCoversheet", "Coversheet")
        ChkOutputCoversheet = New CheckBox() With {.Name = "ChkOutputCoversheet", .Content = "Output coversheet"}
        lblCoversheetFilename = New Label() With {.Name = "lblCoversheetFilename", .Content = "File name:"}
        btnBrowseCoversheetFilename = New Button() With {.Name = "btnBrowseCoversheetFilename", .Content = "..."}
        txtCoversheetFilename = New TextBox() With {.Name = "txtCoversheetFilename"}
        expCoversheet.Content = NewStack(ChkOutputCoversheet, NewRow(lblCoversheetFilename, btnBrowseCoversheetFilename), txtCoversheetFilename)
        AddExpander(expCoversheet)

        ' Dividers
        expDividers = NewExpander("expDividers", "Dividers")
        lblDividerItem = New Label() With {.Name = "lblDividerItem", .Content = "Item:"}
        lstDividerItem = New ListBox() With {.Name = "lstDividerItem"}
        lblDividerKind = New Label() With {.Name = "lblDividerKind", .Content = "Kind:"}
        rbtnDividerKindNone = New RadioButton() With {.Name = "rbtnDividerKindNone", .Content = "None"}
        rbtnDividerKindPageBreak = New RadioButton() With {.Name = "rbtnDividerKindPageBreak", .Content = "Page break"}
        rbtnDividerKindDrawLine = New RadioButton() With {.Name = "rbtnDividerKindDrawLine", .Content = "Draw line"}
        pnlDividerLine = New StackPanel() With {.Name = "pnlDividerLine"}
        lblDivideLineThickeness = New Label() With {.Name = "lblDivideLineThickeness", .Content = "Thickness:"}
        cboDividerLineThickness = New ComboBox() With {.Name = "cboDividerLineThickness"}
        lblDividerLineColor = New Label() With {.Name = "lblDividerLineColor", .Content = "Color:"}
        clrDividerLineColor = New ucWpxColorPicker() With {.Name = "clrDividerLineColor"}
        FillStack(pnlDividerLine, lblDivideLineThickeness, cboDividerLineThickness, lblDividerLineColor, clrDividerLineColor)
        expDividers.Content = NewStack(lblDividerItem, lstDividerItem, lblDividerKind, NewRow(rbtnDividerKindNone, rbtnDividerKindPageBreak, rbtnDividerKindDrawLine), pnlDividerLine)
        AddExpander(expDividers)

        ' Fonts and colors
        expFontsAndColors = NewExpander("expFontsAndColors", "Fonts and Colors")
        lblDisplayItems = New Label() With {.Name = "lblDisplayItems", .Content = "Display items:"}
        lstDisplayItems = New ListBox() With {.Name = "lstDisplayItems"}
        lblFontName = New Label() With {.Name = "lblFontName", .Content = "Font:"}
        cboFontNames = New ComboBox() With {.Name = "cboFontNames"}
        lblFontSize = New Label() With {.Name = "lblFontSize", .Content = "Size:"}
        cboFontSizes = New ComboBox() With {.Name = "cboFontSizes"}
        chkFontBold = New CheckBox() With {.Name = "chkFontBold", .Content = "Bold"}
        chkOutputInColor = New CheckBox() With {.Name = "chkOutputInColor", .Content = "Output in color"}
        pnlOutputInColor = New StackPanel() With {.Name = "pnlOutputInColor"}
        lblFontForeground = New Label() With {.Name = "lblFontForeground", .Content = "Foreground:"}
        clrFontForeground = New ucWpxColorPicker() With {.Name = "clrFontForeground"}
        lblFontBackground = New Label() With {.Name = "lblFontBackground", .Content = "Background:"}
        clrFontBackground = New ucWpxColorPicker() With {.Name = "clrFontBackground"}
        FillStack(pnlOutputInColor, lblFontForeground, clrFontForeground, lblFontBackground, clrFontBackground)
        expFontsAndColors.Content = NewStack(lblDisplayItems, lstDisplayItems, lblFontName, cboFontNames, lblFontSize, cboFontSizes, chkFontBold, chkOutputInColor, pnlOutputInColor)
        AddExpander(expFontsAndColors)

        ' General
        expGeneral = NewExpander("expGeneral", "General")
        chkKeepProcedureCodeLinesTogether = New CheckBox() With {.Name = "chkKeepProcedureCodeLinesTogether", .Content = "Keep procedure code lines together"}
        expGeneral.Content = NewStack(chkKeepProcedureCodeLinesTogether)
        AddExpander(expGeneral)

        ' Indenting
        expIndenting = NewExpander("expIndenting", "Indenting")
        chkIndent = New CheckBox() With {.Name = "chkIndent", .Content = "Indent"}
        lblIndentSize = New Label() With {.Name = "lblIndentSize", .Content = "Indent size:"}
        txtIndentSize = New ucWpfNumericUpDown() With {.Name = "txtIndentSize"}
        expIndenting.Content = NewStack(chkIndent, lblIndentSize, txtIndentSize)
        AddExpander(expIndenting)

        ' Index
        expIndex = NewExpander("expIndex", "Index")
        chkOutputIndex = New CheckBox() With {.Name = "chkOutputIndex", .Content = "Output index"}
        rbtnIndexEndofComponent = New RadioButton() With {.Name = "rbtnIndexEndofComponent", .Content = "At end of component"}
        rbtnIndexEndofProject = New RadioButton() With {.Name = "rbtnIndexEndofProject", .Content = "At end of project"}
        rbtnIndexEndofOutput = New RadioButton() With {.Name = "rbtnIndexEndofOutput", .Content = "At end of output"}
        expIndex.Content = NewStack(chkOutputIndex, NewStack(rbtnIndexEndofComponent, rbtnIndexEndofProject, rbtnIndexEndofOutput))
        AddExpander(expIndex)

        ' Line numbers
        expLineNumbers = NewExpander("expLineNumbers", "Line Numbers")
        chkOutputLineNumbers = New CheckBox() With {.Name = "chkOutputLineNumbers", .Content = "Output line numbers"}
        pnlOutputLineNumbers = New StackPanel() With {.Name = "pnlOutputLineNumbers"}
        txtLineNumberInterval = New ucWpfNumericUpDown() With {.Name = "txtLineNumberInterval"}
        lblLineNumberInterval = New Label() With {.Name = "lblLineNumberInterval", .Content = "Interval"}
        grpResetLineNumber = New GroupBox() With {.Name = "grpResetLineNumber", .Header = "Reset line number"}
        rbtnLineNumbersResetNever = New RadioButton() With {.Name = "rbtnLineNumbersResetNever", .Content = "Never"}
        rbtnLineNumbersResetStartOfProcedure = New RadioButton() With {.Name = "rbtnLineNumbersResetStartOfProcedure", .Content = "At start of procedure"}
        rbtnLineNumbersResetStartOfComponent = New RadioButton() With {.Name = "rbtnLineNumbersResetStartOfComponent", .Content = "At start of component"}
        grpResetLineNumber.Content = NewStack(rbtnLineNumbersResetNever, rbtnLineNumbersResetStartOfProcedure, rbtnLineNumbersResetStartOfComponent)
        chkSourceCodeHasLineNumbers = New CheckBox() With {.Name = "chkSourceCodeHasLineNumbers", .Content = "Source code has line numbers"}
        FillStack(pnlOutputLineNumbers, NewRow(txtLineNumberInterval, lblLineNumberInterval), grpResetLineNumber, chkSourceCodeHasLineNumbers)
        expLineNumbers.Content = NewStack(chkOutputLineNumbers, pnlOutputLineNumbers)
        AddExpander(expLineNumbers)

        ' Page header and footer
        expPageHeaderFooter = NewExpander("expPageHeaderFooter", "Page Header and Footer")
        grpHeader = New GroupBox() With {.Name = "grpHeader", .Header = "Header"}
        lblHeaderLeft = New Label() With {.Name = "lblHeaderLeft", .Content = "Left:"}
        cboHeaderLeft = New ComboBox() With {.Name = "cboHeaderLeft"}
        lblHeaderCenter = New Label() With {.Name = "lblHeaderCenter", .Content = "Center:"}
        cboHeaderCenter = New ComboBox() With {.Name = "cboHeaderCenter"}
        lblHeaderRight = New Label() With {.Name = "lblHeaderRight", .Content = "Right:"}
        cboHeaderRight = New ComboBox() With {.Name = "cboHeaderRight"}
        grpHeader.Content = NewStack(lblHeaderLeft, cboHeaderLeft, lblHeaderCenter, cboHeaderCenter, lblHeaderRight, cboHeaderRight)
        grpFooter = New GroupBox() With {.Name = "grpFooter", .Header = "Footer"}
        lblFooterLeft = New Label() With {.Name = "lblFooterLeft", .Content = "Left:"}
        cboFooterLeft = New ComboBox() With {.Name = "cboFooterLeft"}
        lblFooterCenter = New Label() With {.Name = "lblFooterCenter", .Content = "Center:"}
        cboFooterCenter = New ComboBox() With {.Name = "cboFooterCenter"}
        lblFooterRight = New Label() With {.Name = "lblFooterRight", .Content = "Right:"}
        cboFooterRight = New ComboBox() With {.Name = "cboFooterRight"}
        grpFooter.Content = NewStack(lblFooterLeft, cboFooterLeft, lblFooterCenter, cboFooterCenter, lblFooterRight, cboFooterRight)
        expPageHeaderFooter.Content = NewStack(grpHeader, grpFooter)
        AddExpander(expPageHeaderFooter)

        ' Page layout
        expPageLayout = NewExpander("expPageLayout", "Page Layout")
        lblPaperSize = New Label() With {.Name = "lblPaperSize", .Content = "Paper size:"}
        cboPaperSizes = New ComboBox() With {.Name = "cboPaperSizes"}
        lblOrientation = New Label() With {.Name = "lblOrientation", .Content = "Orientation:"}
        rbtnPageOrientationPortrait = New RadioButton() With {.Name = "rbtnPageOrientationPortrait", .Content = "Portrait"}
        rbtnPageOrientationLandscape = New RadioButton() With {.Name = "rbtnPageOrientationLandscape", .Content = "Landscape"}
        lblMargins = New Label() With {.Name = "lblMargins", .Content = "Margins (left, right, top, bottom):"}
        txtMarginLeft = New ucWpfNumericUpDown() With {.Name = "txtMarginLeft"}
        txtMarginRight = New ucWpfNumericUpDown() With {.Name = "txtMarginRight"}
        txtMarginTop = New ucWpfNumericUpDown() With {.Name = "txtMarginTop"}
        txtMarginBottom = New ucWpfNumericUpDown() With {.Name = "txtMarginBottom"}
        lblUnits = New Label() With {.Name = "lblUnits", .Content = "Units:"}
        cboMarginUnits = New ComboBox() With {.Name = "cboMarginUnits"}
        expPageLayout.Content = NewStack(lblPaperSize, cboPaperSizes, lblOrientation, NewRow(rbtnPageOrientationPortrait, rbtnPageOrientationLandscape), lblMargins, NewRow(txtMarginLeft, txtMarginRight, txtMarginTop, txtMarginBottom), lblUnits, cboMarginUnits)
        AddExpander(expPageLayout)

        ' Sort
        expSort = NewExpander("expSort", "Sort")
        lblComponentTypestHeader = New Label() With {.Name = "lblComponentTypestHeader", .Content = "Component types:"}
        lstComponentTypes = New ListBox() With {.Name = "lstComponentTypes"}
        btnComponentMoveUp = New Button() With {.Name = "btnComponentMoveUp", .Content = "Move up"}
        btnComponentMoveDown = New Button() With {.Name = "btnComponentMoveDown", .Content = "Move down"}
        chkSortComponentsByName = New CheckBox() With {.Name = "chkSortComponentsByName", .Content = "Sort components by name"}
        chkSortMembersByName = New CheckBox() With {.Name = "chkSortMembersByName", .Content = "Sort members by name"}
        expSort.Content = NewStack(lblComponentTypestHeader, lstComponentTypes, NewRow(btnComponentMoveUp, btnComponentMoveDown), chkSortComponentsByName, chkSortMembersByName)
        AddExpander(expSort)

        ' Table of contents
        expTOC = NewExpander("expTOC", "Table of Contents")
        chkOutputTOC = New CheckBox() With {.Name = "chkOutputTOC", .Content = "Output table of contents"}
        chkTocIncludeMethods = New CheckBox() With {.Name = "chkTocIncludeMethods", .Content = "Include methods"}
        chkTocIncludeProperties = New CheckBox() With {.Name = "chkTocIncludeProperties", .Content = "Include properties"}
        chkTOCSortMethodsAndProperties = New CheckBox() With {.Name = "chkTOCSortMethodsAndProperties", .Content = "Sort methods and properties"}
        expTOC.Content = NewStack(chkOutputTOC, chkTocIncludeMethods, chkTocIncludeProperties, chkTOCSortMethodsAndProperties)
        AddExpander(expTOC)

        ' Watermark
        expWatermark = NewExpander("expWatermark", "Watermark")
        chkOutputWatermark = New CheckBox() With {.Name = "chkOutputWatermark", .Content = "Output watermark"}
        lblWatermarkFilename = New Label() With {.Name = "lblWatermarkFilename", .Content = "File name:"}
        btnBrowseWatermarkFilename = New Button() With {.Name = "btnBrowseWatermarkFilename", .Content = "..."}
        txtWatermarkFilename = New TextBox() With {.Name = "txtWatermarkFilename"}
        expWatermark.Content = NewStack(chkOutputWatermark, NewRow(lblWatermarkFilename, btnBrowseWatermarkFilename), txtWatermarkFilename)
        AddExpander(expWatermark)

        ' Print preview
        grdPrintPreview = New Grid() With {.Name = "grdPrintPreview"}
        Grid.SetRow(grdPrintPreview, 1)
        Grid.SetColumn(grdPrintPreview, 1)
        LayoutRoot.Children.Add(grdPrintPreview)

        Me.Content = LayoutRoot
    End Sub

    ''' <summary>
    ''' All expanders must be created here so each one shares the same Collapsed and Expanded
    ''' handlers. Each is named after the field that holds it.
    ''' </summary>
    Private Function NewExpander(name As String, header As String) As Expander
        Dim exp As New Expander() With {.Name = name, .Header = header}
        AddHandler exp.Collapsed, AddressOf Expander_Collapsed
        AddHandler exp.Expanded, AddressOf Expander_Expanded
        Return exp
    End Function

    ''' <summary>
    ''' The row is added before SetRow, so Count - 1 is the new row's index. For example, after
    ''' three calls the third expander sits in row 2. The call order therefore sets the
    ''' top-to-bottom order of the sections. Auto height lets a collapsed expander shrink its row.
    ''' </summary>
    Private Sub AddExpander(exp As Expander)
        ' The row must exist before SetRow; otherwise Count - 1 would name the previous section's
        ' row and two expanders would overlap. With two rows present, the add makes Count 3, so
        ' the new expander goes to row 2.
        expParent.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Grid.SetRow(exp, expParent.RowDefinitions.Count - 1)
        ' The order of Children does not decide placement; the row index set above does.
        expParent.Children.Add(exp)
    End Sub

    ''' <summary>
    ''' Items are added in argument order, and the same panel is returned so calls can be nested. An
    ''' empty list leaves the panel unchanged. A WPF element can have only one parent, so passing an
    ''' element that is already in another panel throws.
    ''' </summary>
    Private Shared Function FillStack(panel As StackPanel, ParamArray items() As UIElement) As StackPanel
        ' In a vertical stack the first argument appears at the top, so NewStack(chkIndent,
        ' lblIndentSize) puts the checkbox above the label.
        For Each item As UIElement In items
            panel.Children.Add(item)
        Next
        ' NewStack and NewRow pass this value straight back; InitializeComponent ignores it when
        ' it fills its field-held panels.
        Return panel
    End Function

    ''' <summary>
    ''' The orientation is left at the StackPanel default of vertical. The 4-unit margin spaces each
    ''' section's contents from its border.
    ''' </summary>
    Private Shared Function NewStack(ParamArray items() As UIElement) As StackPanel
        ' Field-held panels such as pnlOutputInColor are not built here; they are created directly
        ' and passed to FillStack, so this 4-unit margin does not apply to them.
        Return FillStack(New StackPanel() With {.Margin = New Thickness(4)}, items)
    End Function

    ''' <summary>
    ''' A horizontal row with no margin, meant to be nested inside a NewStack that already supplies
    ''' spacing.
    ''' </summary>
    Private Shared Function NewRow(ParamArray items() As UIElement) As StackPanel
        ' Used for the button bar, label-and-browse pairs and radio button groups; in the button
        ' bar the gaps come from each button's own 4-unit margin.
        Return FillStack(New StackPanel() With {.Orientation = System.Windows.Controls.Orientation.Horizontal}, items)
    End Function
#End Region

End Class
#End Region


End Namespace
