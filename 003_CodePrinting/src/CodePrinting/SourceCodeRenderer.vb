' Renders source lines into a C1 print document one line at a time through ProcessLine. Each line
' is either queued or tokenized; when tokenized, a leading numeric label is stripped, a
' ConnectionAnalyser supplies indent changes, and each token is appended with a font style chosen
' by its kind. Lines starting with string 20810 wait in outputLines, and lines the tokenizer flags
' as keywords wait in sourceLines together with the line after them. FlushOutputLines and
' FlushContinuedLines replay these queues through ProcessLine with readingIn set, so replayed
' lines skip the queueing step and cannot be queued again. PrintHelpers.TotalPages serves as the
' current line number; the flush methods overwrite it for each replayed line and restore it
' afterwards. Option Compare Text makes the =, <> , >= and <= string operators and Select Case on
' strings in this file case-insensitive.
Option Compare Text

Imports BelveNex.PrintPreview
Imports BelveNex.PrintPreview.BasPrintPreviewMain


Namespace CodePrinting
''' <summary>
''' Holds two line queues and the running indent state between calls, so lines must be passed to
''' ProcessLine in source order for the queues and the indent level to stay consistent.
''' </summary>
Class SourceCodeRenderer : Inherits SourceCodeRenderer2
    Implements IDisposable
