' Shows and edits the font and colour settings for each display item in the print options window,
' and rebuilds the preview after every change. RefreshDisplayItems fills the item list and
' _blocksCollection from the font manager. ShowFontItem copies the chosen item's settings into the
' name, size, bold and colour controls. Each edit handler writes a control's new value back into
' the font item collections and then calls RebuildPreview. ShowFontItem keeps
' PrintHelpers.IsCoverSheetEnabled set while it fills the controls, and the edit handlers check
' that flag so the filling is not written back. ColorUsing decides whether only CustomFontItems is
' edited (BySuppliedColor) or EditorFontItems is changed alongside it; InitializeComponents
' attaches the handlers last, so setting up the controls triggers none of them.
#Region " Imports "

Imports System.Drawing
Imports System.Drawing.Text

Imports BelveNex.PrintPreview

Imports CodePrinting

#End Region

Namespace VBAcodePrint

    Partial Friend Class PrintOptionsWindow
        Inherits System.Windows.Window

#Region " Class Level Variables "

#End Region

#Region " Event Handlers "

        ''' <summary>
        ''' Writes the chosen font name into the font entries of the selected display items. Outside
        ''' BySuppliedColor mode only SelectedItem (the first selected entry) is used, and it is
        ''' written to both EditorFontItems and CustomFontItems so the two stay matched. In
        ''' BySuppliedColor mode every selected item's CustomFontItems entry is changed.
        ''' </summary>
        Private Sub cboFontNames_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Dim li_item As Integer
            Dim lfntI_FontItem As clsFontItem
            Dim lfntM_FontItem As clsFontItem
            Dim lItem As ComboItem

            If PrintHelpers.IsTocEnabled Then Exit Sub
            If PrintHelpers.IsCoverSheetEnabled Then Exit Sub

            lfntM_FontItem = Nothing

            If PrintHelpers.Config.FontManager.ColorUsing <> enColorUsing.BySuppliedColor Then
                Dim lElement As Windows.Controls.ListBoxItem
                lElement = DirectCast(lstDisplayItems.SelectedItem, Windows.Controls.ListBoxItem)
                lItem = DirectCast(lElement.Content, ComboItem)
                If lItem IsNot Nothing Then
                    lfntI_FontItem = PrintHelpers.Config.FontManager.EditorFontItems.Font(lItem.Value)
                    ' LoadInstalledFonts fills this combo with family-name strings, so
                    ' SelectedValue is the name itself.
                    lfntI_FontItem.Name = CStr(cboFontNames.SelectedValue)
                    lfntM_FontItem = PrintHelpers.Config.FontManager.CustomFontItems.Font(lItem.Value)
                    lfntM_FontItem.Name = CStr(cboFontNames.SelectedValue)
                End If
            Else
                Dim lElement As Windows.Controls.ListBoxItem
                ' Each ListBoxItem's Content is a ComboItem whose Value is the FontFor key set by
                ' RefreshDisplayItems; that key is how the font collections are looked up.
                For Each lElement In lstDisplayItems.SelectedItems
                    lItem = DirectCast(lElement.Content, ComboItem)
                    lfntM_FontItem = PrintHelpers.Config.FontManager.CustomFontItems.Font(lItem.Value)
                    lfntM_FontItem.Name = CStr(cboFontNames.SelectedValue)
                Next

                ' If the last item edited is a code font, the name goes to every code font in
                ' _blocksCollection so code elements stay in one font. Each entry is fetched by
                ' calling a member of CustomFontItems by name, passing the FontFor key.
                ' With no item selected, no font item was edited.
                If lfntM_FontItem IsNot Nothing AndAlso lfntM_FontItem.isCodeFont Then
                    For li_item = 1 To _blocksCollection.Count
                        lfntM_FontItem = DirectCast(CallByName(PrintHelpers.Config.FontManager.CustomFontItems, EmbeddedStringTable.GetString(19739), CallType.Get, _blocksCollection.Item(li_item)), clsFontItem)
                        ' Entries that are not code fonts keep their own name.
                        If lfntM_FontItem.isCodeFont Then lfntM_FontItem.Name = CStr(cboFontNames.SelectedValue)
                    Next
                End If
            End If

            If PrintHelpers.IsCoverSheetEnabled Then Exit Sub

            ' The preview is rebuilt once, after every collection has been written, so it draws
            ' with all the changes at once.
            RebuildPreview()
        End Sub

        ''' <summary>
        ''' Applies the chosen size under the same selection and mode rules as
        ''' cboFontNames_SelectionChanged. A failure goes to ReportException instead of leaving the
        ''' handler.
        ''' </summary>
        Private Sub cboFontSizes_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Dim lsMethodName As String = ""
            Dim li_item As Integer
            Dim ldI_enum As IDictionaryEnumerator
            Dim lItem As ComboItem
            Dim lfntI_FontItem As clsFontItem
            Dim lfntM_FontItem As clsFontItem

            Try

                ' The log context is set before the guards, so it is set even when the handler
                ' returns early.
                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(13264), EmbeddedStringTable.GetString(26030), "")

                If PrintHelpers.IsTocEnabled Then Exit Sub
                If PrintHelpers.IsCoverSheetEnabled Then Exit Sub

                lfntM_FontItem = Nothing

                If PrintHelpers.Config.FontManager.ColorUsing <> enColorUsing.BySuppliedColor Then
                    Dim lElement As Windows.Controls.ListBoxItem
                    lElement = DirectCast(lstDisplayItems.SelectedItem, Windows.Controls.ListBoxItem)
                    lItem = DirectCast(lElement.Content, ComboItem)
                    If lItem IsNot Nothing Then
                        lfntI_FontItem = PrintHelpers.Config.FontManager.EditorFontItems.Font(lItem.Value)
                        ' The size combo holds the strings "2" to "32" added in
                        ' InitializeComponents, so picking "12" stores CInt("12") = 12.
                        lfntI_FontItem.Size = CInt(cboFontSizes.SelectedValue)
                        lfntM_FontItem = PrintHelpers.Config.FontManager.CustomFontItems.Font(lItem.Value)
                        lfntM_FontItem.Size = CInt(cboFontSizes.SelectedValue)
                    End If
                Else
                    ldI_enum = PrintHelpers.Config.FontManager.CustomFontItems.GetEnumerator
                    Dim lElement As Windows.Controls.ListBoxItem
                    For Each lElement In lstDisplayItems.SelectedItems
                        lItem = DirectCast(lElement.Content, ComboItem)
                        lfntM_FontItem = PrintHelpers.Config.FontManager.CustomFontItems.Font(lItem.Value)
                        lfntM_FontItem.Size = CInt(cboFontSizes.SelectedValue)
                    Next

                    ' Spreads the new size to all code fonts through _blocksCollection, the same
                    ' way the font-name handler spreads names, so code blocks share one size.
                    If lfntM_FontItem IsNot Nothing AndAlso lfntM_FontItem.isCodeFont Then
                        For li_item = 1 To _blocksCollection.Count
                            lfntM_FontItem = DirectCast(CallByName(PrintHelpers.Config.FontManager.CustomFontItems, EmbeddedStringTable.GetString(19739), CallType.Get, _blocksCollection.Item(li_item)), clsFontItem)
                            If lfntM_FontItem.isCodeFont Then lfntM_FontItem.Size = CInt(cboFontSizes.SelectedValue)
                        Next
                    End If
                End If

                If PrintHelpers.IsCoverSheetEnabled Then Exit Sub

                RebuildPreview()

            Catch ex As System.Exception
                PrintHelpers.ReportException(ex, lsMethodName)
            End Try
        End Sub

        ''' <summary>
        ''' Unlike the name and size handlers, this loops over every selected item in both modes.
        ''' Outside BySuppliedColor mode it writes both collections; in that mode it writes
        ''' CustomFontItems only.
        ''' </summary>
        Private Sub chkFontBold_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Dim lsMethodName As String = ""

            Try

                If PrintHelpers.IsTocEnabled Then Exit Sub
                ' While ShowFontItem fills the controls, their change events write nothing back.
                If PrintHelpers.IsCoverSheetEnabled Then Exit Sub

                Dim lfntM_FontItem As clsFontItem
                Dim lItem As ComboItem
                Dim lElement As Windows.Controls.ListBoxItem
                For Each lElement In lstDisplayItems.SelectedItems
                    lItem = DirectCast(lElement.Content, ComboItem)
                    If PrintHelpers.Config.FontManager.ColorUsing <> enColorUsing.BySuppliedColor Then
                        lfntM_FontItem = PrintHelpers.Config.FontManager.EditorFontItems.Font(lItem.Value)
                        ' IsChecked is a Nullable(Of Boolean), so .Value needs the box to be
                        ' two-state; an indeterminate Nothing would throw here and go to
                        ' ReportException.
                        lfntM_FontItem.Bold = chkFontBold.IsChecked.Value
                        lfntM_FontItem = PrintHelpers.Config.FontManager.CustomFontItems.Font(lItem.Value)
                        lfntM_FontItem.Bold = chkFontBold.IsChecked.Value
                    Else
                        lfntM_FontItem = PrintHelpers.Config.FontManager.CustomFontItems.Item(lItem.Value)
                        lfntM_FontItem.Bold = chkFontBold.IsChecked.Value
                    End If
                Next

                RebuildPreview()

            Catch ex As System.Exception
                PrintHelpers.ReportException(ex, lsMethodName)
            End Try
        End Sub

        ''' <summary>
        ''' Stores the checkbox state in ColorMode, shows the colour panel only while colour output
        ''' is on, then rebuilds the preview. It is attached to both Checked and Unchecked, so both
        ''' changes arrive here.
        ''' </summary>
        Private Sub chkOutputInColor_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs)
            If PrintHelpers.IsTocEnabled Then Exit Sub
            PrintHelpers.Config.FontManager.ColorMode = chkOutputInColor.IsChecked.Value
            If PrintHelpers.Config.FontManager.ColorMode Then
                pnlOutputInColor.Visibility = Windows.Visibility.Visible
            Else
                pnlOutputInColor.Visibility = Windows.Visibility.Collapsed
            End If

            RebuildPreview()
        End Sub

        ''' <summary>
        ''' Carries out the same steps as chkOutputInColor_Changed.
        ''' </summary>
        Private Sub chkOutputInColor_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
            If PrintHelpers.IsTocEnabled Then Exit Sub
            PrintHelpers.Config.FontManager.ColorMode = chkOutputInColor.IsChecked.Value
            If PrintHelpers.Config.FontManager.ColorMode Then
                pnlOutputInColor.Visibility = Windows.Visibility.Visible
            Else
                pnlOutputInColor.Visibility = Windows.Visibility.Collapsed
            End If

            RebuildPreview()
        End Sub

        ''' <summary>
        ''' Sets the background colour of every selected item, receiving the colour from
        ''' clrFontBackground.ColorChanged.
        ''' </summary>
        Private Sub ApplyBackgroundColor(ByVal newColor As System.Drawing.Color)
            Dim lsMethodName As String = ""

            Try

                If PrintHelpers.IsTocEnabled Then Exit Sub
                ' While ShowFontItem fills the controls, their change events write nothing back.
                If PrintHelpers.IsCoverSheetEnabled Then Exit Sub

                Dim lfntM_FontItem As clsFontItem
                Dim lItem As ComboItem
                Dim lElement As Windows.Controls.ListBoxItem
                For Each lElement In lstDisplayItems.SelectedItems
                    lItem = DirectCast(lElement.Content, ComboItem)

                    If PrintHelpers.Config.FontManager.ColorUsing <> enColorUsing.BySuppliedColor Then
                        lfntM_FontItem = PrintHelpers.Config.FontManager.EditorFontItems.Item(lItem.Value)
                        ' Colours are stored as HTML strings: Color.FromArgb(255, 0, 128) becomes
                        ' "#FF0080", a known colour such as Color.Red becomes "Red", and alpha is
                        ' dropped. ShowFontItem turns the string back into a colour with
                        ' ParseColor.
                        lfntM_FontItem.Background = ColorTranslator.ToHtml(newColor)
                        lfntM_FontItem = PrintHelpers.Config.FontManager.CustomFontItems.Font(lItem.Value)
                        lfntM_FontItem.Background = ColorTranslator.ToHtml(newColor)
                    Else
                        lfntM_FontItem = PrintHelpers.Config.FontManager.CustomFontItems.Font(lItem.Value)
                        lfntM_FontItem.Background = ColorTranslator.ToHtml(newColor)
                    End If

                Next

                If PrintHelpers.IsCoverSheetEnabled Then Exit Sub

                RebuildPreview()

            Catch ex As System.Exception
                PrintHelpers.ReportException(ex, lsMethodName)
            End Try
        End Sub

        ''' <summary>
        ''' Sets the foreground colour of every selected item, called from
        ''' clrFontForeground.ColorChanged, using the same mode branching and HTML colour storage as
        ''' ApplyBackgroundColor.
        ''' </summary>
        Private Sub ApplyForegroundColor(ByVal newColor As System.Drawing.Color)
            Dim lsMethodName As String = ""

            Try

                If PrintHelpers.IsTocEnabled Then Exit Sub
                ' While ShowFontItem fills the controls, their change events write nothing back.
                If PrintHelpers.IsCoverSheetEnabled Then Exit Sub

                Dim lfntM_FontItem As clsFontItem
                Dim lItem As ComboItem
                Dim lElement As Windows.Controls.ListBoxItem
                For Each lElement In lstDisplayItems.SelectedItems
                    lItem = DirectCast(lElement.Content, ComboItem)
                    If PrintHelpers.Config.FontManager.ColorUsing <> enColorUsing.BySuppliedColor Then
                        lfntM_FontItem = PrintHelpers.Config.FontManager.EditorFontItems.Item(lItem.Value)
                        lfntM_FontItem.Foreground = ColorTranslator.ToHtml(newColor)
                        lfntM_FontItem = PrintHelpers.Config.FontManager.CustomFontItems.Font(lItem.Value)
                        lfntM_FontItem.Foreground = ColorTranslator.ToHtml(newColor)
                    Else
                        lfntM_FontItem = PrintHelpers.Config.FontManager.CustomFontItems.Font(lItem.Value)
                        lfntM_FontItem.Foreground = ColorTranslator.ToHtml(newColor)
                    End If
                Next

                If PrintHelpers.IsCoverSheetEnabled Then Exit Sub

                RebuildPreview()

            Catch ex As System.Exception
                PrintHelpers.ReportException(ex, lsMethodName)
            End Try
        End Sub

        ''' <summary>
        ''' Shows the settings of the first selected item but passes False so the preview is not
        ''' rebuilt, because no font value changed. An empty selection leaves the controls as they
        ''' were.
        ''' </summary>
        Private Sub lstDisplayItems_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Dim itemValue As ComboItem = Nothing
            Dim litem As Windows.Controls.ListBoxItem = DirectCast(lstDisplayItems.SelectedItem, Windows.Controls.ListBoxItem)

            If litem IsNot Nothing Then itemValue = DirectCast(litem.Content, ComboItem)

            If itemValue IsNot Nothing Then ShowFontItem(itemValue.Value, False)

        End Sub

