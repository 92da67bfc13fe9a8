' Lets the user edit the document options for alternating line shading, designer bitmap output and
' connecting lines. Edits go straight into PrintHelpers.Config and, for the line settings, trigger
' RebuildPreview. The Load routines copy Config into the controls first, then attach the change
' handlers, so loading raises no config writes. The handlers share PrintHelpers.IsTocEnabled as a
' re-entry flag: each exits at once when it is set, and those that rebuild set it for the duration
' so that events raised by the rebuild or by control updates are ignored.
Imports CodePrinting

Namespace VBAcodePrint
Partial Friend Class PrintOptionsWindow
    Inherits System.Windows.Window

#Region " Option Loading Routines "

    ''' <summary>
    ''' Fills the alternating-line controls from Config and sets their enabled state from the
    ''' UseAlternativeLineColors flag; any exception is passed to ReportException rather than thrown
    ''' to the caller.
    ''' </summary>
    Private Sub LoadAlternativeLineOptions()
        Const ThisMethod As String = ""

        Try
            PrintHelpers.Labels.ApplyToControls(Me, New Object() {btnAlternativeLineColorDefault, chkUseAlternativeLineColors, lblAlternativeLineBackgroundColor, lblTransparency, txtAlternativeLineColorAlphaBlend})

            ' Values are assigned while no handler is attached yet, so these writes never echo
            ' back into Config or start a preview rebuild.
            clrAlternativeLineColor.Color = PrintHelpers.Config.AlternativeLineSettings.Color
            txtAlternativeLineColorAlphaBlend.Value = PrintHelpers.Config.AlternativeLineSettings.AlphaBlend
            chkUseAlternativeLineColors.IsChecked = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors

            ' The color, alpha and default controls and their labels follow the checkbox, so they
            ' are only editable while alternating colors are on.
            clrAlternativeLineColor.IsEnabled = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors
            txtAlternativeLineColorAlphaBlend.IsEnabled = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors
            btnAlternativeLineColorDefault.IsEnabled = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors
            lblAlternativeLineBackgroundColor.IsEnabled = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors
            lblAlternativeLineBackgroundColor.IsEnabled = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors
            lblTransparency.IsEnabled = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors

            ' Checked and Unchecked both go to one handler, which reads IsChecked itself instead
            ' of relying on which event fired.
            AddHandler clrAlternativeLineColor.ColorChanged, AddressOf OnAlternativeLineColorChanged
            AddHandler txtAlternativeLineColorAlphaBlend.ValueChanged, AddressOf OnAlternativeLineAlphaChanged
            AddHandler btnAlternativeLineColorDefault.Click, AddressOf btnAlternativeLineColorDefault_Click
            AddHandler chkUseAlternativeLineColors.Checked, AddressOf chkUseAlternativeLineColors_Changed
            AddHandler chkUseAlternativeLineColors.Unchecked, AddressOf chkUseAlternativeLineColors_Changed

            chkUseAlternativeLineColors.Focus()
        Catch ex As Exception
            PrintHelpers.ReportException(ex, ThisMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Same load pattern for the bitmap options, but without a Try, so an exception here reaches
    ''' the caller.
    ''' </summary>
    Private Sub LoadBitmapOptions()
        PrintHelpers.Labels.ApplyToControls(Me, New Object() {chkOutputBitmaps, txtBitmapsFolderName, rbtnBitmapsAlignmentLeft, rbtnBitmapsAlignmentCenter, rbtnBitmapsAlignmentRight})

        txtBitmapsFolderName.Text = PrintHelpers.Config.DesignerImage.ImageFolder
        chkOutputBitmaps.IsChecked = PrintHelpers.Config.DesignerImage.Enabled

        ' ContentCode selects Left and ContentComment selects Center; any other Alignment value,
        ' ContentText included, shows as Right.
        If PrintHelpers.Config.DesignerImage.Alignment = PrintHelpers.ContentKind.ContentCode Then
            rbtnBitmapsAlignmentLeft.IsChecked = True
        ElseIf PrintHelpers.Config.DesignerImage.Alignment = PrintHelpers.ContentKind.ContentComment Then
            rbtnBitmapsAlignmentCenter.IsChecked = True
        Else
            rbtnBitmapsAlignmentRight.IsChecked = True
        End If

        ' Every bitmap control, including the browse button and folder label, is enabled only
        ' while bitmap output is on.
        lblBitmapsFoldername.IsEnabled = PrintHelpers.Config.DesignerImage.Enabled
        rbtnBitmapsAlignmentLeft.IsEnabled = PrintHelpers.Config.DesignerImage.Enabled
        rbtnBitmapsAlignmentCenter.IsEnabled = PrintHelpers.Config.DesignerImage.Enabled
        rbtnBitmapsAlignmentRight.IsEnabled = PrintHelpers.Config.DesignerImage.Enabled
        btnBrowseBitmaps.IsEnabled = PrintHelpers.Config.DesignerImage.Enabled
        txtBitmapsFolderName.IsEnabled = PrintHelpers.Config.DesignerImage.Enabled

        ' Each radio button is wired to both Checked and Unchecked; the handlers write Config only
        ' for the button that ends up checked.
        AddHandler rbtnBitmapsAlignmentLeft.Checked, AddressOf rbtnBitmapAlignmentLeft_Changed
        AddHandler rbtnBitmapsAlignmentLeft.Unchecked, AddressOf rbtnBitmapAlignmentLeft_Changed
        AddHandler rbtnBitmapsAlignmentCenter.Checked, AddressOf rbtnBitmapAlignmentCenter_Changed
        AddHandler rbtnBitmapsAlignmentCenter.Unchecked, AddressOf rbtnBitmapAlignmentCenter_Changed
        AddHandler rbtnBitmapsAlignmentRight.Checked, AddressOf rbtnBitmapAlignmentright_Changed
        AddHandler rbtnBitmapsAlignmentRight.Unchecked, AddressOf rbtnBitmapAlignmentright_Changed
        AddHandler chkOutputBitmaps.Checked, AddressOf chkOutputBitmaps_Changed
        AddHandler chkOutputBitmaps.Unchecked, AddressOf chkOutputBitmaps_Changed
        AddHandler btnBrowseBitmaps.Click, AddressOf btnBrowseBitmaps_Click

        chkOutputBitmaps.Focus()
    End Sub

#End Region

#Region " Changed Events "

#Region " Color Picker Helper Routines "

    ''' <summary>
    ''' Stores the picked color and redraws the preview under the re-entry flag.
    ''' </summary>
    Private Sub OnAlternativeLineColorChanged(ByVal c As System.Drawing.Color)
        Const ThisMethod As String = "clrAlternativeLineColor_ColorChanged" & ".System.Drawing.Color"

        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try

            PrintHelpers.Config.AlternativeLineSettings.Color = c
            ' The flag stays set while the preview is rebuilt, and it is cleared on both the
            ' normal and the exception path so later edits are not blocked.
            PrintHelpers.IsTocEnabled = True
            RebuildPreview()
            PrintHelpers.IsTocEnabled = False
        Catch ex As Exception
            PrintHelpers.ReportException(ex, ThisMethod)
            PrintHelpers.IsTocEnabled = False
        End Try

    End Sub

    Private Sub OnAlternativeLineAlphaChanged(ByVal newValue As Decimal)
        Const ThisMethod As String = "txtAlternativeLineColorAlphaBlend_ValueChanged"

        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try
            ' The value is read from the control, not from newValue.
            Dim s As Decimal = txtAlternativeLineColorAlphaBlend.Value

            ' An unchanged value skips the rebuild; if Config already holds 50 and the control
            ' reports 50, nothing is written or redrawn.
            If PrintHelpers.Config.AlternativeLineSettings.AlphaBlend = s Then Exit Sub
            PrintHelpers.Config.AlternativeLineSettings.AlphaBlend = s

            PrintHelpers.IsTocEnabled = True
            RebuildPreview()
            PrintHelpers.IsTocEnabled = False
        Catch ex As Exception
            PrintHelpers.ReportException(ex, ThisMethod)
            PrintHelpers.IsTocEnabled = False
        End Try

    End Sub