#Region "Finalise program lines code statements"

    ''' <summary>
    ''' Owning window, passed on to the base class as well.
    ''' </summary>
    Private host As Global.VBAcodePrint.SolutionExplorerWindow
    ''' <summary>
    ''' Render target whose CurrentIndentLevel, CurrentLineConnectionType and IndentSize carry
    ''' indentation from one line to the next.
    ''' </summary>
    Private sourceRender As S1RenderSourceCode
    ''' <summary>
    ''' Receives every identifier occurrence together with the render object it was printed as.
    ''' </summary>
    Private renderCollector As PageIndex
    Private renderTarget As S1RenderArea

    ''' <summary>
    ''' Queue of lines starting with string 20810, each stored as line number, section and text
    ''' joined by string 2141; it is emptied by FlushOutputLines.
    ''' </summary>
    Private outputLines As New ArrayList
    ''' <summary>
    ''' Queue of a keyword line and the line that follows it, each stored as line number and text
    ''' joined by string 2141; it is emptied by FlushContinuedLines.
    ''' </summary>
    Private sourceLines As New ArrayList

    ' True - the previous line started a statement that continues on the following line
    Private pendingFlush As Boolean

    ''' <summary>
    ''' Set while a non-editor line has been queued in outputLines, so that a following blank line
    ''' is queued too instead of flushing the queue.
    ''' </summary>
    Private continuation As Boolean

    ''' <summary>
    ''' Splits a line into OutlineEntry tokens and decides which lines open a connected pair;
    ''' released in ReleaseResources.
    ''' </summary>
    Private tokenizer As BasicSourceParser
    ''' <summary>
    ''' Works out indent changes and connection types per statement; released in ReleaseResources.
    ''' </summary>
    Private indenter As ConnectionAnalyser

    ''' <summary>
    ''' Backing list for Lines, handed to ConnectionAnalyser.ParseNextStatement on every rendered
    ''' line.
    ''' </summary>
    Private m_Lines As ArrayList

    ' To detect redundant Disposable calls
    Private disposedValue As Boolean

    ''' <summary>
    ''' The ByRef parameters are only read here; the references are kept in fields for the life of
    ''' the renderer.
    ''' </summary>
    Friend Sub New(
                       ByVal owner As Global.VBAcodePrint.SolutionExplorerWindow,
                       ByRef renderSource As S1RenderSourceCode,
                       ByRef index As PageIndex,
                       ByRef area As S1RenderArea
        )
        MyBase.New(renderSource, owner)
        host = owner
        sourceRender = renderSource
        renderCollector = index
        renderTarget = area
        pendingFlush = False
        continuation = False
        tokenizer = New BasicSourceParser
        indenter = New ConnectionAnalyser
    End Sub

    ''' <summary>
    ''' Must be set before ProcessLine renders lines, because it is passed unchanged to
    ''' ParseNextStatement.
    ''' </summary>
    Friend Property Lines As ArrayList
        Get
            Return m_Lines
        End Get
        Set(value As ArrayList)
            m_Lines = value
        End Set
    End Property

    ''' <summary>
    ''' Replays each queued entry through ProcessLine with readingIn True, so none of them is queued
    ''' again, and with the entry's own line number in PrintHelpers.TotalPages so it is printed as
    ''' the original line. The first replayed line consumes any pending divider.
    ''' </summary>
    Private Sub FlushOutputLines(ByVal isFinalising As Boolean,
                                 ByRef lines As ArrayList,
                                 ByRef dividerKind As PrintHelpers.IndentKind,
                                 ByVal renderComments As Boolean)

        Dim procName As String = ""
        Try
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(24107), EmbeddedStringTable.GetString(24136), "")

            Dim lbSuppress As Boolean = True
            Dim llCodeBlockLineNumber As Integer
            Dim lenSection As PrintHelpers.SectionKind
            Dim lbLineSplit As Boolean = False
            Dim lvParts() As String
            Dim lbTextProcessed As Boolean = False
            Dim lsLine As String = ""
            Dim llLoop As Integer
            Dim llSaveCurrentLineNumber As Integer = PrintHelpers.TotalPages

            For llLoop = 0 To lines.Count - 1

                ' Part 0 is the line number, part 1 the section and part 2 the text; only part 2
                ' is rendered, so text after a further string 2141 inside the line is dropped.
                lvParts = Split(lines(llLoop).ToString, EmbeddedStringTable.GetString(2141))

                lenSection = CType(lvParts(1), PrintHelpers.SectionKind)
                ' The separator removed by Split is added back to the end of the text before
                ' rendering.
                lsLine = lvParts(2) & EmbeddedStringTable.GetString(2141)

                llCodeBlockLineNumber = CInt(lvParts(0))
                PrintHelpers.TotalPages = llCodeBlockLineNumber

                ' The ByRef lbTextProcessed is passed as showComments, so a value set for one line
                ' carries into the next line of the same flush.
                ProcessLine(llCodeBlockLineNumber, lsLine, lsLine, lbTextProcessed, _
                             isFinalising, lbLineSplit, lbSuppress, _
                                    False, False, dividerKind, renderComments, False)
            Next

            '
            ' Restore original line number
            '
            PrintHelpers.TotalPages = llSaveCurrentLineNumber

            ' A non-empty flush has already printed any pending divider, so the caller's kind is
            ' cleared; after an empty flush it stays for the line being processed next.
            If lines.Count > 0 Then
                dividerKind = PrintHelpers.IndentKind.IndentNone
            End If

            ' Emptying the queue prevents the same lines from being replayed at the next flush.
            lines.Clear()

        Catch ex As Exception
            ' Errors are reported rather than rethrown, so the caller continues with its current
            ' line even if the queue was only partly rendered.
            PrintHelpers.ReportException(ex, procName)
        End Try

    End Sub

    ''' <summary>
    ''' Renders a keyword line and the lines queued after it as a group. Every member is printed on
    ''' its own, but each one gets the whole joined statement as displayLine and modifyIndent True,
    ''' so the indenter sees the complete statement. When renderComments is False the group is
    ''' discarded without being printed.
    ''' </summary>
    Private Sub FlushContinuedLines(ByRef lines As ArrayList,
                                    ByRef dividerKind As PrintHelpers.IndentKind,
                                    ByVal renderComments As Boolean)

        Dim procName As String = ""
        Dim lvLineParts() As String
        Dim lsFullLine As String
        Dim llLineNumber As Integer

        Try
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(24107), EmbeddedStringTable.GetString(24171), "")

            lsFullLine = ""
            Dim lsIfLine As String = ""
            Dim llLineContinuation As Integer = -1
            Dim lsLine As String = ""
            Dim llSaveCurrentLineNumber As Integer = PrintHelpers.TotalPages
            Dim llLoop As Integer

            If renderComments Then

                For llLoop = 0 To lines.Count - 1

                    ' Reads the sourceLines field directly; its only caller passes that same list
                    ' as lines, so the indexes line up.
                    lvLineParts = Split(sourceLines(llLoop).ToString, EmbeddedStringTable.GetString(2141))
                    lsLine = lvLineParts(1)

                    ' A trailing string 5036 is cut off before joining, but only when it occurs
                    ' after position 0. For example, parts A plus string 5036 and B join to A,
                    ' string 269, B.
                    llLineContinuation = lsLine.LastIndexOf(EmbeddedStringTable.GetString(5036))
                    If llLineContinuation > 0 Then lsLine = lsLine.Substring(0, llLineContinuation)

                    If llLoop = 0 Then
                        lsIfLine = lsLine
                    Else
                        lsIfLine = lsIfLine & EmbeddedStringTable.GetString(269) & lsLine
                    End If

                Next

                ' Separators left in the joined text are removed, so displayLine holds only source
                ' text.
                lsIfLine = lsIfLine.Replace(EmbeddedStringTable.GetString(2141), "")

                For llLoop = 0 To lines.Count - 1

                    lvLineParts = Split(sourceLines(llLoop).ToString, EmbeddedStringTable.GetString(2141))

                    PrintHelpers.TotalPages = CInt(lvLineParts(0))

                    lsFullLine = lvLineParts(1) & EmbeddedStringTable.GetString(2141)
                    ' multilineIf is True here because llLineNumber keeps its default of 0.
                    ' readingIn is True, so this call renders directly and does not re-enter the
                    ' queues.
                    ProcessLine(PrintHelpers.TotalPages, lsFullLine, lsIfLine, False, True, False, True, True, llLineNumber = 0, dividerKind, True, False)

                Next

            End If

            lines.Clear()

            '
            ' Restore original line number
            '
            PrintHelpers.TotalPages = llSaveCurrentLineNumber

            If sourceLines.Count > 0 Then
                dividerKind = PrintHelpers.IndentKind.IndentNone
            End If

        Catch ex As Exception
            PrintHelpers.ReportException(ex, procName)
        End Try

    End Sub

    ''' <summary>
    ''' A True result makes ProcessLine hold the line in sourceLines until the next line arrives.
    ''' </summary>
    Friend Function IsSpecialLine(ByVal line As String) As Boolean
        Return tokenizer.IsKeyword(line)
    End Function

    ''' <summary>
    ''' Entry point for one source line. Fresh lines (readingIn False) first go through the queues;
    ''' lines that reach rendering may emit a divider or page break, lose a leading numeric label,
    ''' are tokenized and indented, and then have each token appended in a style chosen by its kind.
    ''' dividerKind is always reset to IndentNone once rendering starts.
    ''' </summary>
    Friend Sub ProcessLine(ByVal blockLineNumber As Integer,
                           ByVal line As String,
                           ByVal displayLine As String,
                           ByRef showComments As Boolean,
                           ByVal isFinalising As Boolean,
                           ByVal suppressEmptyComments As Boolean,
                           ByVal readingIn As Boolean,
                           ByVal modifyIndent As Boolean,
                           ByVal multilineIf As Boolean,
                           ByRef dividerKind As PrintHelpers.IndentKind,
                           ByVal renderComments As Boolean,
                           ByVal fromEditor As Boolean
                           )
        Dim lenSection As PrintHelpers.SectionKind
        Dim procName As String = ""

        Try
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(24107), EmbeddedStringTable.GetString(3345), "")

            Dim i As Integer
            Dim lbIsIfStatement As Boolean
            Dim lsLetter As String = ""
            Dim lbQueuedFromEditor As Boolean = False
            Dim lvIndentInfo As IndentInfo = Nothing
            ' The style of the token being written, and the token written before it.
            Dim lvStyle As C1.C1Preview.Style
            Dim lvPreviousItem As PrintHelpers.OutlineEntry
            Dim lvRenderObject As C1.C1Preview.RenderObject = Nothing
            Dim lvParts() As String
            Dim lsParseLine As String = ""
            Dim lsTrimmedLine As String = ""
            Dim lvItem As PrintHelpers.OutlineEntry = Nothing
            Dim llIndex As Integer
            Dim lvStatements As New ArrayList

            ProcessPendingEvents()

            ' Each line starts with no connection marker; only the indenter result further down
            ' can set one.
            sourceRender.CurrentLineConnectionType = LineConnectionType.None

            ' While printing is active the line is dropped entirely, including the queueing step.
            If PrintHelpers.IsPrintingActive Then
                Exit Sub
            End If

            ' Tabs are expanded with the configured indent spacing before any trimming or
            ' tokenizing.
            lsParseLine = PrintHelpers.ExpandTabs(line, PrintHelpers.Config.Indent.IndentSpacing)

            ' Only fresh lines are queued; the flush methods pass readingIn True, which prevents
            ' replayed lines from being queued again.
            If Not readingIn Then
                lsTrimmedLine = lsParseLine.Trim

                If lsTrimmedLine.StartsWith(EmbeddedStringTable.GetString(20810)) Or (continuation And lsTrimmedLine = "") Then

                    ' Uses the same three-part layout that FlushOutputLines splits apart again.
                    outputLines.Add(PrintHelpers.TotalPages & EmbeddedStringTable.GetString(2141) & lenSection & EmbeddedStringTable.GetString(2141) & lsParseLine)

                    ' Non-editor lines wait for a later line to trigger the flush. Editor lines
                    ' are flushed at once, together with everything queued before them.
                    If Not fromEditor Then
                        continuation = True
                        Exit Sub
                    End If
                    lbQueuedFromEditor = True

                End If

                ' Any line that is not queued flushes the queue first, so queued lines print
                ' before it; with an empty queue the call does nothing.
                FlushOutputLines(isFinalising, outputLines, dividerKind, renderComments)

                continuation = False

                ' A queued editor line has just been rendered by the flush.
                If lbQueuedFromEditor Then
                    Exit Sub
                End If

                ' Keyword lines accumulate: if several flagged lines follow each other, all are
                ' stored, and the group is flushed at the first line that is not flagged.
                If IsSpecialLine(lsTrimmedLine) Then

                    sourceLines.Add(PrintHelpers.TotalPages &
                                    EmbeddedStringTable.GetString(2141) & lsParseLine)

                    pendingFlush = True

                    Exit Sub
                ElseIf pendingFlush Then
                    '
                    ' Continuation line - save the line and process the connected lines
                    '
                    sourceLines.Add(PrintHelpers.TotalPages &
                                    EmbeddedStringTable.GetString(2141) & lsParseLine)

                    pendingFlush = False

                    FlushContinuedLines(sourceLines, dividerKind, renderComments)

                    ' Indicate end of connected lines
                    pendingFlush = False

                    Exit Sub
                End If

            End If

            Dim lsbuilder() As Char
            Dim llPos As Integer
            Dim lvScanner As SourceScanner
            Dim lsLineStatementWithCondition As System.Text.StringBuilder
            Dim lsIfLine As String

            ' The divider configured for dividerKind is drawn for the project header kind, while
            ' the module header kind starts a new page instead; other kinds draw nothing.
            Select Case PrintHelpers.Config.DividerLineOptions(dividerKind).Kind
                Case PrintHelpers.HeaderKind.HeaderProject
                    DrawDivider(dividerKind, blockLineNumber)

                Case PrintHelpers.HeaderKind.HeaderModule
                    With sourceRender
                        StartNewPage()
                    End With

            End Select

            ' Clearing the kind means only the first rendered line after a divider request prints
            ' it.
            dividerKind = PrintHelpers.IndentKind.IndentNone

            lbIsIfStatement = False

            llPos = 0

            lsbuilder = lsParseLine.ToCharArray

            ' The scanner reads the raw line, without tab expansion, while lsbuilder holds the
            ' expanded copy used for tokenizing.
            lvScanner = New SourceScanner(CType(line, Char()), llPos)

            lsLineStatementWithCondition = New System.Text.StringBuilder

            '
            ' Get first character and skip Tab chars
            '
            lsLetter = CStr(lvScanner.PeekChar())

            While lsLetter = EmbeddedStringTable.GetString(269)
                lsLetter = CStr(lvScanner.ReadChar())
                llPos += 1
            End While

            ' Collects a leading run of characters that fall between strings 8962 and 23952
            ' (compared case-insensitively under Option Compare Text) as a label. A following
            ' string 24012 is counted in llPos but not added to the label.
            If lsLetter >= EmbeddedStringTable.GetString(8962) AndAlso lsLetter <= EmbeddedStringTable.GetString(23952) Then

                While True

                    lsLetter = CStr(lvScanner.PeekChar())

                    If lsLetter >= EmbeddedStringTable.GetString(8962) AndAlso lsLetter <= EmbeddedStringTable.GetString(23952) Then
                        lsLetter = CStr(lvScanner.ReadChar())
                        lsLineStatementWithCondition.Append(lsLetter)
                        llPos += 1
                    ElseIf lsLetter = EmbeddedStringTable.GetString(24012) Then
                        llPos += 1
                        Exit While
                    Else
                        Exit While
                    End If

                End While

            End If

            ' With line numbers on, a collected label such as 120 becomes PrintHelpers.PrintCopies
            ' = 120 and tokenizing starts after it; a label that does not parse sets it to 0.
            ' Without a label it is -1. With line numbers off, tokenizing starts at 0, so any
            ' label is printed as ordinary text.
            If PrintHelpers.Config.LineNumberOptions.HasLineNumbers Then
                If lsLineStatementWithCondition.Length > 0 Then
                    Integer.TryParse(lsLineStatementWithCondition.ToString(), PrintHelpers.PrintCopies)
                Else
                    llPos = 0
                    PrintHelpers.PrintCopies = -1
                End If
            Else
                llPos = 0
            End If

            ' Fills lvStatements with OutlineEntry tokens that the rendering loop reads back in
            ' order.
            tokenizer.TokenizeLine(lsbuilder, llPos, lvStatements, showComments, lenSection, True, sourceRender.CurrentIndentLevel, sourceRender.IndentSize)

            llIndex = -1

            If indenter IsNot Nothing Then

                If Not lbIsIfStatement Then
                    lbIsIfStatement = True

                    sourceRender.CurrentLineConnectionType = LineConnectionType.None

                    If modifyIndent Then
                        ' The check works on a shallow copy, so SkipWhitespace does not change the
                        ' token list that is rendered.
                        Dim lvCopy As ArrayList = CType(lvStatements.Clone, ArrayList)

                        ConnectionAnalyser.SkipWhitespace(lvCopy)

                        If lvCopy.Count > 0 Then
                            Dim lvCodeBlock As PrintHelpers.OutlineEntry
                            Dim lvObject As Object
                            lvObject = lvCopy(0)
                            lvCodeBlock = CType(lvObject, PrintHelpers.OutlineEntry)

                            ' When the first remaining token equals string 203, ignoring case, the
                            ' joined displayLine is tokenized from position 0 instead, without the
                            ' label skipping applied above.
                            If lvCodeBlock.Caption.Equals(EmbeddedStringTable.GetString(203), StringComparison.CurrentCultureIgnoreCase) Then

                                lsbuilder = displayLine.ToCharArray
                                llPos = 0
                                tokenizer.TokenizeLine(lsbuilder, llPos, lvStatements, showComments, lenSection, True, sourceRender.CurrentIndentLevel, sourceRender.IndentSize)

                            End If
                        End If

                    End If

                    ' Returns Nothing when the statement changes no indentation, in which case the
                    ' level and connection type stay unchanged.
                    lvIndentInfo = indenter.ParseNextStatement(m_Lines, blockLineNumber, displayLine, lvStatements, showComments, modifyIndent, multilineIf)

                    If lvIndentInfo IsNot Nothing Then
                        ' IndentBefore takes effect before the line's text is emitted; IndentAfter
                        ' is applied at the end of the line in the loop below.
                        sourceRender.CurrentIndentLevel += lvIndentInfo.IndentBefore

                        ' The connection type defaults to None. Only the first flag that is set
                        ' applies, checked in the order Open, OpenClose, Close.
                        If lvIndentInfo.IsOpening Then
                            sourceRender.CurrentLineConnectionType = LineConnectionType.Open
                        ElseIf lvIndentInfo.IsContinuing Then
                            sourceRender.CurrentLineConnectionType = LineConnectionType.OpenClose
                        ElseIf lvIndentInfo.IsClosing Then
                            sourceRender.CurrentLineConnectionType = LineConnectionType.Close
                        End If

                    End If

                End If
            End If

            lsIfLine = lsParseLine.Replace(EmbeddedStringTable.GetString(269), "")

            ' Lines containing string 24236, 24259 or 24280 get no line number here; the comment
            ' branch gives them a page break and a line number instead.
            If PrintHelpers.ContainsText(lsIfLine, EmbeddedStringTable.GetString(24236)) Or PrintHelpers.ContainsText(lsIfLine, EmbeddedStringTable.GetString(24259)) Or PrintHelpers.ContainsText(lsIfLine, EmbeddedStringTable.GetString(24280)) Then
            ElseIf Not suppressEmptyComments Then
                RenderLineNumber(True)
            End If

            llIndex = -1

            lvPreviousItem = Nothing

            procName = EmbeddedStringTable.GetString(24299)
            ' Tokens are fetched one at a time, with llIndex as the cursor starting at -1.
            lvItem = GetItemResult(lvStatements, llIndex)

            lvStyle = GetStyleForFont(enFonts.TOKEN_CODE_INDENT)

            ' The loop has no exit condition. It ends only through the Exit Do branches, meaning a
            ' token starting with string 23857 or a token of kind LineContinuation, ReadFailed or
            ' EndOfLine, or through an exception.
            Do
                lsTrimmedLine = lvItem.Caption

                ' The caption is upper-cased with PrintHelpers.Culture and left-trimmed before the
                ' prefix test, so leading spaces and letter case do not affect it.
                If PrintHelpers.StartsWithText(LTrim(lsTrimmedLine.ToUpper(PrintHelpers.Culture)), EmbeddedStringTable.GetString(23857)) Then

                    lvStyle = GetStyleForFont(enFonts.TOKEN_LINE_NUMBERS)
                    ' Each space-separated word is appended separately and followed by string 269.
                    lvParts = lvItem.Caption.Split(" "c)
                    For i = 0 To lvParts.Length - 1
                        lvRenderObject = AppendStyledText(lvParts(i) & EmbeddedStringTable.GetString(269), lvStyle)
                    Next

                    ' The line ends here, so IndentAfter is not applied for this token.
                    WriteHeader()
                    Exit Do

                End If

                Select Case lvItem.Kind

                    Case PrintHelpers.RenderCode.EndOfLine, PrintHelpers.RenderCode.LineContinuation, PrintHelpers.RenderCode.ReadFailed
                        WriteHeader()

                        ' IndentAfter is added only for opening or continuing lines, never for
                        ' closing ones.
                        If lvIndentInfo IsNot Nothing Then
                            If lvIndentInfo.IsOpening Or lvIndentInfo.IsContinuing Then
                                ' The extra indent is applied only after the line's text has been
                                ' emitted. The keywords in strings 1635, 24363 and 24376
                                ' set this amount to 0 earlier in the same line, which cancels it.
                                sourceRender.CurrentIndentLevel += lvIndentInfo.IndentAfter
                            End If
                        End If

                        Exit Do

                    Case PrintHelpers.RenderCode.DirectiveMarker
                        lvStyle = GetStyleForFont(enFonts.TOKEN_DIRECTIVE_MARKER)
                        lvRenderObject = AppendStyledText(lvItem.Caption, lvStyle)

                    Case PrintHelpers.RenderCode.Whitespace
                        lvStyle = GetStyleForFont(enFonts.TOKEN_CODE_INDENT)
                        lvRenderObject = AppendStyledText(lvItem.Caption, lvStyle)

                    Case PrintHelpers.RenderCode.Punctuation
                        lvStyle = GetStyleForFont(enFonts.TOKEN_COLLAPSIBLE_TEXT)
                        lvRenderObject = AppendStyledText(lvItem.Caption, lvStyle)

                    Case PrintHelpers.RenderCode.Comment

                        Dim lsLineToDisplay As String = ""

                        ' When renderComments is False, comment text is printed only in the image
                        ' case below.
                        If renderComments Then
                            lsLineToDisplay = lvItem.Caption
                            lsLineToDisplay = Replace(lsLineToDisplay, EmbeddedStringTable.GetString(269), "")

                            ' Markers found in a comment force a page break and a line number,
                            ' matching the check made before the loop.
                            If PrintHelpers.ContainsText(lsLineToDisplay, EmbeddedStringTable.GetString(24236)) Or PrintHelpers.ContainsText(lsLineToDisplay, EmbeddedStringTable.GetString(24259)) Or PrintHelpers.ContainsText(lsLineToDisplay, EmbeddedStringTable.GetString(24280)) Then
                                StartNewPage()
                                RenderLineNumber(True)
                            End If

                            lvStyle = GetStyleForFont(enFonts.TOKEN_LINE_NUMBERS)

                            If lvItem.Caption <> "" Then
                                lvParts = lvItem.Caption.Split(" "c)
                                For i = 0 To lvParts.Length - 1
                                    lvRenderObject = AppendStyledText(lvParts(i) & EmbeddedStringTable.GetString(269), lvStyle)
                                Next
                            End If
                        End If

                        ' The image path is the text after string 24337, then after string 24348,
                        ' then before string 49. One leading and one trailing string 21861 are
                        ' removed.
                        If PrintHelpers.ContainsText(lvItem.Caption, EmbeddedStringTable.GetString(24328)) Then
                            Dim lsImagePath As String = ""
                            Dim lsAfter As String
                            Dim lsMarker As String

                            lsAfter = PrintHelpers.TextAfter(lvItem.Caption, EmbeddedStringTable.GetString(24337))
                            lsMarker = EmbeddedStringTable.GetString(24348)
                            lsImagePath = PrintHelpers.TextBefore(PrintHelpers.TextAfter(lsAfter, lsMarker), EmbeddedStringTable.GetString(49))

                            If PrintHelpers.StartsWithText(lsImagePath, EmbeddedStringTable.GetString(21861)) Then
                                lsImagePath = PrintHelpers.TextAfter(lsImagePath, EmbeddedStringTable.GetString(21861))
                            End If

                            If PrintHelpers.EndsWithText(lsImagePath, EmbeddedStringTable.GetString(21861)) Then
                                lsImagePath = PrintHelpers.TextBefore(lsImagePath, EmbeddedStringTable.GetString(21861))
                            End If

                            ' A folder F and a name N give F, string 24357, N; if F already ends
                            ' with string 24357 nothing is added; with an empty folder N is used
                            ' as it stands.
                            If PrintHelpers.Config.DesignerImage.ImageFolder.EndsWith(EmbeddedStringTable.GetString(24357)) Then
                                lsImagePath = PrintHelpers.Config.DesignerImage.ImageFolder & lsImagePath
                            ElseIf PrintHelpers.Config.DesignerImage.ImageFolder <> "" Then
                                lsImagePath = PrintHelpers.Config.DesignerImage.ImageFolder & EmbeddedStringTable.GetString(24357) & lsImagePath
                            End If

                            ' Rendered comments already hold the caption's words; otherwise the
                            ' caption is printed here.
                            If Not renderComments Then
                                ' This uses whatever style the previous token left in lvStyle.
                                lvRenderObject = AppendStyledText(lvItem.Caption, lvStyle)
                            End If

                            ' Images are added only for existing files; FinaliseSourceCodeLines
                            ' runs first, so the code lines printed so far come before the image
                            ' in the body.
                            If System.IO.File.Exists(lsImagePath) Then
                                sourceRender.FinaliseSourceCodeLines()

                                With renderTarget
                                    Dim lvArea As New C1.C1Preview.RenderArea
                                    Dim lvImage As New C1.C1Preview.RenderImage

                                    lvImage.Image = System.Drawing.Image.FromFile(lsImagePath)

                                    ' Each configured alignment maps to a fixed FlowAlignEnum
                                    ' value; any other setting keeps the area's default alignment.
                                    Select Case PrintHelpers.Config.DesignerImage.Alignment
                                        Case PrintHelpers.ContentKind.ContentComment
                                            lvArea.Style.FlowAlign = CType(2, C1.C1Preview.FlowAlignEnum)
                                        Case PrintHelpers.ContentKind.ContentCode
                                            lvArea.Style.FlowAlign = CType(1, C1.C1Preview.FlowAlignEnum)
                                        Case PrintHelpers.ContentKind.ContentText
                                            lvArea.Style.FlowAlign = CType(3, C1.C1Preview.FlowAlignEnum)
                                    End Select

                                    lvArea.Children.Add(lvImage)
                                    CType(sourceRender.PrintDocument, C1.C1Preview.C1PrintDocument).Body.Children.Add(lvArea)
                                End With
                            End If
                        End If

                    ' Printed word by word like comments, each word followed by string 269, in the
                    ' word-wrapped text style.
                    Case PrintHelpers.RenderCode.Code06
                        lvStyle = GetStyleForFont(enFonts.TOKEN_WORD_WRAPPED_TEXT)
                        lvParts = lvItem.Caption.Split(" "c)
                        For i = 0 To lvParts.Length - 1
                            lvRenderObject = AppendStyledText(lvParts(i) & EmbeddedStringTable.GetString(269), lvStyle)
                        Next

                    Case PrintHelpers.RenderCode.Literal
                        lvStyle = GetStyleForFont(enFonts.TOKEN_CODE_LITERAL)
                        lvRenderObject = AppendStyledText(lvItem.Caption, lvStyle)

                    Case PrintHelpers.RenderCode.Keyword

                        ' A reserved word counts as a keyword only when the previous token is
                        ' neither string 3358 nor string 24360; otherwise it is styled and indexed
                        ' as an identifier.
                        If PrintHelpers.CharClass.IsReservedWord(lvItem.Caption) And lvPreviousItem.Caption <> EmbeddedStringTable.GetString(3358) And lvPreviousItem.Caption <> EmbeddedStringTable.GetString(24360) Then
                            lvStyle = GetStyleForFont(enFonts.TOKEN_C_C___USER_KEYWORDS)
                            lvRenderObject = AppendStyledText(lvItem.Caption, lvStyle)

                            Dim lsKeyword As String = lvItem.Caption
                            ' Matching ignores case because of Option Compare Text.
                            Select Case lsKeyword
                                Case EmbeddedStringTable.GetString(1635), EmbeddedStringTable.GetString(24363), EmbeddedStringTable.GetString(24376)
                                    If lvIndentInfo IsNot Nothing Then
                                        lvIndentInfo.IndentAfter = 0
                                    End If
                            End Select
                        Else
                            lvStyle = GetStyleForFont(enFonts.TOKEN_CODE_IDENTIFIER)
                            lvRenderObject = AppendStyledText(lvItem.Caption, lvStyle)
                            ' Recording the render object lets the index point to where this
                            ' occurrence was printed.
                            renderCollector.AddOccurrence(lvItem.Caption, lvRenderObject)
                        End If

                    Case PrintHelpers.RenderCode.Identifier
                        lvStyle = GetStyleForFont(enFonts.TOKEN_CODE_IDENTIFIER)
                        lvRenderObject = AppendStyledText(lvItem.Caption, lvStyle)
                        renderCollector.AddOccurrence(lvItem.Caption, lvRenderObject)

                    Case PrintHelpers.RenderCode.OperatorSymbol
                        lvStyle = GetStyleForFont(enFonts.TOKEN_COLLAPSIBLE_TEXT)
                        lvRenderObject = AppendStyledText(lvItem.Caption, lvStyle)

                    Case PrintHelpers.RenderCode.Code07
                        lvStyle = GetStyleForFont(enFonts.TOKEN_COLLAPSIBLE_TEXT)
                        lvRenderObject = AppendStyledText(lvItem.Caption, lvStyle)

                    Case Else
                        lvStyle = GetStyleForFont(enFonts.TOKEN_CODE_IDENTIFIER)
                        If lvItem.Caption <> "" Then
                            lvRenderObject = AppendStyledText(lvItem.Caption, lvStyle)
                        End If

                End Select

                procName = EmbeddedStringTable.GetString(24299)
                ' The previous token is kept for the keyword test on the next token.
                lvPreviousItem = lvItem
                lvItem = GetItemResult(lvStatements, llIndex)
            Loop

        Catch ex As Exception
            ' The rest of the line is skipped on error, but indent changes already applied remain
            ' in sourceRender.
            PrintHelpers.ReportException(ex, procName)
        End Try

    End Sub

    ''' <summary>
    ''' Start the current text on a new page
    ''' </summary>
    Friend Sub StartNewPage()

        sourceRender.StartCurrentTextOnNewPage()

    End Sub

#End Region

#Region "IDisposable Support"
    ''' <summary>
    '''  IDisposable
    ''' </summary>
    ''' <param name="disposing"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub ReleaseResources(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If indenter IsNot Nothing Then
                    indenter.Dispose()
                    indenter = Nothing
                End If
                If tokenizer IsNot Nothing Then
                    tokenizer.Dispose()
                    tokenizer = Nothing
                End If
            End If
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Friend Sub Dispose() Implements IDisposable.Dispose
        ReleaseResources(True)
        ' Tells the runtime not to run a finalizer for this object, since its resources have
        ' already been released.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
End Namespace
