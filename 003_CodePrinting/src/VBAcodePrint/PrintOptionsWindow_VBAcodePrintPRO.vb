' Loads and edits three pages of print options in a WPF window: connecting lines, the coversheet
' file and divider lines. Each loader copies values from PrintHelpers.Config into the controls,
' then attaches handlers. Each handler writes the control's new value back into
' PrintHelpers.Config, and the divider handlers also call RebuildPreview. Every handler here
' except the browse button returns at once while PrintHelpers.IsTocEnabled is True. The two
' divider entries in lstDividerItem share one set of controls, so those controls always show the
' Config entry of the selected item.
Imports System.Windows
Imports CodePrinting

Namespace VBAcodePrint
Partial Class PrintOptionsWindow
    Inherits System.Windows.Window

#Region "Page 2"

    ''' <summary>
    ''' Fills the connecting-line controls from Config.ConnectingLines, then attaches the
    ''' handlers. Handlers go on last so that setting the initial values does not run them.
    ''' </summary>
    Private Sub LoadConnectingLinesOptions()
        Dim sMethodName As String = ""
        Try

            PrintHelpers.Labels.ApplyToControls(Me, chkDrawConnectingLines, lblConnectingLinesColor, lblConnectingLinesThickness)

            ' A single Enabled flag drives both the checkbox and the enabled state of the colour,
            ' thickness and label controls, so they start in step with the saved setting.
            chkDrawConnectingLines.IsChecked = PrintHelpers.Config.ConnectingLines.Enabled
            cboConnectingLinesThickness.IsEnabled = PrintHelpers.Config.ConnectingLines.Enabled
            clrConnectingLines.IsEnabled = PrintHelpers.Config.ConnectingLines.Enabled
            lblConnectingLinesColor.IsEnabled = PrintHelpers.Config.ConnectingLines.Enabled
            lblConnectingLinesThickness.IsEnabled = PrintHelpers.Config.ConnectingLines.Enabled

            clrConnectingLines.Color = PrintHelpers.Config.ConnectingLines.Border.LineColor
            ' This runs before the SelectionChanged handler is attached, so choosing the saved
            ' width does not write it back to Config.
            PopulateConnectingLineThicknesses()

            AddHandler clrConnectingLines.ColorChanged, AddressOf OnConnectingLinesColorChanged

            AddHandler chkDrawConnectingLines.Checked, AddressOf chkDrawConnectingLines_Changed
            AddHandler chkDrawConnectingLines.Unchecked, AddressOf chkDrawConnectingLines_Changed

            AddHandler cboConnectingLinesThickness.SelectionChanged, AddressOf ConnectingLineThickness_Changed

            chkDrawConnectingLines.Focus()

        Catch ex As Exception
            PrintHelpers.ReportException(ex, sMethodName)

        End Try
    End Sub


    Private Sub PopulateConnectingLineThicknesses()

        ' The combo lists widths 1 to 6, each as a BorderSetting whose brush uses the current line
        ' colour, so every item is drawn in that colour.
        Dim oThicknessList As New BorderSettingList()

        Dim clrLine As System.Drawing.Color = PrintHelpers.Config.ConnectingLines.Border.LineColor
        ' Config stores a System.Drawing colour, but WPF brushes need a System.Windows.Media
        ' colour, so the four channels are copied across one by one.
        Dim oLineColor = System.Windows.Media.Color.FromArgb(clrLine.A, clrLine.R, clrLine.G, clrLine.B)

        With oThicknessList.Source
            .Add(New BorderSetting(CStr(1), New System.Windows.Media.SolidColorBrush(oLineColor)))
            .Add(New BorderSetting(CStr(2), New System.Windows.Media.SolidColorBrush(oLineColor)))
            .Add(New BorderSetting(CStr(3), New System.Windows.Media.SolidColorBrush(oLineColor)))
            .Add(New BorderSetting(CStr(4), New System.Windows.Media.SolidColorBrush(oLineColor)))
            .Add(New BorderSetting(CStr(5), New System.Windows.Media.SolidColorBrush(oLineColor)))
            .Add(New BorderSetting(CStr(6), New System.Windows.Media.SolidColorBrush(oLineColor)))
        End With

        ' RefreshDividerLinePreview also sets DataContext, so the window's DataContext holds
        ' whichever thickness list was built last.
        Me.DataContext = oThicknessList
        cboConnectingLinesThickness.ItemsSource = oThicknessList.Source
        ' The list starts at thickness 1, so a thickness sits one place below its number.
        cboConnectingLinesThickness.SelectedIndex = PrintHelpers.Config.ConnectingLines.Border.LineWidth - 1

    End Sub

#End Region


