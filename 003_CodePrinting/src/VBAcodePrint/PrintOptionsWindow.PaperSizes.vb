' Sets up the page-setup part of the print options window from the saved PrintHelpers.Config: it
' fills the paper-size list from the selected printer, selects the saved paper size, orientation
' and margin unit, and loads the four margin boxes. InitializeControls fills each list before
' selecting from it, and sets every value before attaching the change handlers, so those first
' assignments don't reach the handlers. ConvertMarginUnits rescales the four margins when the unit
' in the config changes and writes the results back to the config.
Imports System.Drawing.Printing
Imports System.Windows.Controls
Imports CodePrinting

Namespace VBAcodePrint
Partial Friend Class PrintOptionsWindow
    Inherits System.Windows.Window

    Private Sub InitializeControls()
        Dim sThisProcName As String = ""
        Try
#Region "Unit Code"
            ' Labels are applied first, then the paper sizes are loaded, because SelectPaperSize
            ' can only pick from items already in cboPaperSizes.
            PrintHelpers.Labels.ApplyToControls(Me, {lblPaperSize, lblOrientation, rbtnPageOrientationPortrait, rbtnPageOrientationLandscape, lblUnits})

            LoadPaperSizes()

            SelectPaperSize(PrintHelpers.Config.PageSetup.PaperSize2)

            ' Any saved orientation other than Landscape2 falls through to portrait.
            Select Case PrintHelpers.Config.PageSetup.Orientation
                Case PrintHelpers.PaperSource.Landscape2
                    rbtnPageOrientationLandscape.IsChecked = True
                    Exit Select
                Case Else
                    rbtnPageOrientationPortrait.IsChecked = True
            End Select

            ' Each margin box starts with a range of 0 to 20, steps of 0.01 and two decimals;
            ' these limits are what the saved values are checked against below.
            With txtMarginTop
                .DecimalPlaces = 2
                .Minimum = 0D
                .Maximum = 20
                .Increment = 0.01D
                .Value = 0.5D
            End With

            With txtMarginBottom
                .DecimalPlaces = 2
                .Minimum = 0D
                .Maximum = 20
                .Increment = 0.01D
                .Value = 0.5D
            End With

            With txtMarginLeft
                .DecimalPlaces = 2
                .Minimum = 0D
                .Maximum = 20
                .Increment = 0.01D
                .Value = 0.5D
            End With

            With txtMarginRight
                .DecimalPlaces = 2
                .Minimum = 0D
                .Maximum = 20
                .Increment = 0.01D
                .Value = 0.5D
            End With

            ' The unit list is rebuilt with exactly two items, and the first is selected as a
            ' default before SelectMarginUnit looks for the saved unit.
            With cboMarginUnits
                .Items.Clear()
                PrintHelpers.ProcessPendingEvents()
                .Items.Add(New ComboItem(PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(26136)), EmbeddedStringTable.GetString(2396)))
                .Items.Add(New ComboItem(PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(26149)), EmbeddedStringTable.GetString(17314)))
                .SelectedIndex = 0
            End With

            SelectMarginUnit(PrintHelpers.Config.PageSetup.Margins.Units)

            ' A saved margin outside the box's range is replaced by the box's Minimum, and that
            ' value is also written back to the config. For example, a saved Top2 of 25 is above
            ' 20, so both Top2 and the box become 0.
            If (PrintHelpers.Config.PageSetup.Margins.Top2 >= txtMarginTop.Minimum) And (PrintHelpers.Config.PageSetup.Margins.Top2 <= txtMarginTop.Maximum) Then
                txtMarginTop.Value = PrintHelpers.Config.PageSetup.Margins.Top2
            Else
                PrintHelpers.Config.PageSetup.Margins.Top2 = txtMarginTop.Minimum
                txtMarginTop.Value = PrintHelpers.Config.PageSetup.Margins.Top2
            End If

            If (PrintHelpers.Config.PageSetup.Margins.Bottom >= txtMarginBottom.Minimum) And (PrintHelpers.Config.PageSetup.Margins.Bottom <= txtMarginBottom.Maximum) Then
                txtMarginBottom.Value = PrintHelpers.Config.PageSetup.Margins.Bottom
            Else
                PrintHelpers.Config.PageSetup.Margins.Bottom = txtMarginBottom.Minimum
                txtMarginBottom.Value = PrintHelpers.Config.PageSetup.Margins.Bottom
            End If

            If (PrintHelpers.Config.PageSetup.Margins.Left2 >= txtMarginLeft.Minimum) And (PrintHelpers.Config.PageSetup.Margins.Left2 <= txtMarginLeft.Maximum) Then
                txtMarginLeft.Value = PrintHelpers.Config.PageSetup.Margins.Left2
            Else
                PrintHelpers.Config.PageSetup.Margins.Left2 = txtMarginLeft.Minimum
                txtMarginLeft.Value = PrintHelpers.Config.PageSetup.Margins.Left2
            End If

            If (PrintHelpers.Config.PageSetup.Margins.Right >= txtMarginRight.Minimum) And (PrintHelpers.Config.PageSetup.Margins.Right <= txtMarginRight.Maximum) Then
                txtMarginRight.Value = PrintHelpers.Config.PageSetup.Margins.Right
            Else
                PrintHelpers.Config.PageSetup.Margins.Right = txtMarginRight.Minimum
                txtMarginRight.Value = PrintHelpers.Config.PageSetup.Margins.Right
            End If

            ' Each value is raised and lowered by 0.1 while no ValueChanged handler is attached
            ' yet, so these steps don't reach SetMarginTop and the other margin handlers.
            txtMarginTop.Value += 0.1D
            txtMarginTop.Value -= 0.1D

            txtMarginBottom.Value += 0.1D
            txtMarginBottom.Value -= 0.1D

            txtMarginLeft.Value += 0.1D
            txtMarginLeft.Value -= 0.1D

            txtMarginRight.Value += 0.1D
            txtMarginRight.Value -= 0.1D

            ApplyMarginLimits()

            ' Handlers are attached only after all controls hold their starting values, so the
            ' setup above doesn't call back into them.
            AddHandler cboPaperSizes.SelectionChanged, AddressOf cboPaperSizes_SelectionChanged
            AddHandler txtMarginLeft.ValueChanged, AddressOf SetMarginLeft
            AddHandler txtMarginRight.ValueChanged, AddressOf SetMarginRight
            AddHandler txtMarginTop.ValueChanged, AddressOf SetMarginTop
            AddHandler txtMarginBottom.ValueChanged, AddressOf SetMarginBottom
            AddHandler cboMarginUnits.SelectionChanged, AddressOf cboMarginUnits_ValuesChanged
            AddHandler rbtnPageOrientationPortrait.Checked, AddressOf rbtnPageOrientationPortrait_Changed
            AddHandler rbtnPageOrientationLandscape.Checked, AddressOf rbtnPageOrientationLandscape_Changed

            cboPaperSizes.Focus()
