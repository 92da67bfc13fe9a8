' Times a span of work with one Stopwatch per instance and appends a formatted result line to a
' file in the temp directory, but only while a boolean switch is enabled. StartTiming must precede
' StopAndLog, which stops, writes and resets the watch, so each pair measures one span. The
' constructor replaces the shared switches, so each new instance resets them for all instances.
Option Strict Off
Option Explicit On 

Imports System.IO

Namespace CodePrinting
Friend Class TimingLogger
    Private Watch As New System.Diagnostics.Stopwatch()

    Private Shared LogSwitch As System.Diagnostics.BooleanSwitch
    Private Shared LevelSwitch As System.Diagnostics.TraceSwitch
    Private TraceListener As System.Diagnostics.TextWriterTraceListener = New System.Diagnostics.TextWriterTraceListener(System.IO.Path.Combine(System.IO.Path.GetTempPath, EmbeddedStringTable.GetString(20590)))
    Friend Sub New()
        System.Diagnostics.Trace.AutoFlush = True
        TimingLogger.LogSwitch = New System.Diagnostics.BooleanSwitch(EmbeddedStringTable.GetString(20623), EmbeddedStringTable.GetString(20644))
        TimingLogger.LevelSwitch = New System.Diagnostics.TraceSwitch(EmbeddedStringTable.GetString(20729), EmbeddedStringTable.GetString(20754))
    End Sub
    Private Sub BaseWriteLine(ByVal Text As String)
        Dim swLog As StreamWriter = Nothing
        ' BooleanSwitch reads its setting by name from the application configuration and is
        ' disabled when no setting exists.
        If (TimingLogger.LogSwitch.Enabled = True) Then
            Try
                ' The file is opened in append mode for every line and closed in Finally, so no
                ' handle stays open between calls.
                swLog = File.AppendText(Path.Combine(System.IO.Path.GetTempPath, EmbeddedStringTable.GetString(13719)))
                swLog.WriteLine(Now() & EmbeddedStringTable.GetString(269) & Text)
                swLog.Flush()
            Catch ex As System.Exception
                MsgBox(EmbeddedStringTable.GetString(20177) & ex.Message, MsgBoxStyle.MsgBoxSetForeground)
            Finally
                If (swLog IsNot Nothing) Then
                    swLog.Close()
                End If
            End Try
        End If
    End Sub
    Friend Sub StartTiming()
        Me.Watch.Start()
    End Sub
    Friend Sub StopAndLog(ByVal Library As String, ByVal Func As String, ByVal unique As String)
        Me.Watch.Stop()
        Dim ts As System.TimeSpan = Me.Watch.Elapsed

        ' Slash is floating-point division, so an elapsed 1.234 s gives Milliseconds 234, passed
        ' as 23.4 hundredths. Hours excludes whole days.
        Dim msg As String = String.Format(EmbeddedStringTable.GetString(20501), ts.Hours, ts.Minutes, ts.Seconds, ts.Milliseconds / 10, Library, Func, unique)
        Me.BaseWriteLine(msg)
        Me.Watch.Reset()
    End Sub
End Class

End Namespace
