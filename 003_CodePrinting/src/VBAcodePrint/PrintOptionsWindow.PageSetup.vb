' Page-setup and header/footer handlers for the print options window, all writing into the shared
' PrintHelpers.Config object. Each handler first checks the shared PrintHelpers.IsTocEnabled flag
' and does nothing while it is True. The paper-size handler and the margin setters raise that flag
' themselves around their update, so events raised during the work are ignored by the other
' guarded handlers. Paper, orientation and margin changes are followed by RebuildPreview, and
' margin-unit changes by ConvertMarginUnits then GeneratePreview(False). The header and footer
' handlers only record a label text and an ID for each of the left, centre and right slots.
#If _MyType <> "Empty" Then

Imports CodePrinting

Namespace VBAcodePrint
Partial Friend Class PrintOptionsWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Puts each stored margin back inside the range of its input control. Any margin below that
    ''' control's Minimum or above its Maximum is replaced by a default: 2 when Margins.Units equals
    ''' the embedded string with id 17314, otherwise 0.5. For example, a top margin of 40 against a
    ''' maximum of 10 becomes 2 or 0.5 depending on the units, while in-range margins are left
    ''' untouched.
    ''' </summary>
    Private Sub ApplyMarginLimits()
        If (PrintHelpers.Config.PageSetup.Margins.Top2 < txtMarginTop.Minimum) Or (PrintHelpers.Config.PageSetup.Margins.Top2 > txtMarginTop.Maximum) Then
            PrintHelpers.Config.PageSetup.Margins.Top2 = IIf(PrintHelpers.Config.PageSetup.Margins.Units = EmbeddedStringTable.GetString(17314), 2, 0.5)
        End If
        If (PrintHelpers.Config.PageSetup.Margins.Bottom < txtMarginBottom.Minimum) Or (PrintHelpers.Config.PageSetup.Margins.Bottom > txtMarginBottom.Maximum) Then
            PrintHelpers.Config.PageSetup.Margins.Bottom = IIf(PrintHelpers.Config.PageSetup.Margins.Units = EmbeddedStringTable.GetString(17314), 2, 0.5)
        End If
        If (PrintHelpers.Config.PageSetup.Margins.Left2 < txtMarginLeft.Minimum) Or (PrintHelpers.Config.PageSetup.Margins.Left2 > txtMarginLeft.Maximum) Then
            PrintHelpers.Config.PageSetup.Margins.Left2 = IIf(PrintHelpers.Config.PageSetup.Margins.Units = EmbeddedStringTable.GetString(17314), 2, 0.5)
        End If
        If (PrintHelpers.Config.PageSetup.Margins.Right < txtMarginRight.Minimum) Or (PrintHelpers.Config.PageSetup.Margins.Right > txtMarginRight.Maximum) Then
            PrintHelpers.Config.PageSetup.Margins.Right = IIf(PrintHelpers.Config.PageSetup.Margins.Units = EmbeddedStringTable.GetString(17314), 2, 0.5)
        End If
    End Sub

    ''' <summary>
    ''' Stores the chosen paper size and rebuilds the preview, with the guard flag raised for the
    ''' whole update.
    ''' </summary>
    Private Sub cboPaperSizes_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sMsg As String = ""
        If Not (PrintHelpers.IsTocEnabled) Then
            Try
                Dim o As ComboItem = cboPaperSizes.SelectedItem
                PrintHelpers.IsTocEnabled = True

                ' The item's Value is converted to Integer and then treated as a PaperKind enum
                ' member, so an item value of 5 is stored as the PaperKind whose underlying value
                ' is 5.
                PrintHelpers.Config.PageSetup.PaperSize2 = CType(CInt(o.Value), System.Drawing.Printing.PaperKind)
                RebuildPreview()
                PrintHelpers.IsTocEnabled = False
            Catch ex As Exception
                PrintHelpers.ReportException(ex, sMsg)
                ' The flag is also cleared on failure. Without this, every guarded handler in the
                ' window would keep ignoring input after one failed update.
                PrintHelpers.IsTocEnabled = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes an orientation only when this button is checked, yet the preview is rebuilt in both
    ''' cases, including when the button is being unchecked.
    ''' </summary>
    Private Sub rbtnPageOrientationPortrait_Changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim sMsg As String = ""
        If Not (PrintHelpers.IsTocEnabled) Then
            Try
                If rbtnPageOrientationPortrait.IsChecked Then
                    PrintHelpers.Config.PageSetup.Orientation = PrintHelpers.PaperSource.PaperDefault
                End If
                RebuildPreview()

            Catch ex As Exception
                PrintHelpers.ReportException(ex, sMsg)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the portrait handler, storing PaperSource.PaperCustom as the orientation when this
    ''' button is checked.
    ''' </summary>
    Private Sub rbtnPageOrientationLandscape_Changed(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim sMsg As String = ""
        If Not (PrintHelpers.IsTocEnabled) Then
            Try
                If rbtnPageOrientationLandscape.IsChecked Then
                    PrintHelpers.Config.PageSetup.Orientation = PrintHelpers.PaperSource.PaperCustom
                End If
                RebuildPreview()

            Catch ex As Exception
                PrintHelpers.ReportException(ex, sMsg)
            End Try
        End If
    End Sub

#Region "Set Value Helper Functions"
    ''' <summary>
    ''' Each SetMargin helper exits at once while the guard is raised. Otherwise it raises the guard
    ''' and writes the new value, rebuilding the preview only when the value actually changes.
    ''' Setting the same value twice therefore costs no rebuild.
    ''' </summary>
    Private Sub SetMarginBottom(ByVal nMargin As Decimal)
        If PrintHelpers.IsTocEnabled Then Exit Sub

        PrintHelpers.IsTocEnabled = True
        ' Decimal comparison means that 1.0 and 1.00 count as equal, so no rebuild happens between
        ' them.
        If PrintHelpers.Config.PageSetup.Margins.Bottom <> nMargin Then
            PrintHelpers.Config.PageSetup.Margins.Bottom = nMargin
            RebuildPreview()
        End If
        PrintHelpers.IsTocEnabled = False
    End Sub
    Private Sub SetMarginLeft(ByVal nMargin As Decimal)
        If PrintHelpers.IsTocEnabled Then Exit Sub

        PrintHelpers.IsTocEnabled = True
        If PrintHelpers.Config.PageSetup.Margins.Left2 <> nMargin Then
            PrintHelpers.Config.PageSetup.Margins.Left2 = nMargin
            RebuildPreview()
        End If
        PrintHelpers.IsTocEnabled = False
    End Sub
    Private Sub SetMarginRight(ByVal nMargin As Decimal)
        If PrintHelpers.IsTocEnabled Then Exit Sub

        PrintHelpers.IsTocEnabled = True
        If PrintHelpers.Config.PageSetup.Margins.Right <> nMargin Then
            PrintHelpers.Config.PageSetup.Margins.Right = nMargin
            RebuildPreview()
        End If
        PrintHelpers.IsTocEnabled = False
    End Sub
    ''' <summary>
    ''' Same pattern as the other margin setters, applied to Top2.
    ''' </summary>
    Private Sub SetMarginTop(ByVal nMargin As Decimal)
        If PrintHelpers.IsTocEnabled Then Exit Sub
        PrintHelpers.IsTocEnabled = True
        If PrintHelpers.Config.PageSetup.Margins.Top2 <> nMargin Then
            PrintHelpers.Config.PageSetup.Margins.Top2 = nMargin
            RebuildPreview()
        End If
        PrintHelpers.IsTocEnabled = False
    End Sub
#End Region

    ''' <summary>
    ''' Stores the selected unit value in the config before converting the margins and regenerating
    ''' the preview. This handler does not raise the guard flag itself.
    ''' </summary>
    Private Sub cboMarginUnits_ValuesChanged(sender As Object, e As EventArgs)
        If Not PrintHelpers.IsTocEnabled Then
            Dim o As ComboItem = cboMarginUnits.SelectedItem
            PrintHelpers.Config.PageSetup.Margins.Units = o.Value

            ConvertMarginUnits()
            GeneratePreview(False)
        End If
    End Sub

    ''' <summary>
    ''' Updates the footer slot that matches the sender. Senders other than the three footer combo
    ''' boxes change nothing, and no preview rebuild happens here.
    ''' </summary>
    Private Sub FooterTextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not (PrintHelpers.IsTocEnabled) Then
            With PrintHelpers.Config.HeaderFooter.Footer
                Dim o As clsListItem
                If sender Is cboFooterLeft Then
                    o = cboFooterLeft.SelectedItem
                    ' No selected item means the box holds typed text. That text becomes the
                    ' slot's name and the path is set to "Custom"; a chosen item instead supplies
                    ' both its Text and its ID.
                    If o Is Nothing Then
                        .Left._nameValue = sender.Text()
                        .Left._pathValue = "Custom"
                    Else
                        .Left._nameValue = o.Text
                        .Left._pathValue = o.ID
                    End If
                ElseIf sender Is cboFooterCenter Then
                    o = cboFooterCenter.SelectedItem
                    If o Is Nothing Then
                        .Center._nameValue = sender.Text()
                        .Center._pathValue = "Custom"
                    Else
                        .Center._nameValue = o.Text
                        .Center._pathValue = o.ID
                    End If
                ElseIf sender Is cboFooterRight Then
                    o = cboFooterRight.SelectedItem
                    If o Is Nothing Then
                        .Right._nameValue = sender.Text()
                        .Right._pathValue = "Custom"
                    Else
                        .Right._nameValue = o.Text
                        .Right._pathValue = o.ID
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Works the same way as FooterTextChanged, but for the header slots and the header combo
    ''' boxes.
    ''' </summary>
    Private Sub HeaderTextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not (PrintHelpers.IsTocEnabled) Then
            With PrintHelpers.Config.HeaderFooter.Header
                Dim o As clsListItem
                If sender Is cboHeaderLeft Then
                    o = cboHeaderLeft.SelectedItem
                    If o Is Nothing Then
                        .Left._nameValue = sender.Text()
                        .Left._pathValue = "Custom"
                    Else
                        .Left._nameValue = o.Text
                        .Left._pathValue = o.ID
                    End If
                ElseIf sender Is cboHeaderCenter Then
                    o = cboHeaderCenter.SelectedItem
                    If o Is Nothing Then
                        .Center._nameValue = sender.Text()
                        .Center._pathValue = "Custom"
                    Else
                        .Center._nameValue = o.Text
                        .Center._pathValue = o.ID
                    End If
                ElseIf sender Is cboHeaderRight Then
                    o = cboHeaderRight.SelectedItem
                    If o Is Nothing Then
                        .Right._nameValue = sender.Text()
                        .Right._pathValue = "Custom"
                    Else
                        .Right._nameValue = o.Text
                        .Right._pathValue = o.ID
                    End If
                End If
            End With
        End If
    End Sub

End Class
End Namespace

#End If
