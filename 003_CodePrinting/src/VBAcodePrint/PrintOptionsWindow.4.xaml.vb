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

        LayoutRoot = New Grid()
        LayoutRoot.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        LayoutRoot.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        LayoutRoot.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        LayoutRoot.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(380)})
        LayoutRoot.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        ' Title bar
        ucWindowTitle = New ucWindowTitle()
        Grid.SetRow(ucWindowTitle, 0)
        Grid.SetColumnSpan(ucWindowTitle, 2)
        LayoutRoot.Children.Add(ucWindowTitle)

        ' Buttons
        btnSaveAs = New Button() With {.Content = "Save As...", .Margin = New Thickness(4), .MinWidth = 75}
        AddHandler btnSaveAs.Click, AddressOf btnSaveAsOptions_Click
        btnRestore = New Button() With {.Content = "Restore...", .Margin = New Thickness(4), .MinWidth = 75}
        AddHandler btnRestore.Click, AddressOf btnRestoreOptions_Click
        btnDone = New Button() With {.Content = "Done", .Margin = New Thickness(4), .MinWidth = 75}
        AddHandler btnDone.Click, AddressOf btnDone_Click
        btnCancel = New Button() With {.Content = "Cancel", .Margin = New Thickness(4), .MinWidth = 75}
        AddHandler btnCancel.Click, AddressOf btnCancel_Click
        Dim pnlButtons As StackPanel = NewRow(btnSaveAs, btnRestore, btnDone, btnCancel)
        pnlButtons.HorizontalAlignment = HorizontalAlignment.Right
        Grid.SetRow(pnlButtons, 2)
        Grid.SetColumnSpan(pnlButtons, 2)
        LayoutRoot.Children.Add(pnlButtons)

        ' Options column
        lblExpanderTitle = New Label() With {.FontWeight = FontWeights.Bold}
        lblOutputDevice = New Label() With {.Content = "Output device:"}
        cboOutputDevices = New ComboBox() With {.MinWidth = 200}
        Dim pnlOutputDevice As StackPanel = NewRow(lblOutputDevice, cboOutputDevices)

        spExpanderContainer = New DockPanel()
        DockPanel.SetDock(lblExpanderTitle, Dock.Top)
        spExpanderContainer.Children.Add(lblExpanderTitle)
        DockPanel.SetDock(pnlOutputDevice, Dock.Top)
        spExpanderContainer.Children.Add(pnlOutputDevice)

        svMain = New ScrollViewer() With {.VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        expParent = New Grid()
        svMain.Content = expParent
        spExpanderContainer.Children.Add(svMain)
        Grid.SetRow(spExpanderContainer, 1)
        Grid.SetColumn(spExpanderContainer, 0)
        LayoutRoot.Children.Add(spExpanderContainer)

        ' Alternative line color
        expAlternativeLineColor = NewExpander("Alternative Line Color")
        chkUseAlternativeLineColors = New CheckBox() With {.Content = "Use alternative line colors"}
        lblAlternativeLineBackgroundColor = New Label() With {.Content = "Background color:"}
        clrAlternativeLineColor = New ucWpxColorPicker()
        lblTransparency = New Label() With {.Content = "Transparency:"}
        txtAlternativeLineColorAlphaBlend = New ucWpfNumericUpDown()
        btnAlternativeLineColorDefault = New Button() With {.Content = "Default"}
        expAlternativeLineColor.Content = NewStack(chkUseAlternativeLineColors, lblAlternativeLineBackgroundColor, clrAlternativeLineColor, lblTransparency, txtAlternativeLineColorAlphaBlend, btnAlternativeLineColorDefault)
        AddExpander(expAlternativeLineColor)

        ' Bitmaps
        expBitmaps = NewExpander("Bitmaps")
        chkOutputBitmaps = New CheckBox() With {.Content = "Output bitmaps"}
        lblBitmapsFoldername = New Label() With {.Content = "Folder:"}
        btnBrowseBitmaps = New Button() With {.Content = "..."}
        txtBitmapsFolderName = New TextBox()
        lblAlignment = New Label() With {.Content = "Alignment:"}
        rbtnBitmapsAlignmentLeft = New RadioButton() With {.Content = "Left"}
        rbtnBitmapsAlignmentCenter = New RadioButton() With {.Content = "Center"}
        rbtnBitmapsAlignmentRight = New RadioButton() With {.Content = "Right"}
        expBitmaps.Content = NewStack(chkOutputBitmaps, NewRow(lblBitmapsFoldername, btnBrowseBitmaps), txtBitmapsFolderName, lblAlignment, NewRow(rbtnBitmapsAlignmentLeft, rbtnBitmapsAlignmentCenter, rbtnBitmapsAlignmentRight))
        AddExpander(expBitmaps)

        ' Connecting lines
        expConnectingLines = NewExpander("Connecting Lines")
        chkDrawConnectingLines = New CheckBox() With {.Content = "Draw connecting lines"}
        lblConnectingLinesThickness = New Label() With {.Content = "Thickness:"}
        cboConnectingLinesThickness = New ComboBox()
        lblConnectingLinesColor = New Label() With {.Content = "Color:"}
        clrConnectingLines = New ucWpxColorPicker()
        expConnectingLines.Content = NewStack(chkDrawConnectingLines, lblConnectingLinesThickness, cboConnectingLinesThickness, lblConnectingLinesColor, clrConnectingLines)
        AddExpander(expConnectingLines)

        ' Coversheet
        expCoversheet = NewExpander("Coversheet")
        ChkOutputCoversheet = New CheckBox() With {.Content = "Output coversheet"}
        lblCoversheetFilename = New Label() With {.Content = "File name:"}
        btnBrowseCoversheetFilename = New Button() With {.Content = "..."}
        txtCoversheetFilename = New TextBox()
        expCoversheet.Content = NewStack(ChkOutputCoversheet, NewRow(lblCoversheetFilename, btnBrowseCoversheetFilename), txtCoversheetFilename)
        AddExpander(expCoversheet)

        ' Dividers
        expDividers = NewExpander("Dividers")
        lblDividerItem = New Label() With {.Content = "Item:"}
        lstDividerItem = New ListBox()
        lblDividerKind = New Label() With {.Content = "Kind:"}
        rbtnDividerKindNone = New RadioButton() With {.Content = "None"}
        rbtnDividerKindPageBreak = New RadioButton() With {.Content = "Page break"}
        rbtnDividerKindDrawLine = New RadioButton() With {.Content = "Draw line"}
        pnlDividerLine = New StackPanel()
        lblDivideLineThickeness = New Label() With {.Content = "Thickness:"}
        cboDividerLineThickness = New ComboBox()
        lblDividerLineColor = New Label() With {.Content = "Color:"}
        clrDividerLineColor = New ucWpxColorPicker()
        FillStack(pnlDividerLine, lblDivideLineThickeness, cboDividerLineThickness, lblDividerLineColor, clrDividerLineColor)
        expDividers.Content = NewStack(lblDividerItem, lstDividerItem, lblDividerKind, NewRow(rbtnDividerKindNone, rbtnDividerKindPageBreak, rbtnDividerKindDrawLine), pnlDividerLine)
        AddExpander(expDividers)

        ' Fonts and colors
        expFontsAndColors = NewExpander("Fonts and Colors")
        lblDisplayItems = New Label() With {.Content = "Display items:"}
        lstDisplayItems = New ListBox()
        lblFontName = New Label() With {.Content = "Font:"}
        cboFontNames = New ComboBox()
        lblFontSize = New Label() With {.Content = "Size:"}
        cboFontSizes = New ComboBox()
        chkFontBold = New CheckBox() With {.Content = "Bold"}
        chkOutputInColor = New CheckBox() With {.Content = "Output in color"}
        pnlOutputInColor = New StackPanel()
        lblFontForeground = New Label() With {.Content = "Foreground:"}
        clrFontForeground = New ucWpxColorPicker()
        lblFontBackground = New Label() With {.Content = "Background:"}
        clrFontBackground = New ucWpxColorPicker()
        FillStack(pnlOutputInColor, lblFontForeground, clrFontForeground, lblFontBackground, clrFontBackground)
        expFontsAndColors.Content = NewStack(lblDisplayItems, lstDisplayItems, lblFontName, cboFontNames, lblFontSize, cboFontSizes, chkFontBold, chkOutputInColor, pnlOutputInColor)
        AddExpander(expFontsAndColors)

        ' General
        expGeneral = NewExpander("General")
        chkKeepProcedureCodeLinesTogether = New CheckBox() With {.Content = "Keep procedure code lines together"}
        expGeneral.Content = NewStack(chkKeepProcedureCodeLinesTogether)
        AddExpander(expGeneral)

        ' Indenting
        expIndenting = NewExpander("Indenting")
        chkIndent = New CheckBox() With {.Content = "Indent"}
        lblIndentSize = New Label() With {.Content = "Indent size:"}
        txtIndentSize = New ucWpfNumericUpDown()
        expIndenting.Content = NewStack(chkIndent, lblIndentSize, txtIndentSize)
        AddExpander(expIndenting)

        ' Index
        expIndex = NewExpander("Index")
        chkOutputIndex = New CheckBox() With {.Content = "Output index"}
        rbtnIndexEndofComponent = New RadioButton() With {.Content = "At end of component"}
        rbtnIndexEndofProject = New RadioButton() With {.Content = "At end of project"}
        rbtnIndexEndofOutput = New RadioButton() With {.Content = "At end of output"}
        expIndex.Content = NewStack(chkOutputIndex, NewStack(rbtnIndexEndofComponent, rbtnIndexEndofProject, rbtnIndexEndofOutput))
        AddExpander(expIndex)

        ' Line numbers
        expLineNumbers = NewExpander("Line Numbers")
        chkOutputLineNumbers = New CheckBox() With {.Content = "Output line numbers"}
        pnlOutputLineNumbers = New StackPanel()
        txtLineNumberInterval = New ucWpfNumericUpDown()
        lblLineNumberInterval = New Label() With {.Content = "Interval"}
        grpResetLineNumber = New GroupBox() With {.Header = "Reset line number"}
        rbtnLineNumbersResetNever = New RadioButton() With {.Content = "Never"}
        rbtnLineNumbersResetStartOfProcedure = New RadioButton() With {.Content = "At start of procedure"}
        rbtnLineNumbersResetStartOfComponent = New RadioButton() With {.Content = "At start of component"}
        grpResetLineNumber.Content = NewStack(rbtnLineNumbersResetNever, rbtnLineNumbersResetStartOfProcedure, rbtnLineNumbersResetStartOfComponent)
        chkSourceCodeHasLineNumbers = New CheckBox() With {.Content = "Source code has line numbers"}
        FillStack(pnlOutputLineNumbers, NewRow(txtLineNumberInterval, lblLineNumberInterval), grpResetLineNumber, chkSourceCodeHasLineNumbers)
        expLineNumbers.Content = NewStack(chkOutputLineNumbers, pnlOutputLineNumbers)
        AddExpander(expLineNumbers)

        ' Page header and footer
        expPageHeaderFooter = NewExpander("Page Header and Footer")
        grpHeader = New GroupBox() With {.Header = "Header"}
        lblHeaderLeft = New Label() With {.Content = "Left:"}
        cboHeaderLeft = New ComboBox()
        lblHeaderCenter = New Label() With {.Content = "Center:"}
        cboHeaderCenter = New ComboBox()
        lblHeaderRight = New Label() With {.Content = "Right:"}
        cboHeaderRight = New ComboBox()
        grpHeader.Content = NewStack(lblHeaderLeft, cboHeaderLeft, lblHeaderCenter, cboHeaderCenter, lblHeaderRight, cboHeaderRight)
        grpFooter = New GroupBox() With {.Header = "Footer"}
        lblFooterLeft = New Label() With {.Content = "Left:"}
        cboFooterLeft = New ComboBox()
        lblFooterCenter = New Label() With {.Content = "Center:"}
        cboFooterCenter = New ComboBox()
        lblFooterRight = New Label() With {.Content = "Right:"}
        cboFooterRight = New ComboBox()
        grpFooter.Content = NewStack(lblFooterLeft, cboFooterLeft, lblFooterCenter, cboFooterCenter, lblFooterRight, cboFooterRight)
        expPageHeaderFooter.Content = NewStack(grpHeader, grpFooter)
        AddExpander(expPageHeaderFooter)

        ' Page layout
        expPageLayout = NewExpander("Page Layout")
        lblPaperSize = New Label() With {.Content = "Paper size:"}
        cboPaperSizes = New ComboBox()
        lblOrientation = New Label() With {.Content = "Orientation:"}
        rbtnPageOrientationPortrait = New RadioButton() With {.Content = "Portrait"}
        rbtnPageOrientationLandscape = New RadioButton() With {.Content = "Landscape"}
        lblMargins = New Label() With {.Content = "Margins (left, right, top, bottom):"}
        txtMarginLeft = New ucWpfNumericUpDown()
        txtMarginRight = New ucWpfNumericUpDown()
        txtMarginTop = New ucWpfNumericUpDown()
        txtMarginBottom = New ucWpfNumericUpDown()
        lblUnits = New Label() With {.Content = "Units:"}
        cboMarginUnits = New ComboBox()
        expPageLayout.Content = NewStack(lblPaperSize, cboPaperSizes, lblOrientation, NewRow(rbtnPageOrientationPortrait, rbtnPageOrientationLandscape), lblMargins, NewRow(txtMarginLeft, txtMarginRight, txtMarginTop, txtMarginBottom), lblUnits, cboMarginUnits)
        AddExpander(expPageLayout)

        ' Sort
        expSort = NewExpander("Sort")
        lblComponentTypestHeader = New Label() With {.Content = "Component types:"}
        lstComponentTypes = New ListBox()
        btnComponentMoveUp = New Button() With {.Content = "Move up"}
        btnComponentMoveDown = New Button() With {.Content = "Move down"}
        chkSortComponentsByName = New CheckBox() With {.Content = "Sort components by name"}
        chkSortMembersByName = New CheckBox() With {.Content = "Sort members by name"}
        expSort.Content = NewStack(lblComponentTypestHeader, lstComponentTypes, NewRow(btnComponentMoveUp, btnComponentMoveDown), chkSortComponentsByName, chkSortMembersByName)
        AddExpander(expSort)

        ' Table of contents
        expTOC = NewExpander("Table of Contents")
        chkOutputTOC = New CheckBox() With {.Content = "Output table of contents"}
        chkTocIncludeMethods = New CheckBox() With {.Content = "Include methods"}
        chkTocIncludeProperties = New CheckBox() With {.Content = "Include properties"}
        chkTOCSortMethodsAndProperties = New CheckBox() With {.Content = "Sort methods and properties"}
        expTOC.Content = NewStack(chkOutputTOC, chkTocIncludeMethods, chkTocIncludeProperties, chkTOCSortMethodsAndProperties)
        AddExpander(expTOC)

        ' Watermark
        expWatermark = NewExpander("Watermark")
        chkOutputWatermark = New CheckBox() With {.Content = "Output watermark"}
        lblWatermarkFilename = New Label() With {.Content = "File name:"}
        btnBrowseWatermarkFilename = New Button() With {.Content = "..."}
        txtWatermarkFilename = New TextBox()
        expWatermark.Content = NewStack(chkOutputWatermark, NewRow(lblWatermarkFilename, btnBrowseWatermarkFilename), txtWatermarkFilename)
        AddExpander(expWatermark)

        ' Print preview
        grdPrintPreview = New Grid()
        Grid.SetRow(grdPrintPreview, 1)
        Grid.SetColumn(grdPrintPreview, 1)
        LayoutRoot.Children.Add(grdPrintPreview)

        Me.Content = LayoutRoot
    End Sub

    ''' <summary>
    ''' All expanders must be created here so each one shares the same Collapsed and Expanded
    ''' handlers.
    ''' </summary>
    Private Function NewExpander(header As String) As Expander
        Dim exp As New Expander() With {.Header = header}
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
        expParent.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        Grid.SetRow(exp, expParent.RowDefinitions.Count - 1)
        expParent.Children.Add(exp)
    End Sub

    ''' <summary>
    ''' Items are added in argument order, and the same panel is returned so calls can be nested. An
    ''' empty list leaves the panel unchanged. A WPF element can have only one parent, so passing an
    ''' element that is already in another panel throws.
    ''' </summary>
    Private Shared Function FillStack(panel As StackPanel, ParamArray items() As UIElement) As StackPanel
        For Each item As UIElement In items
            panel.Children.Add(item)
        Next
        Return panel
    End Function

    ''' <summary>
    ''' The orientation is left at the StackPanel default of vertical. The 4-unit margin spaces each
    ''' section's contents from its border.
    ''' </summary>
    Private Shared Function NewStack(ParamArray items() As UIElement) As StackPanel
        Return FillStack(New StackPanel() With {.Margin = New Thickness(4)}, items)
    End Function

    ''' <summary>
    ''' A horizontal row with no margin, meant to be nested inside a NewStack that already supplies
    ''' spacing.
    ''' </summary>
    Private Shared Function NewRow(ParamArray items() As UIElement) As StackPanel
        Return FillStack(New StackPanel() With {.Orientation = System.Windows.Controls.Orientation.Horizontal}, items)
    End Function
#End Region

End Class
#End Region


End Namespace
