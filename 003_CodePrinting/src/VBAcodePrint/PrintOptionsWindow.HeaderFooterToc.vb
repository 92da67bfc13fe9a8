' Sets up the header/footer, component-type and table-of-contents sections of the print options
' window and keeps them in step with the shared PrintHelpers.Config settings. Each Initialize
' method applies label text, loads the controls, and copies the stored settings into them. Most
' change handlers are attached with AddHandler only after those values are loaded, and each change
' is then written straight back to Config. The component types are an ordered collection shown in
' lstComponentTypes. The move buttons reorder it in place, and BuildComponentTypeList joins it
' back into the EnabledComponents string that InitializeComponentTypeOptions splits on load.
Imports System.Windows
Imports System.Windows.Controls
Imports CodePrinting

Namespace VBAcodePrint
Partial Friend Class PrintOptionsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Builds one master list of clsListItem entries in cboHeaderLeft and copies those same
    ''' instances into the other five combos. It then sorts all six, shows the stored header and
    ''' footer choices, and only afterwards attaches the change handlers.
    ''' </summary>
    Private Sub InitializeHeaderFooterOptions()
        Const cThisMethod As String = ""
        Try
            ' Applies label text to both group boxes and all six position labels before any list
            ' is filled.
            PrintHelpers.Labels.ApplyToControls(Me, grpHeader, grpFooter, lblHeaderLeft, lblHeaderCenter, lblHeaderRight, _
                        lblFooterLeft, lblFooterCenter, lblFooterRight)
            ' Each holds Left, Center and Right entries whose _nameValue is the text shown in the
            ' matching combo.
            Dim headerRefs As PrintHelpers.ProjectRefs
            Dim footerRefs As PrintHelpers.SourceRefs

            ' Each item pairs a display text looked up through Labels.ReadText with a stored
            ' value. Most entries use the same table string for both, but two use a value that
            ' differs from their lookup key.
            With cboHeaderLeft
                .Items.Clear()
                ' DisplayMemberPath names the clsListItem property shown in the drop-down. The
                ' same path is used as the sort key further down.
                .DisplayMemberPath = EmbeddedStringTable.GetString(12195)
                .Items.Add(New clsListItem(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(16417)), EmbeddedStringTable.GetString(16417)))
                .Items.Add(New clsListItem(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(16543)), EmbeddedStringTable.GetString(16543)))
                .Items.Add(New clsListItem(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(22575)), EmbeddedStringTable.GetString(26258)))
                .Items.Add(New clsListItem(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(16285)), EmbeddedStringTable.GetString(26345)))
                .Items.Add(New clsListItem(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(16807)), EmbeddedStringTable.GetString(16807)))
                .Items.Add(New clsListItem(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(22100)), EmbeddedStringTable.GetString(22100)))
                .Items.Add(New clsListItem(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(22145)), EmbeddedStringTable.GetString(22145)))
                .Items.Add(New clsListItem(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(22198)), EmbeddedStringTable.GetString(22198)))
                .Items.Add(New clsListItem(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(22252)), EmbeddedStringTable.GetString(22252)))
                .Items.Add(New clsListItem(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(16681)), EmbeddedStringTable.GetString(16681)))
                .Items.Add(New clsListItem(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(16150)), EmbeddedStringTable.GetString(16150)))
            End With

            ' The other five combos are emptied first, so running this method again does not
            ' append a second copy of every item.
            With cboHeaderCenter
                .Items.Clear()
            End With
            With cboHeaderRight
                .Items.Clear()
            End With
            With cboFooterLeft
                .Items.Clear()
            End With
            With cboFooterCenter
                .Items.Clear()
            End With
            With cboFooterRight
                .Items.Clear()
            End With

            ' Reads cboHeaderLeft in insertion order, because sorting is only added after this
            ' loop. Each of the other five combos receives the same object references, giving all
            ' six combos the same eleven entries.
            For i As Integer = 0 To cboHeaderLeft.Items.Count - 1

                Dim listItem As clsListItem = CType(cboHeaderLeft.Items.Item(i), clsListItem)

                With cboHeaderCenter
                    .DisplayMemberPath = EmbeddedStringTable.GetString(12195)
                    Dim idx As Integer = .Items.Add(listItem)
                End With
                With cboHeaderRight
                    .DisplayMemberPath = EmbeddedStringTable.GetString(12195)
                    Dim idx As Integer = .Items.Add(listItem)
                End With
                With cboFooterLeft
                    .DisplayMemberPath = EmbeddedStringTable.GetString(12195)
                    Dim idx As Integer = .Items.Add(listItem)
                End With
                With cboFooterCenter
                    .DisplayMemberPath = EmbeddedStringTable.GetString(12195)
                    .Items.Add(listItem)
                End With
                With cboFooterRight
                    .DisplayMemberPath = EmbeddedStringTable.GetString(12195)
                    .Items.Add(listItem)
                End With
            Next
            ' A single ascending SortDescription on the display property is shared by all six item
            ' collections.
            Dim l As New System.ComponentModel.SortDescription(EmbeddedStringTable.GetString(12195), System.ComponentModel.ListSortDirection.Ascending)

            cboHeaderLeft.Items.SortDescriptions.Add(l)
            cboHeaderCenter.Items.SortDescriptions.Add(l)
            cboHeaderRight.Items.SortDescriptions.Add(l)
            cboFooterLeft.Items.SortDescriptions.Add(l)
            cboFooterCenter.Items.SortDescriptions.Add(l)
            cboFooterRight.Items.SortDescriptions.Add(l)

            ' Stored choices are restored by matching their text, not by index, so the sorted
            ' order does not affect which entry appears.
            headerRefs = PrintHelpers.Config.HeaderFooter.Header
            cboHeaderLeft.Text = headerRefs.Left._nameValue
            cboHeaderCenter.Text = headerRefs.Center._nameValue
            cboHeaderRight.Text = headerRefs.Right._nameValue

            footerRefs = PrintHelpers.Config.HeaderFooter.Footer
            cboFooterLeft.Text = footerRefs.Left._nameValue
            cboFooterCenter.Text = footerRefs.Center._nameValue
            cboFooterRight.Text = footerRefs.Right._nameValue

            ' Attached after the Text assignments above, so restoring the saved values does not
            ' run HeaderTextChanged or FooterTextChanged.
            AddHandler cboFooterCenter.SelectionChanged, AddressOf FooterTextChanged
            AddHandler cboFooterLeft.SelectionChanged, AddressOf FooterTextChanged
            AddHandler cboFooterRight.SelectionChanged, AddressOf FooterTextChanged
            AddHandler cboHeaderCenter.SelectionChanged, AddressOf HeaderTextChanged
            AddHandler cboHeaderLeft.SelectionChanged, AddressOf HeaderTextChanged
            AddHandler cboHeaderRight.SelectionChanged, AddressOf HeaderTextChanged

            ' TextChangedEvent is a routed event raised by the combo's text box part. Listening
            ' for it on the combo also catches typed text, which SelectionChanged alone would
            ' miss.
            cboHeaderLeft.AddHandler(Primitives.TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf HeaderTextChanged))
            cboHeaderCenter.AddHandler(Primitives.TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf HeaderTextChanged))
            cboHeaderRight.AddHandler(Primitives.TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf HeaderTextChanged))
            cboFooterLeft.AddHandler(Primitives.TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf FooterTextChanged))
            cboFooterCenter.AddHandler(Primitives.TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf FooterTextChanged))
            cboFooterRight.AddHandler(Primitives.TextBoxBase.TextChangedEvent, New TextChangedEventHandler(AddressOf FooterTextChanged))

            cboHeaderLeft.Focus()
        Catch ex As Exception
            ' cThisMethod is passed as the context for the exception report.
            PrintHelpers.ReportException(ex, cThisMethod)
        End Try
    End Sub

    Private Sub InitializeComponentTypeOptions()
        Const cThisMethod As String = ""
        Try
            PrintHelpers.Labels.ApplyToControls(Me, lblComponentTypestHeader, chkSortComponentsByName, chkSortMembersByName)
            Dim arr() As String = PrintHelpers.Config.ExportSettings.EnabledComponents.Split(";"c)

            With ComponentTypes
                .Clear()
                For Each s As String In arr
                    .Add(s)
                Next
            End With

            lstComponentTypes.ItemsSource = ComponentTypes

            chkSortComponentsByName.IsChecked = PrintHelpers.Config.ExportSettings.SortComponentsByName
            chkSortMembersByName.IsChecked = PrintHelpers.Config.ExportSettings.SortMembersByName

            AddHandler chkSortComponentsByName.Checked, AddressOf chkSortComponentsByName_Changed
            AddHandler chkSortComponentsByName.Unchecked, AddressOf chkSortComponentsByName_Changed
            AddHandler chkSortMembersByName.Checked, AddressOf chkSortMembersByName_Changed
            AddHandler chkSortMembersByName.Unchecked, AddressOf chkSortMembersByName_Changed

            AddHandler lstComponentTypes.SelectionChanged, AddressOf BuildComponentTypeList

            lstComponentTypes.Focus()

        Catch ex As Exception
            PrintHelpers.ReportException(ex, cThisMethod)
        End Try
    End Sub
    ''' <summary>
    ''' Moves the selected component type one place up and keeps it selected. For example, with
    ''' [A,B,C,D] and index 2, C is removed and reinserted at 1, giving [A,C,B,D] with index 1
    ''' selected. Index 0 cannot move, and nothing happens when no item is selected.
    ''' </summary>
    Private Sub up_click(sender As Object, e As RoutedEventArgs) Handles btnComponentMoveUp.Click
        Dim idx As Integer = Me.lstComponentTypes.SelectedIndex
        If idx <> -1 Then
            If idx > 0 Then
                Dim s As String = ComponentTypes(idx)
                ComponentTypes.RemoveAt(idx)
                ComponentTypes.Insert(idx - 1, s)
                lstComponentTypes.SelectedIndex = idx - 1
            End If
            ' Runs whenever an item is selected, even when the item was already at the top and
            ' nothing moved.
            PrintHelpers.ProcessPendingEvents()
        Else
        End If
    End Sub
    ''' <summary>
    ''' Mirror of up_click. The bounds check stops the last item from moving: with Count 4 and index
    ''' 3, 3+1 &lt; 4 is false.
    ''' </summary>
    Private Sub down_click(sender As Object, e As RoutedEventArgs) Handles btnComponentMoveDown.Click
        Dim idx As Integer = Me.lstComponentTypes.SelectedIndex
        If idx <> -1 Then
            If (idx + 1) < ComponentTypes.Count Then
                Dim s As String = ComponentTypes(idx)
                ComponentTypes.RemoveAt(idx)
                ComponentTypes.Insert(idx + 1, s)
                lstComponentTypes.SelectedIndex = idx + 1
            End If
            PrintHelpers.ProcessPendingEvents()
        Else
        End If
    End Sub
    ''' <summary>
    ''' IsChecked is a nullable Boolean. Reading .Value assumes the box is in a checked or unchecked
    ''' state, never indeterminate.
    ''' </summary>
    Private Sub chkSortComponentsByName_Changed(sender As Object, e As RoutedEventArgs) Handles chkSortComponentsByName.Checked
        PrintHelpers.Config.ExportSettings.SortComponentsByName = chkSortComponentsByName.IsChecked.Value
    End Sub

    ''' <summary>
    ''' Stores the member-sorting choice in the same ExportSettings object that
    ''' InitializeComponentTypeOptions reads.
    ''' </summary>
    Private Sub chkSortMembersByName_Changed(sender As Object, e As RoutedEventArgs) Handles chkSortMembersByName.Checked
        PrintHelpers.Config.ExportSettings.SortMembersByName = chkSortMembersByName.IsChecked.Value

    End Sub

    ''' <summary>
    ''' Joins ComponentTypes in their current displayed order, putting the table's separator string
    ''' between neighbours. For example, [A,B,C] becomes A, separator, B, separator, C. An empty
    ''' collection yields an empty string. Because no separator is added while s is still empty,
    ''' leading empty entries contribute nothing.
    ''' </summary>
    Private Sub BuildComponentTypeList()
        Dim s As String = ""
        For i As Integer = 0 To Me.ComponentTypes.Count - 1
            Dim item As String = ComponentTypes.Item(i)
            If s = "" Then
                s += item
            Else
                s = s + EmbeddedStringTable.GetString(5212) + item
            End If
        Next

        ' Overwrites the shared setting, so the next call to InitializeComponentTypeOptions splits
        ' this string back into the list.
        PrintHelpers.Config.ExportSettings.EnabledComponents = s
    End Sub

    ''' <summary>
    ''' Loads the four TOC check boxes from Config. The three sub-options are enabled only while
    ''' OutputTOC is on, and the handlers are attached after the initial values are set.
    ''' </summary>
    Private Sub InitializeTocOptions()
        PrintHelpers.Labels.ApplyToControls(Me, chkOutputTOC, chkTocIncludeMethods, chkTocIncludeProperties, chkTOCSortMethodsAndProperties)

        chkOutputTOC.IsChecked = PrintHelpers.Config.TableOfContents.OutputTOC
        chkTocIncludeMethods.IsChecked = PrintHelpers.Config.TableOfContents.TOCIncludeMethods
        chkTocIncludeProperties.IsChecked = PrintHelpers.Config.TableOfContents.TOCIncludeProperties
        chkTOCSortMethodsAndProperties.IsChecked = PrintHelpers.Config.TableOfContents.TOCSortMethodsAndProperties
        ' Enabling follows the stored OutputTOC value, so the sub-options start greyed out
        ' whenever no TOC is to be output.
        chkTocIncludeMethods.IsEnabled = PrintHelpers.Config.TableOfContents.OutputTOC
        chkTocIncludeProperties.IsEnabled = PrintHelpers.Config.TableOfContents.OutputTOC
        chkTOCSortMethodsAndProperties.IsEnabled = PrintHelpers.Config.TableOfContents.OutputTOC

        AddHandler chkOutputTOC.Checked, AddressOf chkOutputTOC_Changed
        AddHandler chkOutputTOC.Unchecked, AddressOf chkOutputTOC_Changed

        AddHandler chkTocIncludeMethods.Checked, AddressOf chkTOCIncludeMethods_Changed
        AddHandler chkTocIncludeMethods.Unchecked, AddressOf chkTOCIncludeMethods_Changed

        AddHandler chkTocIncludeProperties.Checked, AddressOf chkTOCIncludeProperties_Changed
        AddHandler chkTocIncludeProperties.Unchecked, AddressOf chkTOCIncludeProperties_Changed

        AddHandler chkTOCSortMethodsAndProperties.Checked, AddressOf chkTOCSortMethodsAndProperties_Changed
        AddHandler chkTOCSortMethodsAndProperties.Unchecked, AddressOf chkTOCSortMethodsAndProperties_Changed

        chkOutputTOC.Focus()
    End Sub

    ''' <summary>
    ''' Stores the new OutputTOC state, then re-derives the enabled state of the three sub-options
    ''' from the stored value. None of this runs when PrintHelpers.IsTocEnabled is True.
    ''' </summary>
    Private Sub chkOutputTOC_Changed(sender As Object, e As RoutedEventArgs)
        Const cThisMethod As String = ""
        If Not (PrintHelpers.IsTocEnabled = True) Then
            Try
                PrintHelpers.Config.TableOfContents.OutputTOC = chkOutputTOC.IsChecked.Value

                ' Reads the value back from Config rather than from the check box, so the enabled
                ' state always matches what was saved.
                chkTocIncludeMethods.IsEnabled = PrintHelpers.Config.TableOfContents.OutputTOC
                chkTocIncludeProperties.IsEnabled = PrintHelpers.Config.TableOfContents.OutputTOC
                chkTOCSortMethodsAndProperties.IsEnabled = PrintHelpers.Config.TableOfContents.OutputTOC
            Catch ex As Exception
                PrintHelpers.ReportException(ex, cThisMethod)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes TOCIncludeMethods under the same IsTocEnabled guard as chkOutputTOC_Changed.
    ''' </summary>
    Private Sub chkTOCIncludeMethods_Changed(sender As Object, e As RoutedEventArgs)
        Const cThisMethod As String = ""
        If Not (PrintHelpers.IsTocEnabled = True) Then
            Try
                PrintHelpers.Config.TableOfContents.TOCIncludeMethods = chkTocIncludeMethods.IsChecked.Value

            Catch ex As Exception
                PrintHelpers.ReportException(ex, cThisMethod)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Writes TOCIncludeProperties under the same IsTocEnabled guard.
    ''' </summary>
    Private Sub chkTOCIncludeProperties_Changed(sender As Object, e As RoutedEventArgs)
        Const cThisMethod As String = ""
        If Not (PrintHelpers.IsTocEnabled = True) Then
            Try
                PrintHelpers.Config.TableOfContents.TOCIncludeProperties = chkTocIncludeProperties.IsChecked.Value

            Catch ex As Exception
                PrintHelpers.ReportException(ex, cThisMethod)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes TOCSortMethodsAndProperties under the same IsTocEnabled guard.
    ''' </summary>
    Private Sub chkTOCSortMethodsAndProperties_Changed(sender As Object, e As RoutedEventArgs)
        Const cThisMethod As String = ""
        If Not (PrintHelpers.IsTocEnabled = True) Then
            Try
                PrintHelpers.Config.TableOfContents.TOCSortMethodsAndProperties = chkTOCSortMethodsAndProperties.IsChecked.Value
            Catch ex As Exception
                PrintHelpers.ReportException(ex, cThisMethod)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Lets the user choose a watermark file through a Windows Forms open dialog. Only on OK is the
    ''' chosen path stored in Config and shown in txtWatermarkFilename; cancelling leaves both
    ''' unchanged.
    ''' </summary>
    Private Sub btnBrowseWatermark_Click(sender As Object, e As RoutedEventArgs)
        Const cThisMethod As String = ""
        Dim cSettingName As String = EmbeddedStringTable.GetString(26412)

        Try

            ' Sets the log context before the dialog opens, so any failure reported below carries
            ' the setting name.
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(13264), cSettingName, "")

            Dim ofd As New Windows.Forms.OpenFileDialog
            With ofd
                .ReadOnlyChecked = True
                .Filter = PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(26461))
                ' FilterIndex is one-based, so 2 selects the second description and pattern pair
                ' in the Filter string.
                .FilterIndex = 2
                .Title = PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, EmbeddedStringTable.GetString(26502))
                ' Clearing FileName makes the dialog open with no preselected file.
                .FileName = ""
                ' RestoreDirectory makes the dialog put the process's current directory back after
                ' it closes.
                .RestoreDirectory = True

                If .ShowDialog = Windows.Forms.DialogResult.OK Then
                    PrintHelpers.Config.Watermark.WatermarkFilename = .FileName
                    txtWatermarkFilename.Text = .FileName
                End If
            End With
        Catch ex As Exception
            ' Dialog or configuration errors are reported instead of being propagated out of the
            ' click handler.
            PrintHelpers.ReportException(ex, cThisMethod)
        End Try
    End Sub

End Class
End Namespace