#Region "Page 3"

    Private Sub LoadCoversheetOptions()

        ' This loader has no Try block, so an exception here goes to the caller instead of to
        ' ReportException.
        PrintHelpers.Labels.ApplyToControls(Me, ChkOutputCoversheet, lblCoversheetFilename)

        txtCoversheetFilename.Text = PrintHelpers.Config.Coversheet.Value
        ChkOutputCoversheet.IsChecked = PrintHelpers.Config.Coversheet.Enabled
        lblCoversheetFilename.IsEnabled = PrintHelpers.Config.Coversheet.Enabled
        txtCoversheetFilename.IsEnabled = PrintHelpers.Config.Coversheet.Enabled
        btnBrowseCoversheetFilename.IsEnabled = PrintHelpers.Config.Coversheet.Enabled

        AddHandler ChkOutputCoversheet.Checked, AddressOf chkOutputCoversheet_Changed
        AddHandler ChkOutputCoversheet.Unchecked, AddressOf chkOutputCoversheet_Changed

        AddHandler btnBrowseCoversheetFilename.Click, AddressOf btnBrowseCoversheet_Click

        ChkOutputCoversheet.Focus()

    End Sub

    Private Sub chkOutputCoversheet_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim sMethodName As String = ""

        ' While IsTocEnabled is True, toggling the checkbox leaves Config and the other controls
        ' unchanged.
        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try

            ' The flag is written to Config first, and the three controls below then read it back
            ' from Config. The filename box is refilled from the stored path because the user
            ' cannot type into it while it is disabled.
            PrintHelpers.Config.Coversheet.Enabled = ChkOutputCoversheet.IsChecked.Value
            txtCoversheetFilename.Text = PrintHelpers.Config.Coversheet.Value

            lblCoversheetFilename.IsEnabled = PrintHelpers.Config.Coversheet.Enabled
            txtCoversheetFilename.IsEnabled = PrintHelpers.Config.Coversheet.Enabled
            btnBrowseCoversheetFilename.IsEnabled = PrintHelpers.Config.Coversheet.Enabled

        Catch ex As Exception
            PrintHelpers.ReportException(ex, sMethodName)

        End Try

    End Sub

    Private Sub btnBrowseCoversheet_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim sMethodName As String = ""
        ' sMessage is used only as context for the log entry below.
        Dim sMessage As String = EmbeddedStringTable.GetString(25792)

        Try

            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(13264), sMessage, "")

            Dim oFileDlg = New System.Windows.Forms.OpenFileDialog

            With oFileDlg
                .ReadOnlyChecked = True
                .Filter = PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(25843))
                .Title = PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(25886))
                ' FilterIndex counts from 1, so the second description and pattern pair in the
                ' filter string is chosen when the dialog opens.
                .FilterIndex = 2
                .RestoreDirectory = True
                .FileName = ""

                ' Only OK stores the path. Cancel leaves both Config.Coversheet.Value and the text
                ' box as they were.
                If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    PrintHelpers.Config.Coversheet.Value = .FileName
                    txtCoversheetFilename.Text = .FileName
                End If

            End With

        Catch ex As Exception
            PrintHelpers.ReportException(ex, sMethodName)

        End Try

    End Sub
#End Region

