' Appends log lines to text files in the temp folder: a trace file gated by a shared on/off
' switch, a per-run diagnostic file whose path the constructor stores in PrintHelpers.LastError,
' and a debug file. All state is Shared, so the module and procedure set by SetContext prefix
' later trace lines until ClearContext blanks them. A Logger must be constructed before the
' switch-based and diagnostic-file members run, because the constructor creates the switches and
' that path.
Imports System.IO

Namespace CodePrinting
Friend Class Logger

    Private Shared _swDiag As System.Diagnostics.BooleanSwitch
    Private Shared _swTrace As System.Diagnostics.TraceSwitch
    Private Shared _sModul As String
    Private Shared _sProc As String
    Private Shared _sMsg As String
    Private Shared _oFileStream As FileStream

    ''' <summary>
    ''' Each new instance recreates the shared switches, which drops earlier IsEnabled or Active
    ''' settings, and picks a fresh diagnostic file named from the current tick count. The
    ''' eight-zero format only sets a minimum width.
    ''' </summary>
    Friend Sub New() 'Allgemeiner Konstruktor
        _swDiag = New System.Diagnostics.BooleanSwitch("diag", "Diag - Entries")
        _swTrace = New System.Diagnostics.TraceSwitch("Module", "A Trace Switch")
        PrintHelpers.LastError = Path.Combine(Path.GetTempPath, String.Format("BelveNexDiag-{0:00000000}.log", Now.Ticks))
    End Sub

    Friend Property IsEnabled() As Boolean

        Get
            Return _swDiag.Enabled
        End Get

        Set(ByVal Value As Boolean)
            _swDiag.Enabled = Value
        End Set

    End Property

    Friend Sub WriteToFile(ByVal sModul As String, ByVal sProc As String, ByVal sMsg As String)

        ' The single-argument WriteToFile prepends a second timestamp to this line.
        WriteToFile(String.Format("{0}Modul = {1}, Proc. = {2}, Msg. = {3}", Now.ToString, sModul, sProc, sMsg))

    End Sub

    Friend Sub SetContext(ByVal sModul As String, ByVal sProc As String, Optional ByVal sMsg As String = "")

        _sModul = sModul
        _sProc = sProc
        _sMsg = sMsg
        ' Writes sMsg to the trace file at once, even when it is empty.
        LogMessage(sMsg)

    End Sub

    Friend Sub ClearContext()

        _sModul = ""
        _sProc = ""
        _sMsg = ""

    End Sub

    Friend Sub LogInfo(ByVal s As String)

        If _swDiag.Enabled Then LogMessage(_sModul & ": " & _sProc & ": " & s)

    End Sub

    Friend Sub LogWarning(ByVal s As String)

        If _swDiag.Enabled Then LogMessage(_sModul & ": " & _sProc & ": " & s)

    End Sub

    ''' <summary>
    ''' With bWriteToFile set, the diag file line is written even when the switch is off. Only the
    ''' trace line depends on it.
    ''' </summary>
    Friend Sub LogMessage(ByVal sMsg As String, ByVal bWriteToFile As Boolean)

        LogMessage(sMsg)
        If bWriteToFile Then WriteToFile(_sModul, _sProc, sMsg)

    End Sub

    Friend Sub LogMessage(ByVal sMsg As String)
        ' _sMsg is set before the switch check, so LastMessage holds the latest text even when
        ' nothing is written.
        _sMsg = sMsg
        Dim swr As StreamWriter = Nothing

        If _swDiag.Enabled Then
            Try
                swr = File.AppendText(Path.Combine(Path.GetTempPath, "BelveNexTrace.log"))
                swr.WriteLine(Now & ": " & _sModul & " " & _sProc & " - " & sMsg)
                swr.Flush()

            Catch ex As Exception
                ' The chosen button is not read, so any choice continues without the line.
                MsgBox("Fehler beim Schreiben der Trace-Datei: " & ex.Message, MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.MsgBoxSetForeground)
            Finally
                If Not swr Is Nothing Then swr.Close()

            End Try

        End If

    End Sub

    ''' <summary>
    ''' Writes to a separate debug file without a timestamp and ignores the diag switch; any failure
    ''' is swallowed.
    ''' </summary>
    Friend Sub AppendLine(ByVal sLine As String)
        Dim swr As StreamWriter = Nothing

        Try
            swr = File.AppendText(Path.Combine(Path.GetTempPath, "BelveNexDebug.log"))
            swr.WriteLine(sLine)
            swr.Flush()

        Catch ex As Exception

        Finally
            If Not swr Is Nothing Then swr.Close()

        End Try

    End Sub

#Region " WriteToFile "

    ''' <summary>
    ''' Fügt dem Diaglog eine Zeile hinzu.
    ''' </summary>
    ''' <param name="sLine">Die zu loggende Zeile</param>
    Friend Sub WriteToFile(ByVal sLine As String)
        Dim myWriter As StreamWriter = Nothing

        Try
            ' This write ignores the diag switch, and FileMode.Append creates the file on first
            ' use.
            _oFileStream = New FileStream(PrintHelpers.LastError, FileMode.Append, FileAccess.Write)
            myWriter = New StreamWriter(_oFileStream)

            myWriter.BaseStream.Seek(0, SeekOrigin.End)

            myWriter.WriteLine(String.Format("{0}: {1}", DateTime.Now.ToString, sLine))
            myWriter.Flush()
            myWriter.Close()

        Catch ex As Exception
            ' niemals die Anwendung wegen dieser dämlichen Logging-Maschine abschiessen,
            ' also auch keine Exception weiterwerfen,
            ' bloss weil der Stream, der Writer oder was auch immer eine Macke hat.

        Finally

            If Not myWriter Is Nothing Then myWriter.Close()

        End Try

    End Sub

#End Region

    Friend WriteOnly Property Active() As Boolean
        Set(ByVal value As Boolean)
            _swDiag.Enabled = value
        End Set
    End Property

    Friend Property LastMessage() As String
        Get
            Return _sMsg
        End Get
        Set(ByVal value As String)
            _sMsg = value
            ' LogMessage stores the value in _sMsg again and writes it only if the switch is on.
            LogMessage(LastMessage)
        End Set
    End Property

End Class

End Namespace