#End Region

#Region " Private Methods "

        Private Sub InitializeComponents()
            Dim lsMethodName As String = ""

            Try

                PrintHelpers.Labels.ApplyToControls(Me, New Object() {lblDisplayItems, lblFontName, lblFontSize, chkFontBold, chkOutputInColor, lblFontForeground, lblFontBackground})

                LoadInstalledFonts()
                RefreshDisplayItems()

                Dim lText As ComboItem
                Dim litem As Windows.Controls.ListBoxItem

                With cboFontSizes
                    .Items.Clear()
                    For li_item As Integer = 2 To 32
                        .Items.Add(CStr(li_item))
                    Next

                    .SelectedIndex = 7
                End With

                litem = DirectCast(lstDisplayItems.Items(0), Windows.Controls.ListBoxItem)
                lText = DirectCast(litem.Content, ComboItem)
                ShowFontItem(lText.Value, PrintHelpers.IsTocEnabled = False)

                chkOutputInColor.IsChecked = PrintHelpers.Config.FontManager.ColorMode
                If PrintHelpers.Config.FontManager.ColorMode Then
                    pnlOutputInColor.Visibility = Windows.Visibility.Visible
                Else
                    pnlOutputInColor.Visibility = Windows.Visibility.Collapsed
                End If

                AddHandler cboFontNames.SelectionChanged, AddressOf cboFontNames_SelectionChanged
                AddHandler cboFontSizes.SelectionChanged, AddressOf cboFontSizes_SelectionChanged
                AddHandler chkFontBold.Checked, AddressOf chkFontBold_CheckedChanged
                AddHandler chkFontBold.Unchecked, AddressOf chkFontBold_CheckedChanged
                AddHandler clrFontBackground.ColorChanged, AddressOf ApplyBackgroundColor
                AddHandler clrFontForeground.ColorChanged, AddressOf ApplyForegroundColor
                AddHandler lstDisplayItems.SelectionChanged, AddressOf lstDisplayItems_SelectionChanged
                AddHandler chkOutputInColor.Checked, AddressOf chkOutputInColor_Changed
                AddHandler chkOutputInColor.Unchecked, AddressOf chkOutputInColor_Changed

            Catch ex As System.Exception
                PrintHelpers.ReportException(ex, lsMethodName)
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds the display list and _blocksCollection from CurrentFontItems. The list is
        ''' ordered by ID, while _blocksCollection holds each FontFor key for the code-font loops in
        ''' the name and size handlers.
        ''' </summary>
        Private Sub RefreshDisplayItems()
            Dim lcollCodeItemsSorted As SortedList = New SortedList()
            Dim li_item As Integer
            With lstDisplayItems
                .Items.Clear()

                Dim lenum_item As IDictionaryEnumerator
                Dim lfntItem As clsFontItem
                lenum_item = PrintHelpers.Config.FontManager.CurrentFontItems.GetEnumerator()
                ' Count is read once when the loop starts, and each pass removes the current first
                ' entry. With 3 entries the loop runs 3 times and leaves the collection empty.
                For li_item = 1 To _blocksCollection.Count
                    _blocksCollection.Remove(1)
                    PrintHelpers.ProcessPendingEvents()
                Next
                While lenum_item.MoveNext
                    lfntItem = DirectCast(lenum_item.Value, clsFontItem)
                    ' The FontFor string is both item and key, so entries can be read by 1-based
                    ' position, as the handlers do, or by key.
                    _blocksCollection.Add((lfntItem.FontFor), lfntItem.FontFor, Nothing, Nothing)
                    ' SortedList orders entries by ID. A duplicate ID makes Add throw
                    ' ArgumentException, which leaves the method before any list entries are
                    ' added.
                    lcollCodeItemsSorted.Add((lfntItem.ID), lfntItem)
                    PrintHelpers.ProcessPendingEvents()
                End While

                For li_item = 0 To lcollCodeItemsSorted.Count - 1
                    lfntItem = DirectCast(lcollCodeItemsSorted.GetByIndex(li_item), clsFontItem)
                    Dim lListBoxItem As Windows.Controls.ListBoxItem = New Windows.Controls.ListBoxItem
                    ' Shows DisplayName in the list and keeps FontFor as the Value that the
                    ' handlers and ShowFontItem use as the lookup key.
                    lListBoxItem.Content = New ComboItem(lfntItem.DisplayName, lfntItem.FontFor)
                    .Items.Add(lListBoxItem)
                    PrintHelpers.ProcessPendingEvents()
                Next

                ' A non-empty list always starts with its first item selected; an empty source
                ' leaves no selection.
                If .Items.Count > 0 Then .SelectedIndex = 0
            End With
        End Sub

        ''' <summary>
        ''' Fills the font-name combo with the name of each font family installed on the machine, in
        ''' the order InstalledFontCollection returns them.
        ''' </summary>
        Private Sub LoadInstalledFonts()
            Dim lInstalledFonts As New InstalledFontCollection()
            Dim li_item1 As Integer

            cboFontNames.Items.Clear()

            For li_item1 = 0 To lInstalledFonts.Families.Length - 1
                ' A family that throws while being read or added is skipped, and the remaining
                ' families still load.
                Try
                    cboFontNames.Items.Add(lInstalledFonts.Families(li_item1).Name)
                Catch ex1 As Exception

                End Try
            Next

        End Sub

        ''' <summary>
        ''' Copies one item's font settings into the edit controls. It reads from the collection
        ''' that matches the colour mode and rebuilds the preview only when updatePreview is True.
        ''' </summary>
        Private Sub ShowFontItem(ByVal csFontFor As String, Optional ByVal updatePreview As Boolean = True)
            Dim lfnt_setFont As clsFontItem
            Dim lfnt_font As String
            Dim lsMethodName As String = ""

            Try

                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(13264), EmbeddedStringTable.GetString(26089), "")

                ' A call made while a fill is already running returns at once, so the fills cannot
                ' nest.
                If PrintHelpers.IsCoverSheetEnabled Then Exit Sub

                ' Kept set until the end of the fill; the control assignments below raise change
                ' events that the edit handlers then ignore.
                PrintHelpers.IsCoverSheetEnabled = True

                ' Reads from the same collection the edit handlers treat as primary in each mode,
                ' so the controls show what an edit will change.
                If PrintHelpers.Config.FontManager.ColorUsing = enColorUsing.BySuppliedColor Then
                    lfnt_setFont = PrintHelpers.Config.FontManager.CustomFontItems.Font(csFontFor)
                Else
                    lfnt_setFont = PrintHelpers.Config.FontManager.EditorFontItems.Font(csFontFor)
                End If

                lfnt_font = Trim$(lfnt_setFont.Name)
                ' The stored name is trimmed before the lookup, and IndexOf returns -1 for a font
                ' that is not installed. The fallback then selects the first installed family.
                cboFontNames.SelectedIndex = cboFontNames.Items.IndexOf(lfnt_font)
                If cboFontNames.SelectedIndex = -1 Then cboFontNames.SelectedIndex = 0

                lfnt_font = CStr(lfnt_setFont.Size)
                ' Size 12 becomes "12", found at index 10 of "2" to "32". A size outside that
                ' range, such as 40, gives -1, which clears the selection with no fallback.
                cboFontSizes.SelectedIndex = cboFontSizes.Items.IndexOf(lfnt_font)

                chkFontBold.IsChecked = lfnt_setFont.Bold

                ' ParseColor reads back the HTML strings that ApplyForegroundColor and
                ' ApplyBackgroundColor store.
                clrFontForeground.Color = PrintHelpers.ParseColor(lfnt_setFont.Foreground)
                clrFontBackground.Color = PrintHelpers.ParseColor(lfnt_setFont.Background)

                ' ShowDisabled turns off the labels, combos and checkboxes for items whose font
                ' settings are shown but not meant to be edited.
                lblFontName.IsEnabled = Not (lfnt_setFont.ShowDisabled)
                cboFontNames.IsEnabled = Not (lfnt_setFont.ShowDisabled)
                lblFontSize.IsEnabled = Not (lfnt_setFont.ShowDisabled)
                cboFontSizes.IsEnabled = Not (lfnt_setFont.ShowDisabled)
                chkFontBold.IsEnabled = Not (lfnt_setFont.ShowDisabled)
                chkOutputInColor.IsEnabled = Not (lfnt_setFont.ShowDisabled)
                lblFontForeground.IsEnabled = Not (lfnt_setFont.ShowDisabled)
                lblFontBackground.IsEnabled = Not (lfnt_setFont.ShowDisabled)
                chkOutputInColor.IsEnabled = Not (lfnt_setFont.ShowDisabled)

                ' Pending events are handled while the flag is still set, so any change events
                ' they deliver are ignored by the edit handlers.
                PrintHelpers.ProcessPendingEvents()

                ' InitializeComponents passes True only when IsTocEnabled is off, and list
                ' selection always passes False.
                If updatePreview Then RebuildPreview()

                ' Clearing the flag lets later user changes in the controls be written back again.
                PrintHelpers.IsCoverSheetEnabled = False

            Catch ex As System.Exception
                PrintHelpers.ReportException(ex, lsMethodName)
            End Try
        End Sub

#End Region

    End Class

End Namespace