#Region "Page 7"

    ''' <summary>
    ''' The combo's SelectedIndex is the width minus 1, but this handler reads the width from the
    ''' selected BorderSetting. It stores the width in the Config entry of the divider chosen in
    ''' lstDividerItem.
    ''' </summary>
    Private Sub cboDividerLineThickness_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim sMethodName As String = ""

        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try

            Dim sourcebox As System.Windows.Controls.ComboBox = CType(sender, System.Windows.Controls.ComboBox)
            Dim obj As Object = sourcebox.SelectedItem
            ' When nothing is selected, a new default BorderSetting stands in, so the code below
            ' always has an item to read.
            Dim item As BorderSetting = If(obj Is Nothing, New BorderSetting(), DirectCast(obj, BorderSetting))

            Dim iThickness As Integer = CInt(item.Thickness)
            If lstDividerItem.SelectedItem IsNot Nothing Then
                Dim oDivider As ComboItem = CType(lstDividerItem.SelectedItem, ComboItem)
                ' oDivider.Value is "1" or "3", as set in InitializeDividerItems, and serves as
                ' the index into DividerLineOptions.
                PrintHelpers.Config.DividerLineOptions(CInt(oDivider.Value)).Border.LineWidth = CShort(iThickness)
                RebuildPreview()

            End If

        Catch ex As Exception
            PrintHelpers.ReportException(ex, sMethodName)

        End Try

    End Sub

    ''' <summary>
    ''' The colour picker passes a System.Drawing colour, which matches Config's type, so it is
    ''' stored without conversion.
    ''' </summary>
    Private Sub OnDividerLineColorChanged(ByVal clrNewColor As System.Drawing.Color)
        Dim sMethodName As String = ""

        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try

            If lstDividerItem.SelectedItem IsNot Nothing Then
                Dim oDivider As ComboItem = CType(lstDividerItem.SelectedItem, ComboItem)
                PrintHelpers.Config.DividerLineOptions(CInt(oDivider.Value)).Border.LineColor = clrNewColor
                ' The thickness list is rebuilt so its item brushes take the new colour. This must
                ' happen after Config is updated, because the rebuild reads the colour from
                ' Config.
                RefreshDividerLinePreview()
                RebuildPreview()
            End If

        Catch ex As Exception
            PrintHelpers.ReportException(ex, sMethodName)

        End Try

    End Sub

    Private Sub lstDividerItem_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)

        If PrintHelpers.IsTocEnabled Then Exit Sub

        ' No Nothing check is made here; ShowDividerKind then reloads every divider control from
        ' this item's Config entry.
        Dim oDividerItem As ComboItem = CType(lstDividerItem.SelectedItem, ComboItem)
        ShowDividerKind(CType(CInt(oDividerItem.Value), PrintHelpers.HeaderKind))

    End Sub

    Private Sub rbtnDividerKind_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim sMethodName As String = ""

        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try

            Dim iDividerCommand As PrintHelpers.HeaderKind
            Dim oDividerItem As ComboItem = CType(lstDividerItem.SelectedItem, ComboItem)
            iDividerCommand = CType(CInt(oDividerItem.Value), PrintHelpers.HeaderKind)

            ' The radio buttons map to kinds as follows: None to HeaderPage, DrawLine to
            ' HeaderProject, PageBreak to HeaderModule. ShowDividerKind reads them back with the
            ' same mapping.
            If rbtnDividerKindNone.IsChecked.GetValueOrDefault Then
                PrintHelpers.Config.DividerLineOptions(iDividerCommand).Kind = PrintHelpers.HeaderKind.HeaderPage
            ElseIf rbtnDividerKindDrawLine.IsChecked.GetValueOrDefault Then
                PrintHelpers.Config.DividerLineOptions(iDividerCommand).Kind = PrintHelpers.HeaderKind.HeaderProject
            ElseIf rbtnDividerKindPageBreak.IsChecked.GetValueOrDefault Then
                PrintHelpers.Config.DividerLineOptions(iDividerCommand).Kind = PrintHelpers.HeaderKind.HeaderModule
            End If

            ' The line panel is shown for every kind here, while ShowDividerKind shows it only for
            ' HeaderProject.
            pnlDividerLine.Visibility = Visibility.Visible

            RefreshDividerLinePreview()
            clrDividerLineColor.Color = PrintHelpers.Config.DividerLineOptions(iDividerCommand).Border.LineColor
            RebuildPreview()

        Catch ex As Exception
            PrintHelpers.ReportException(ex, sMethodName)

        End Try

    End Sub

    ''' <summary>
    ''' Sets up page 7. It fills lstDividerItem, shows the first item's settings, and only then
    ''' attaches the handlers, so loading the saved values does not write them back to Config.
    ''' </summary>
    Private Sub InitializeDividerItems()
        Dim sMethodName As String = ""

        Try

            PrintHelpers.Labels.ApplyToControls(Me, lblDividerItem, lblDividerKind, rbtnDividerKindNone, rbtnDividerKindPageBreak, rbtnDividerKindDrawLine, lblDivideLineThickeness, lblDividerLineColor)

            With lstDividerItem
                .Items.Clear()
                ' Each item's Value does two jobs: it is the index into DividerLineOptions, and
                ' after CInt it is cast to HeaderKind.
                .Items.Add(New ComboItem(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(25939)), CStr(1)))
                .Items.Add(New ComboItem(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(25964)), CStr(3)))
                .SelectedIndex = 0
            End With

            ' SelectedIndex was set to 0 above, so this builds the thickness list in the first
            ' item's colour before ShowDividerKind picks an index in it.
            RefreshDividerLinePreview()

            ' Set selected divider buttons
            Dim oDivider As ComboItem = CType(lstDividerItem.Items(0), ComboItem)
            ' Items(0) is the item selected above, so this shows the same entry that
            ' RefreshDividerLinePreview used.
            ShowDividerKind(CType(CInt(oDivider.Value), PrintHelpers.HeaderKind))

            AddHandler clrDividerLineColor.ColorChanged, AddressOf OnDividerLineColorChanged
            AddHandler rbtnDividerKindNone.Checked, AddressOf rbtnDividerKind_Changed
            AddHandler rbtnDividerKindPageBreak.Checked, AddressOf rbtnDividerKind_Changed
            AddHandler rbtnDividerKindDrawLine.Checked, AddressOf rbtnDividerKind_Changed
            AddHandler lstDividerItem.SelectionChanged, AddressOf lstDividerItem_SelectionChanged
            AddHandler cboDividerLineThickness.SelectionChanged, AddressOf cboDividerLineThickness_SelectionChanged

            lstDisplayItems.Focus()

        Catch ex As Exception
            PrintHelpers.ReportException(ex, sMethodName)

        End Try

    End Sub

    ''' <summary>
    ''' Sets the radio buttons, panel visibility, thickness and colour from the Config entry for
    ''' eDividerCommand. When it is called after the handlers are attached, checking a radio button
    ''' or changing the thickness index raises rbtnDividerKind_Changed or
    ''' cboDividerLineThickness_SelectionChanged. Those handlers then write the shown values back to
    ''' that same entry.
    ''' </summary>
    Private Sub ShowDividerKind(ByVal eDividerCommand As PrintHelpers.HeaderKind)
        Dim sMethodName As String = ""

        Try

            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(13264), EmbeddedStringTable.GetString(25993), "")

            ' _hasChanges is True only while the controls below are being set, and is reset to
            ' False at the end of the Try block.
            _hasChanges = True
            ' The panel starts hidden, and only the HeaderProject branch shows it again.
            pnlDividerLine.Visibility = Visibility.Collapsed

            Dim oDividerState As PrintHelpers.HeaderState = PrintHelpers.Config.DividerLineOptions(eDividerCommand)
            If oDividerState.Kind = PrintHelpers.HeaderKind.HeaderProject Then
                rbtnDividerKindDrawLine.IsChecked = True
                rbtnDividerKindPageBreak.IsChecked = False
                rbtnDividerKindNone.IsChecked = False
                pnlDividerLine.Visibility = Visibility.Visible
                ' The width becomes an index one lower, so a LineWidth of 3 selects index 2, the
                ' item labelled 3.
                cboDividerLineThickness.SelectedIndex = oDividerState.Border.LineWidth - 1
                clrDividerLineColor.Color = oDividerState.Border.LineColor
            ElseIf oDividerState.Kind = PrintHelpers.HeaderKind.HeaderModule Then
                rbtnDividerKindDrawLine.IsChecked = False
                rbtnDividerKindPageBreak.IsChecked = True
                rbtnDividerKindNone.IsChecked = False
            Else
                rbtnDividerKindDrawLine.IsChecked = False
                rbtnDividerKindPageBreak.IsChecked = True
                rbtnDividerKindNone.IsChecked = True
            End If

            ' This line is inside the Try block, so it is skipped if an earlier step throws.
            _hasChanges = False

        Catch ex As Exception
            PrintHelpers.ReportException(ex, sMethodName)

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds cboDividerLineThickness for the selected divider, with brushes in that divider's
    ''' current colour, and reselects its stored width. It does nothing when no divider is selected.
    ''' </summary>
    Private Sub RefreshDividerLinePreview()

        Dim oDivider As ComboItem = CType(lstDividerItem.SelectedItem, ComboItem)
        If oDivider IsNot Nothing Then

            Dim clrLine As System.Drawing.Color = PrintHelpers.Config.DividerLineOptions(CInt(oDivider.Value)).Border.LineColor
            Dim oLineColor = System.Windows.Media.Color.FromArgb(clrLine.A, clrLine.R, clrLine.G, clrLine.B)

            Dim oThicknessList As New BorderSettingList()
            With oThicknessList.Source
                .Add(New BorderSetting(CStr(1), New System.Windows.Media.SolidColorBrush(oLineColor)))
                .Add(New BorderSetting(CStr(2), New System.Windows.Media.SolidColorBrush(oLineColor)))
                .Add(New BorderSetting(CStr(3), New System.Windows.Media.SolidColorBrush(oLineColor)))
                .Add(New BorderSetting(CStr(4), New System.Windows.Media.SolidColorBrush(oLineColor)))
                .Add(New BorderSetting(CStr(5), New System.Windows.Media.SolidColorBrush(oLineColor)))
                .Add(New BorderSetting(CStr(6), New System.Windows.Media.SolidColorBrush(oLineColor)))
            End With

            Me.DataContext = oThicknessList
            cboDividerLineThickness.ItemsSource = oThicknessList.Source
            ' Setting ItemsSource replaces the items, so the stored width is selected again. With
            ' LineWidth 6 this gives index 5, the last of the six items.
            cboDividerLineThickness.SelectedIndex = PrintHelpers.Config.DividerLineOptions(CInt(oDivider.Value)).Border.LineWidth - 1

        End If

    End Sub

#End Region

End Class
End Namespace
