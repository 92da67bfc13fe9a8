' Reads procedure information out of a VBA code module for printing. TryGetProcedureInfo is the
' main path: it maps a line number to a procedure name and kind through InvokeProcOfLine, asks the
' module for that procedure's start, body and line count, cuts out the procedure text, falls back
' to ParseProcedureKind when no kind came back, and picks a caption with GetAnchorText.
' ShowProcedureList lists a module's procedures in a message box. The reflected ProcOfLine getter
' and its module are fixed in the constructor, so InvokeProcOfLine queries the module given to
' New, while TryGetProcedureInfo reads lines from its own codeModule argument.
#Disable Warning IDE1006 ' Benennungsstile

Namespace CodePrinting
Friend Class CodeModuleReader
    Private m_SourceName As String = "Quaterix Macros"
    ''' <summary>
    ''' Getter of ProcOfLine, found by reflection on the module's runtime type; it is Nothing if
    ''' that type has no such method, and then the call in InvokeProcOfLine fails inside its Try and
    ''' an empty string is returned.
    ''' </summary>
    Private m_ProcOfLineMethod As System.Reflection.MethodInfo
    Private m_CodeModule As BelveNexTools.Interop.VBAExtensibility.CodeModule

    Friend Sub New(ByVal codeModule As BelveNexTools.Interop.VBAExtensibility.CodeModule)
        m_CodeModule = codeModule
        m_ProcOfLineMethod = codeModule.GetType().GetMethod("get_ProcOfLine")
    End Sub

    Friend Function InvokeProcOfLine(ByVal procName As String, ByVal lineNumber As Integer, ByRef kind As PrintHelpers.SectionKind) As String

        Dim sResult As String = ""

        Try
            PrintHelpers.Log.SetContext(m_SourceName, "get_ProcOfLine", "")
            Dim oResult As Object
            ' The second slot stands for the ByRef kind argument; MethodInfo.Invoke copies ByRef
            ' results back into the array, which is how args(1) carries the kind out.
            Dim args() As Object = {lineNumber, Nothing}
            oResult = m_ProcOfLineMethod.Invoke(m_CodeModule, args)
            ' kind is changed only when a name came back; on any exception the empty string is
            ' returned and kind keeps its value.
            If Not oResult Is Nothing Then
                sResult = CStr(oResult)
                kind = args(1)
            End If
        Catch ex As Exception

        End Try
        Return sResult

    End Function

    Friend Sub ShowProcedureList(ByVal codeModule As BelveNexTools.Interop.VBAExtensibility.CodeModule)

        Dim i As Long
        Dim c As Long = codeModule.CountOfLines
        Dim d As Long = codeModule.CountOfDeclarationLines
        Dim procKind As BelveNexTools.Interop.VBAExtensibility.vbext_ProcKind
        Dim s As String
        Dim a As Integer
        Dim sAll() As String

        ' The first line after the declarations seeds the list, so the first entry holds only a
        ' name, while later entries also carry the kind.
        s = codeModule.ProcOfLine(d + 1, procKind)
        a = 0
        ReDim Preserve sAll(a)
        sAll(a) = s
        For i = d + 1 To c
            ' An entry is added only when the name differs from the previous line's, so a
            ' procedure appears once as long as its lines are contiguous.
            If Not s = codeModule.ProcOfLine(i, procKind) Then
                a = a + 1
                s = codeModule.ProcOfLine(i, procKind)
                ReDim Preserve sAll(a)
                sAll(a) = s & vbCrLf & procKind.ToString & vbCrLf
            End If
        Next i

        s = "Module " & codeModule.Name & vbCrLf
        For a = 0 To UBound(sAll)
            s = s & sAll(a) & vbCrLf
        Next a
        MsgBox(s)
    End Sub

    Friend Function TryGetProcedureInfo(ByVal codeModule As BelveNexTools.Interop.VBAExtensibility.CodeModule, ByVal lineNumber As Integer, ByRef procName As String, ByRef kind As PrintHelpers.SectionKind, ByRef anchorText As String, ByRef procText As String, ByRef startLine As Long, ByRef endLine As Long, ByRef bodyLine As Long, ByRef countLines As Long) As Boolean

        Dim sContext As String = ""

        Try
            PrintHelpers.Log.SetContext(m_SourceName, "Ermittle Sub oder Function", "")
            With codeModule

                ' kind is reset first so that SectionNone afterwards means ProcOfLine gave no
                ' kind, which triggers the text-based fallback below.
                kind = PrintHelpers.SectionKind.SectionNone
                If lineNumber > 0 Then

                    procName = InvokeProcOfLine(procName, lineNumber, kind)
                    If procName = "" Then
                        Return False
                    End If

                    sContext = String.Format("Name: {0}, Ln: {1}", procName, lineNumber)
                    countLines = .ProcCountLines(procName, kind)
                    startLine = .ProcStartLine(procName, kind)
                    bodyLine = .ProcBodyLine(procName, kind)
                    ' This equals startLine + countLines - 1; for start 8, body 10 and count 12 it
                    ' gives 10 + 12 - 1 - 2 = 19.
                    endLine = bodyLine + countLines - 1 - Math.Abs(bodyLine - startLine)
                    ' The text starts at the declaration line, so lines counted from startLine
                    ' before it are left out; with the numbers above that is 10 lines, 10 to 19.
                    procText = .Lines(bodyLine, endLine - bodyLine + 1)
                    If kind = PrintHelpers.SectionKind.SectionNone Then
                        kind = ParseProcedureKind(procText)
                    End If

                    anchorText = GetAnchorText(kind)
                    Return True

                End If
            End With
            ' A line number of zero or below gives False without querying the module.
            Return False

        Catch ex As Exception
            PrintHelpers.ReportException(ex, sContext)
            Return False

        End Try
    End Function

    Friend Function ParseProcedureKind(ByVal procText As String) As PrintHelpers.SectionKind

        ' Line continuations are removed so that a declaration split over several lines is tested
        ' as one line. The trimmed text ends with the closing "End Sub" or "End Function", so the
        ' captions are tested without their trailing space.
        Dim sLine As String = procText.Trim.Replace(" _", "")
        Dim sCaption As String

        sCaption = "Sub "
        If PrintHelpers.EndsWithText(sLine, sCaption.TrimEnd) Then
            Return PrintHelpers.SectionKind.SectionMax
        End If
        sCaption = "Function "
        If PrintHelpers.EndsWithText(sLine, sCaption.TrimEnd) Then
            Return PrintHelpers.SectionKind.SectionHidden
        End If

        Return PrintHelpers.SectionKind.SectionMax

    End Function

    ''' <summary>
    ''' SectionNone returns a fixed name, SectionMax reads entry 1692 of the embedded string table,
    ''' and a kind not listed gives an empty string.
    ''' </summary>
    Private Function GetAnchorText(ByVal kind As PrintHelpers.SectionKind) As String

        Dim sResult As String = ""

        Select Case kind
            Case PrintHelpers.SectionKind.SectionUnknown
                sResult = "Gerichtetes Dreieck aufwärts"
            Case PrintHelpers.SectionKind.SectionHidden
                sResult = "Function "
            Case PrintHelpers.SectionKind.SectionThree
                sResult = "Zirkeltraining aufwärts"
            Case PrintHelpers.SectionKind.SectionOne
                sResult = "Zirkeltraining abwärts"
            Case PrintHelpers.SectionKind.SectionTwo
                sResult = "Absatz Mittelzeichen"
            Case PrintHelpers.SectionKind.SectionNone
                Return "Make_Sub_Function_Anchor"
            Case PrintHelpers.SectionKind.SectionMax
                sResult = EmbeddedStringTable.GetString(1692)
        End Select

        Return sResult

    End Function

End Class
End Namespace