#End Region
        Catch ex As Exception
            PrintHelpers.ReportException(ex, sThisProcName)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the unit item whose Value equals Unit, or the first item if none matches.
    ''' </summary>
    Private Sub SelectMarginUnit(ByVal Unit As String)
        Dim i As Int32
        'first loop through and see if the custom value is in the list
        For i = 0 To cboMarginUnits.Items.Count - 1
            If CType(cboMarginUnits.Items(i), ComboItem).Value = Unit Then
                Exit For
            End If
        Next

        ' When nothing matches, the For loop ends with i one past the last index. For example,
        ' with 2 items i ends at 2, so it falls back to 0. With an empty list i is 0, but no index
        ' is set.
        If i = cboMarginUnits.Items.Count Then
            i = 0
        End If
        If cboMarginUnits.Items.Count > 0 Then
            cboMarginUnits.SelectedIndex = i
        End If
    End Sub

    ''' <summary>
    ''' Each combo item shows the paper name and stores the RawKind number as text, which
    ''' SelectPaperSize later compares against.
    ''' </summary>
    Private Sub LoadPaperSizes()
        GetPrinterPaperSizes(PrintHelpers.Config.PrintSettings.PrinterName)

        cboPaperSizes.Items.Clear()
        PrintHelpers.Config.AvailablePaperSizes.Clear()

        For Each Printer As PaperSize In GetPrinterPaperSizes(PrintHelpers.Config.PrintSettings.PrinterName)
            Try
                ' A size that fails to add is skipped and the loop goes on with the next one.
                cboPaperSizes.Items.Add(New ComboItem(Printer.PaperName, CStr(Printer.RawKind)))
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns the printer's paper sizes keyed by RawKind text. If the printer name is not valid,
    ''' the collection comes back empty.
    ''' </summary>
    Private Function GetPrinterPaperSizes(ByVal PrinterName As String) As Collection
        Dim colPaperSizes As New Collection

        Dim printDoc As New PrintDocument
        Dim pset As New PrinterSettings
        pset.PrinterName = PrinterName

        ' enumerate ALL paperSizes available to printers. PaperSizes collection could contain stuff not defined in the Paperkind enum
        If pset.IsValid Then
            For Each paperSize As PaperSize In pset.PaperSizes
                ' Only sizes whose Kind is a defined PaperKind member are kept.
                If [Enum].IsDefined(paperSize.Kind.GetType(), paperSize.Kind) Then
                    ' The key check keeps the first size for each RawKind and drops later entries
                    ' with the same RawKind, which would otherwise make Collection.Add fail on a
                    ' duplicate key.
                    If Not colPaperSizes.Contains(CStr(paperSize.RawKind)) Then
                        colPaperSizes.Add(paperSize, CStr(paperSize.RawKind))
                    End If
                End If
            Next
        End If

        printDoc.Dispose()
        pset = Nothing

        Return colPaperSizes
    End Function

    ''' <summary>
    ''' Matches each item's stored RawKind text against sName. If none matches, the first paper size
    ''' is selected, and an empty list is left with no selection, the same as in SelectMarginUnit.
    ''' </summary>
    Private Sub SelectPaperSize(ByVal sName As PaperKind)
        Dim i As Int32
        'first loop through and see if the custom value is in the list
        With cboPaperSizes
            For i = 0 To .Items.Count - 1
                If CType(.Items(i), ComboItem).Value = sName Then
                    Exit For
                End If
            Next

            If i = .Items.Count Then
                i = 0
            End If

            If .Items.Count > 0 Then
                .SelectedIndex = i
            End If
        End With
    End Sub

    ''' <summary>
    ''' The new unit is read from PrintHelpers.Config, so the config must already hold the target
    ''' unit before this runs. The current box values are then rescaled into that unit.
    ''' </summary>
    Private Sub ConvertMarginUnits()
        Dim sThisProcName As String = ""
        Try
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(13264), EmbeddedStringTable.GetString(26172), "")

            Select Case PrintHelpers.Config.PageSetup.Margins.Units
                Case EmbeddedStringTable.GetString(2396)
                    'max value 5 inches
                    txtMarginTop.Maximum = 5
                    txtMarginBottom.Maximum = 5
                    txtMarginLeft.Maximum = 5
                    txtMarginRight.Maximum = 5

                    ' Values are multiplied by 0.394, the centimetre-to-inch factor. For example,
                    ' 2.54 becomes about 1.00 at two decimals. If an assignment throws, that box
                    ' is reset to its Minimum instead.
                    Try
                        txtMarginTop.Value *= 0.394
                    Catch ex As Exception
                        txtMarginTop.Value = txtMarginTop.Minimum
                    End Try
                    Try
                        txtMarginBottom.Value *= 0.394
                    Catch ex As Exception
                        txtMarginBottom.Value = txtMarginBottom.Minimum
                    End Try
                    Try
                        txtMarginLeft.Value *= 0.394
                    Catch ex As Exception
                        txtMarginLeft.Value = txtMarginLeft.Minimum
                    End Try
                    Try
                        txtMarginRight.Value *= 0.394
                    Catch ex As Exception
                        txtMarginRight.Value = txtMarginRight.Minimum
                    End Try

                Case EmbeddedStringTable.GetString(17314)
                    'max value 12.7 cm
                    txtMarginTop.Maximum = 12.7D
                    txtMarginBottom.Maximum = 12.7D
                    txtMarginLeft.Maximum = 12.7D
                    txtMarginRight.Maximum = 12.7D

                    ' Values are multiplied by 2.54, the inch-to-centimetre factor. For example,
                    ' 1.00 becomes 2.54, and the maximum of 12.7 matches the 5-inch limit used in
                    ' the other unit.
                    Try
                        txtMarginTop.Value *= 2.54
                    Catch ex As Exception
                        txtMarginTop.Value = txtMarginTop.Minimum
                    End Try
                    Try
                        txtMarginBottom.Value *= 2.54
                    Catch ex As Exception
                        txtMarginBottom.Value = txtMarginBottom.Minimum
                    End Try
                    Try
                        txtMarginLeft.Value *= 2.54
                    Catch ex As Exception
                        txtMarginLeft.Value = txtMarginLeft.Minimum
                    End Try
                    Try
                        txtMarginRight.Value *= 2.54
                    Catch ex As Exception
                        txtMarginRight.Value = txtMarginRight.Minimum
                    End Try
            End Select

            ' The converted box values are copied back into the config, so the saved margins
            ' always use the unit just applied.
            With PrintHelpers.Config.PageSetup.Margins
                .Top2 = txtMarginTop.Value
                .Bottom = txtMarginBottom.Value
                .Left2 = txtMarginLeft.Value
                .Right = txtMarginRight.Value
            End With

        Catch ex As Exception
            PrintHelpers.ReportException(ex, sThisProcName)
        End Try
    End Sub
End Class

End Namespace