#End Region

#Region " Bitmap Output Helper Routines "

    ''' <summary>
    ''' Shows a folder picker seeded with the current image folder and stores the chosen path in
    ''' both the text box and Config.
    ''' </summary>
    Private Sub btnBrowseBitmaps_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim strChosenBitmapPath As String = ""

        With New System.Windows.Forms.FolderBrowserDialog
            .Description = PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(25743))
            .ShowNewFolderButton = False
            .SelectedPath = PrintHelpers.Config.DesignerImage.ImageFolder
            ' Any result other than None copies SelectedPath; after a cancel it still holds the
            ' preset folder, so the stored value stays the same.
            If .ShowDialog() <> System.Windows.Forms.DialogResult.None Then
                strChosenBitmapPath = .SelectedPath
            End If
        End With

        ' An empty path leaves the text box and Config untouched.
        If Not strChosenBitmapPath = "" Then
            txtBitmapsFolderName.Text = strChosenBitmapPath
            PrintHelpers.Config.DesignerImage.ImageFolder = strChosenBitmapPath
        End If
    End Sub

#End Region

#Region " Option Change Handlers "

    ''' <summary>
    ''' Turns alternating line colors on or off, enables the related controls to match, and redraws
    ''' the preview.
    ''' </summary>
    Private Sub chkUseAlternativeLineColors_Changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Const ThisMethod As String = "chkUseAlternativeLineColors_Changed" & ".System.Object.System.EventArgs"

        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try
            ' IsChecked.Value expects a two-state checkbox; a Nothing value would throw and end up
            ' in ReportException.
            PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors = chkUseAlternativeLineColors.IsChecked.Value

            ' The flag is set before the controls change and focus moves, so any events they raise
            ' return early.
            PrintHelpers.IsTocEnabled = True
            clrAlternativeLineColor.IsEnabled = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors
            txtAlternativeLineColorAlphaBlend.IsEnabled = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors
            btnAlternativeLineColorDefault.IsEnabled = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors

            lblAlternativeLineBackgroundColor.IsEnabled = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors
            lblAlternativeLineBackgroundColor.IsEnabled = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors
            lblAlternativeLineBackgroundColor.IsEnabled = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors
            lblTransparency.IsEnabled = PrintHelpers.Config.AlternativeLineSettings.UseAlternativeLineColors

            ' Focus moves to the color picker before the preview is rebuilt.
            clrAlternativeLineColor.Focus()
            RebuildPreview()
            PrintHelpers.IsTocEnabled = False
        Catch ex As Exception
            PrintHelpers.ReportException(ex, ThisMethod)
            PrintHelpers.IsTocEnabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the line-color handlers, this one neither sets the flag nor rebuilds the preview; it
    ''' only stores the flag and enables the bitmap controls to match.
    ''' </summary>
    Private Sub chkOutputBitmaps_Changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Const ThisMethod As String = "chkOutputBitmaps_Changed" & ".System.Object.System.EventArgs"

        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try

            PrintHelpers.Config.DesignerImage.Enabled = chkOutputBitmaps.IsChecked.Value

            btnBrowseBitmaps.IsEnabled = PrintHelpers.Config.DesignerImage.Enabled
            lblBitmapsFoldername.IsEnabled = PrintHelpers.Config.DesignerImage.Enabled
            rbtnBitmapsAlignmentCenter.IsEnabled = PrintHelpers.Config.DesignerImage.Enabled
            rbtnBitmapsAlignmentLeft.IsEnabled = PrintHelpers.Config.DesignerImage.Enabled
            rbtnBitmapsAlignmentRight.IsEnabled = PrintHelpers.Config.DesignerImage.Enabled
            txtBitmapsFolderName.IsEnabled = PrintHelpers.Config.DesignerImage.Enabled
        Catch ex As Exception
            PrintHelpers.ReportException(ex, ThisMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Radio handlers change only Config.DesignerImage.Alignment and do not redraw. The Unchecked
    ''' event of the previously selected button is a no-op because GetValueOrDefault returns False
    ''' for it.
    ''' </summary>
    Private Sub rbtnBitmapAlignmentCenter_Changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Const ThisMethod As String = "rbtnBitmapAlignmentCenter_Changed" & ".System.Object.System.EventArgs"

        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try
            If rbtnBitmapsAlignmentCenter.IsChecked.GetValueOrDefault Then PrintHelpers.Config.DesignerImage.Alignment = PrintHelpers.ContentKind.ContentComment
        Catch ex As Exception
            PrintHelpers.ReportException(ex, ThisMethod)
        End Try

    End Sub
    Private Sub rbtnBitmapAlignmentLeft_Changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Const ThisMethod As String = "rbtnBitmapAlignmentLeft_Changed" & ".System.Object.System.EventArgs"

        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try
            If rbtnBitmapsAlignmentLeft.IsChecked.GetValueOrDefault Then PrintHelpers.Config.DesignerImage.Alignment = PrintHelpers.ContentKind.ContentCode
        Catch ex As Exception
            PrintHelpers.ReportException(ex, ThisMethod)
        End Try

    End Sub
    Private Sub rbtnBitmapAlignmentright_Changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Const ThisMethod As String = "rbtnBitmapAlignmentright_Changed" & ".System.Object.System.EventArgs"

        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try
            ' Right maps to ContentText, the opposite of the fallback used when loading.
            If rbtnBitmapsAlignmentRight.IsChecked.GetValueOrDefault Then PrintHelpers.Config.DesignerImage.Alignment = PrintHelpers.ContentKind.ContentText
        Catch ex As Exception
            PrintHelpers.ReportException(ex, ThisMethod)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the connecting-lines switch, enables the thickness and color controls to match, and
    ''' rebuilds the preview under the flag.
    ''' </summary>
    Private Sub chkDrawConnectingLines_Changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Const ThisMethod As String = "chkDrawConnectingLines_Changed"

        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try

            PrintHelpers.Config.ConnectingLines.Enabled = chkDrawConnectingLines.IsChecked.Value
            PrintHelpers.IsTocEnabled = True

            cboConnectingLinesThickness.IsEnabled = PrintHelpers.Config.ConnectingLines.Enabled
            clrConnectingLines.IsEnabled = PrintHelpers.Config.ConnectingLines.Enabled
            lblConnectingLinesColor.IsEnabled = PrintHelpers.Config.ConnectingLines.Enabled
            lblConnectingLinesThickness.IsEnabled = PrintHelpers.Config.ConnectingLines.Enabled

            RebuildPreview()
            PrintHelpers.IsTocEnabled = False
        Catch ex As Exception
            PrintHelpers.ReportException(ex, ThisMethod)
            PrintHelpers.IsTocEnabled = False
        End Try

    End Sub

    ''' <summary>
    ''' Stores the new line color, then repopulates the thickness list and redraws.
    ''' </summary>
    Private Sub OnConnectingLinesColorChanged(ByVal c As System.Drawing.Color)
        Const ThisMethod As String = "clrConnectingLines_ColorChanged"
        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try
            PrintHelpers.Config.ConnectingLines.Border.LineColor = c
            PrintHelpers.IsTocEnabled = True

            ' The flag is already set here, so any SelectionChanged raised while the thickness
            ' list is refilled returns at the guard in ConnectingLineThickness_Changed.
            PopulateConnectingLineThicknesses()
            RebuildPreview()
            PrintHelpers.IsTocEnabled = False
        Catch ex As Exception
            PrintHelpers.ReportException(ex, ThisMethod)
            PrintHelpers.IsTocEnabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Takes the selected BorderSetting from the combo box and stores its thickness as the
    ''' connecting-line width before rebuilding.
    ''' </summary>
    Private Sub ConnectingLineThickness_Changed(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Const ThisMethod As String = "ConnectingLineThickness_Changed"

        If PrintHelpers.IsTocEnabled Then Exit Sub

        Try
            Dim ncbo As System.Windows.Controls.ComboBox = CType(sender, System.Windows.Controls.ComboBox)
            Dim cbo As BorderSetting = CType(ncbo.SelectedItem, BorderSetting)
            ' If Thickness is fractional, CInt rounds half to even, so 2.5 becomes 2 and 3.5
            ' becomes 4; CShort then narrows the result to the Short LineWidth.
            Dim s As Integer = CInt(cbo.Thickness)
            PrintHelpers.Config.ConnectingLines.Border.LineWidth = CShort(s)
            RebuildPreview()
            PrintHelpers.IsTocEnabled = False
        Catch ex As Exception
            PrintHelpers.ReportException(ex, ThisMethod)
            PrintHelpers.IsTocEnabled = False
        End Try

    End Sub

#End Region

#End Region

End Class
End Namespace
