' Lets the user edit three groups of print settings in this window: keeping a procedure's code
' lines together, whether and where an index is printed, and how line numbers are printed, reset
' and spaced. Each Load routine passes its controls to the shared label helper, copies the stored
' values from PrintHelpers.Config into the controls, and only then attaches the change handlers.
' Because of that order, loading the values does not write them back or rebuild the preview. Each
' handler returns early while the shared PrintHelpers.IsUpdating flag is set, and otherwise writes
' the control's state into PrintHelpers.Config, sometimes followed by a preview refresh.
' Exceptions go to PrintHelpers.ReportException with an empty procedure name.
Imports System.Windows
Imports CodePrinting

Namespace VBAcodePrint
Partial Friend Class PrintOptionsWindow
    Inherits System.Windows.Window

#Region " Stored Source Line Numbers "

    ' Persist Indexing option toggles

    Private Sub LoadKeepProcedureState()

        PrintHelpers.Labels.ApplyToControls(Me, New Object() {chkKeepProcedureCodeLinesTogether})

        ' The stored value is copied in before the handler is attached, so this assignment does
        ' not fire the handler below.
        chkKeepProcedureCodeLinesTogether.IsChecked = PrintHelpers.Config.ProcedureSettings.KeepCodeLinesTogether

        AddHandler chkKeepProcedureCodeLinesTogether.Checked, AddressOf chkKeepProcedureCodeLinesTogether_CheckedChanged
        AddHandler chkKeepProcedureCodeLinesTogether.Unchecked, AddressOf chkKeepProcedureCodeLinesTogether_CheckedChanged

        chkKeepProcedureCodeLinesTogether.Focus()

    End Sub

    ''' <summary>
    ''' Runs for both Checked and Unchecked and reads the checkbox's current state, so one handler
    ''' covers both directions.
    ''' </summary>
    Private Sub chkKeepProcedureCodeLinesTogether_CheckedChanged(sender As Object, e As EventArgs)

        Dim sProcName As String = ""

        If Not PrintHelpers.IsUpdating Then
            Try
                PrintHelpers.Config.ProcedureSettings.KeepCodeLinesTogether = chkKeepProcedureCodeLinesTogether.IsChecked.Value

                ' The flag stays raised while the preview is generated, so any guarded handler
                ' here that fires during generation returns at once instead of re-entering.
                PrintHelpers.IsUpdating = True

                GeneratePreview(False)

                PrintHelpers.IsUpdating = False

            Catch ex As Exception
                PrintHelpers.ReportException(ex, sProcName)
                ' The flag is cleared in the Catch as well; if it stayed set, every guarded
                ' handler in this window would ignore later changes.
                PrintHelpers.IsUpdating = False
            End Try
        End If
    End Sub

    Private Sub LoadOutputIndexState()

        PrintHelpers.Labels.ApplyToControls(Me, New Object() {chkOutputIndex, rbtnIndexEndofComponent, rbtnIndexEndofProject, rbtnIndexEndofOutput})

        chkOutputIndex.IsChecked = PrintHelpers.Config.IndexSettings.OutputIndex

        ' A stored placement that matches none of the three cases leaves every placement button
        ' unchecked.
        Select Case PrintHelpers.Config.IndexSettings.Placement
            Case PrintHelpers.FlowKind.EndOfComponent
                rbtnIndexEndofComponent.IsChecked = True
            Case PrintHelpers.FlowKind.EndOfProject
                rbtnIndexEndofProject.IsChecked = True
            Case PrintHelpers.FlowKind.EndOfOutput
                rbtnIndexEndofOutput.IsChecked = True
        End Select

        ' The placement choices can be used only while index output is on, and they keep their
        ' checked state while disabled.
        rbtnIndexEndofComponent.IsEnabled = PrintHelpers.Config.IndexSettings.OutputIndex
        rbtnIndexEndofProject.IsEnabled = PrintHelpers.Config.IndexSettings.OutputIndex
        rbtnIndexEndofOutput.IsEnabled = PrintHelpers.Config.IndexSettings.OutputIndex

        AddHandler chkOutputIndex.Checked, AddressOf chkOutputIndex_Changed
        AddHandler chkOutputIndex.Unchecked, AddressOf chkOutputIndex_Changed
        ' Each placement button sends both Checked and Unchecked to one handler, which writes that
        ' button's placement whatever event fired.
        AddHandler rbtnIndexEndofComponent.Checked, AddressOf rbtnIndexEndofComponent_Changed
        AddHandler rbtnIndexEndofComponent.Unchecked, AddressOf rbtnIndexEndofComponent_Changed
        AddHandler rbtnIndexEndofProject.Checked, AddressOf rbtnIndexEndofProject_Changed
        AddHandler rbtnIndexEndofProject.Unchecked, AddressOf rbtnIndexEndofProject_Changed
        AddHandler rbtnIndexEndofOutput.Checked, AddressOf rbtnIndexEndofOutput_Changed
        AddHandler rbtnIndexEndofOutput.Unchecked, AddressOf rbtnIndexEndofOutput_Changed

        chkOutputIndex.Focus()

    End Sub

    ''' <summary>
    ''' Stores the index flag and re-enables or disables the placement buttons to match, in the same
    ''' way the load routine does; no preview is rebuilt here.
    ''' </summary>
    Private Sub chkOutputIndex_Changed(sender As Object, e As RoutedEventArgs)

        Dim sProcName As String = ""

        If Not PrintHelpers.IsUpdating Then
            Try
                PrintHelpers.Config.IndexSettings.OutputIndex = chkOutputIndex.IsChecked.Value

                rbtnIndexEndofComponent.IsEnabled = PrintHelpers.Config.IndexSettings.OutputIndex
                rbtnIndexEndofProject.IsEnabled = PrintHelpers.Config.IndexSettings.OutputIndex
                rbtnIndexEndofOutput.IsEnabled = PrintHelpers.Config.IndexSettings.OutputIndex
            Catch ex As Exception
                PrintHelpers.ReportException(ex, sProcName)
            End Try
        End If
    End Sub
    Private Sub rbtnIndexEndofOutput_Changed(sender As Object, e As RoutedEventArgs)
        Dim sProcName As String = ""

        If Not PrintHelpers.IsUpdating Then
            Try
                ' Writes a fixed placement without looking at sender or IsChecked.
                PrintHelpers.Config.IndexSettings.Placement = PrintHelpers.FlowKind.EndOfOutput
            Catch ex As Exception
                PrintHelpers.ReportException(ex, sProcName)
            End Try
        End If
    End Sub
    Private Sub rbtnIndexEndofComponent_Changed(sender As Object, e As RoutedEventArgs)
        Dim sProcName As String = ""

        If Not PrintHelpers.IsUpdating Then
            Try
                PrintHelpers.Config.IndexSettings.Placement = PrintHelpers.FlowKind.EndOfComponent
            Catch ex As Exception
                PrintHelpers.ReportException(ex, sProcName)
            End Try
        End If
    End Sub
    Private Sub rbtnIndexEndofProject_Changed(sender As Object, e As RoutedEventArgs)
        Dim sProcName As String = ""

        If Not PrintHelpers.IsUpdating Then
            Try
                PrintHelpers.Config.IndexSettings.Placement = PrintHelpers.FlowKind.EndOfProject
            Catch ex As Exception
                PrintHelpers.ReportException(ex, sProcName)
            End Try
        End If
    End Sub

    ' Persist Line Numbers option toggles

    Private Sub chkSourceCodeHasLineNumbers_Changed(sender As Object, e As RoutedEventArgs)

        Dim sProcName As String = ""

        If Not PrintHelpers.IsUpdating Then
            Try
                PrintHelpers.Config.LineNumberOptions.HasLineNumbers = chkSourceCodeHasLineNumbers.IsChecked.Value

                ' Panel visibility follows OutputLineNumbers, not the HasLineNumbers value just
                ' stored.
                If PrintHelpers.Config.LineNumberOptions.OutputLineNumbers Then
                    pnlOutputLineNumbers.Visibility = System.Windows.Visibility.Visible
                Else
                    pnlOutputLineNumbers.Visibility = System.Windows.Visibility.Collapsed
                End If

                ' The preview is rebuilt without raising IsUpdating, unlike the interval and
                ' keep-together handlers.
                RebuildPreview()

            Catch ex As Exception
                PrintHelpers.ReportException(ex, sProcName)
            End Try
        End If
    End Sub

    Private Sub chkOutputLineNumbers_Changed(sender As Object, e As RoutedEventArgs)

        Dim sProcName As String = ""

        If Not PrintHelpers.IsUpdating Then
            Try
                PrintHelpers.Config.LineNumberOptions.OutputLineNumbers = chkOutputLineNumbers.IsChecked.Value

                ' Collapsed hides the panel and also removes the space it takes in the layout, so
                ' the controls below move up.
                If PrintHelpers.Config.LineNumberOptions.OutputLineNumbers Then
                    pnlOutputLineNumbers.Visibility = System.Windows.Visibility.Visible
                Else
                    pnlOutputLineNumbers.Visibility = System.Windows.Visibility.Collapsed
                End If

                RebuildPreview()

            Catch ex As Exception
                PrintHelpers.ReportException(ex, sProcName)
            End Try
        End If
    End Sub

    Private Sub rbtnLineNumbersResetNever_Changed(sender As Object, e As RoutedEventArgs)

        Dim sProcName As String = ""

        If Not PrintHelpers.IsUpdating Then
            Try
                ' Wired to Unchecked as well, so moving the selection from one reset button to
                ' another can run two of these handlers and rebuild the preview twice.
                PrintHelpers.Config.LineNumberOptions.ResetMode = PrintHelpers.LineKind.Never
                RebuildPreview()
            Catch ex As Exception
                PrintHelpers.ReportException(ex, sProcName)
            End Try
        End If
    End Sub

    Private Sub rbtnLineNumbersResetStartOfProcedure_Changed(sender As Object, e As RoutedEventArgs)

        Dim sProcName As String = ""

        If Not PrintHelpers.IsUpdating Then
            Try
                PrintHelpers.Config.LineNumberOptions.ResetMode = PrintHelpers.LineKind.StartOfProcedure
                RebuildPreview()
            Catch ex As Exception
                PrintHelpers.ReportException(ex, sProcName)
            End Try
        End If
    End Sub

    Private Sub rbtnLineNumbersResetStartOfComponent_Changed(sender As Object, e As RoutedEventArgs)

        Dim sProcName As String = ""

        If Not PrintHelpers.IsUpdating Then
            Try
                PrintHelpers.Config.LineNumberOptions.ResetMode = PrintHelpers.LineKind.StartOfComponent
                RebuildPreview()
            Catch ex As Exception
                PrintHelpers.ReportException(ex, sProcName)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Raises IsUpdating around the store and rebuild, so guarded handlers fired by the rebuild
    ''' return early; this handler has no Try, so errors are not reported here.
    ''' </summary>
    Private Sub OnIntervalChanged(lValue As Decimal)

        If Not PrintHelpers.IsUpdating Then
            PrintHelpers.IsUpdating = True
            PrintHelpers.Config.LineNumberOptions.Interval = lValue
            RebuildPreview()
            PrintHelpers.IsUpdating = False
        End If
    End Sub

    Private Sub LoadLineNumberState()

        PrintHelpers.Labels.ApplyToControls(Me, New Object() {chkOutputLineNumbers, lblLineNumberInterval, grpResetLineNumber, rbtnLineNumbersResetNever, rbtnLineNumbersResetStartOfProcedure, rbtnLineNumbersResetStartOfComponent, chkSourceCodeHasLineNumbers})

        chkOutputLineNumbers.IsChecked = PrintHelpers.Config.LineNumberOptions.OutputLineNumbers

        ' A stored mode that is none of the three falls through to the Else, which checks the
        ' start-of-component button but leaves the stored value as it is until the user picks one.
        If PrintHelpers.Config.LineNumberOptions.ResetMode = PrintHelpers.LineKind.StartOfProcedure Then
            rbtnLineNumbersResetStartOfProcedure.IsChecked = True
        ElseIf PrintHelpers.Config.LineNumberOptions.ResetMode = PrintHelpers.LineKind.StartOfComponent Then
            rbtnLineNumbersResetStartOfComponent.IsChecked = True
        ElseIf PrintHelpers.Config.LineNumberOptions.ResetMode = PrintHelpers.LineKind.Never Then
            rbtnLineNumbersResetNever.IsChecked = True
        Else
            rbtnLineNumbersResetStartOfComponent.IsChecked = True
        End If

        ' Restricts the interval to whole numbers from 1 to 100 in steps of 1, set before the
        ' stored interval is loaded into the control.
        With txtLineNumberInterval
            .DecimalPlaces = 0
            .Minimum = 1
            .Maximum = 100
            .Increment = 1
        End With

        txtLineNumberInterval.Value = PrintHelpers.Config.LineNumberOptions.Interval

        chkSourceCodeHasLineNumbers.IsChecked = PrintHelpers.Config.LineNumberOptions.HasLineNumbers

        ' All handlers are attached only after every control holds its stored value, so none of
        ' the assignments above cause writes or preview rebuilds.
        AddHandler chkOutputLineNumbers.Checked, AddressOf chkOutputLineNumbers_Changed
        AddHandler chkOutputLineNumbers.Unchecked, AddressOf chkOutputLineNumbers_Changed
        AddHandler rbtnLineNumbersResetNever.Checked, AddressOf rbtnLineNumbersResetNever_Changed
        AddHandler rbtnLineNumbersResetNever.Unchecked, AddressOf rbtnLineNumbersResetNever_Changed
        AddHandler rbtnLineNumbersResetStartOfProcedure.Checked, AddressOf rbtnLineNumbersResetStartOfProcedure_Changed
        AddHandler rbtnLineNumbersResetStartOfProcedure.Unchecked, AddressOf rbtnLineNumbersResetStartOfProcedure_Changed
        AddHandler rbtnLineNumbersResetStartOfComponent.Checked, AddressOf rbtnLineNumbersResetStartOfComponent_Changed
        AddHandler rbtnLineNumbersResetStartOfComponent.Unchecked, AddressOf rbtnLineNumbersResetStartOfComponent_Changed
        ' ValueChanged is attached after the stored interval is assigned, so loading it does not
        ' trigger OnIntervalChanged.
        AddHandler txtLineNumberInterval.ValueChanged, AddressOf OnIntervalChanged
        AddHandler chkSourceCodeHasLineNumbers.Checked, AddressOf chkSourceCodeHasLineNumbers_Changed
        AddHandler chkSourceCodeHasLineNumbers.Unchecked, AddressOf chkSourceCodeHasLineNumbers_Changed

        chkOutputLineNumbers.Focus()

    End Sub

#End Region

End Class
End Namespace
