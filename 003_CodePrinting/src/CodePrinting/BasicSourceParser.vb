' Splits one physical source line into a list of OutlineEntry tokens, each tagged with a render
' code such as whitespace, keyword, identifier, literal, comment, punctuation or directive marker,
' for printing. TokenizeLine is called once per line and appends to a list the caller passes in.
' The continuation flag, base indent, previous level, group flag and group depth persist between
' calls, so lines must be fed in source order for continuation indentation and group flags to come
' out right. Option Compare Text makes every Select Case string match and range below use text
' comparison rather than binary ordinal comparison.
Option Compare Text
Option Strict Off
Option Explicit On
Imports System.Text

Namespace CodePrinting

''' <summary>
''' One instance carries per-file state across lines, so a new instance, or a fresh sequence of
''' calls, is needed for each separate source.
''' </summary>
Friend Class BasicSourceParser
    Implements IDisposable
    Const ModuleName As String = "clsParseBasic"

    Dim m_Items As New ArrayList
    ''' <summary>
    ''' Set only by the continuation branch of TokenizeLine; while it is true, the next call indents
    ''' relative to m_BaseIndent instead of recording a new base.
    ''' </summary>
    Dim m_LineContinued As Boolean
    ''' <summary>
    ''' Replaced at the start of every TokenizeLine call, so the parameterless IsKeyword only
    ''' answers for the line most recently tokenized.
    ''' </summary>
    Dim m_Scanner As SourceScanner
    ''' <summary>
    ''' Outline level of the last line that began a logical line; a continued line with a higher
    ''' level has one indentWidth taken off its indent.
    ''' </summary>
    Dim m_PrevLevel As Integer
    ''' <summary>
    ''' Copied onto every token as it is created; true while at least one group opening has no
    ''' matching closing yet.
    ''' </summary>
    Dim m_InGroup As Boolean
    ' How many groups are open, so a nested closing leaves the outer group open.
    Dim m_GroupDepth As Integer
    Dim m_Started As Boolean
    ''' <summary>
    ''' Suffixes tested by both IsKeyword overloads; the constructor fills it with a single string
    ''' table entry.
    ''' </summary>
    Dim m_ContinuationMarks As String()
    ''' <summary>
    ''' Leading count of the first physical line of a logical line; continued lines are indented by
    ''' their own count minus this.
    ''' </summary>
    Dim m_BaseIndent As Integer

    ''' <summary>
    ''' Guards ReleaseResources so the scanner is released at most once.
    ''' </summary>
    Dim disposedValue As Boolean
    Sub New()
        MyBase.New()
        m_PrevLevel = 0
        m_Started = False
        m_LineContinued = False
        m_InGroup = False
        m_BaseIndent = 0

        m_PrevLevel = 0


        m_ContinuationMarks = {EmbeddedStringTable.GetString(5036)}
    End Sub
    ''' <summary>
    ''' Builds a throwaway scanner over the given text and reports whether it ends with any
    ''' continuation mark, without touching m_Scanner or other state.
    ''' </summary>
    Friend Function IsKeyword(ByVal text As String) As Boolean
        Dim scanner As SourceScanner

        scanner = New SourceScanner(text)
        IsKeyword = scanner.EndsWithAny(m_ContinuationMarks)
    End Function
    ''' <summary>
    ''' Same test against the current line's scanner; TokenizeLine calls it right after consuming
    ''' the continuation character, so the answer depends on the scanner state at that point.
    ''' </summary>
    Friend Function IsKeyword() As Boolean

        IsKeyword = m_Scanner.EndsWithAny(m_ContinuationMarks)
    End Function

    ''' <summary>
    ''' Appends the tokens of one line, starting at position, to the caller's list. Each token gets
    ''' isVisible and the current group flag. skipIndent only suppresses the leading whitespace
    ''' token of a line that starts a logical line; level and indentWidth only matter when the
    ''' previous line was continued.
    ''' </summary>
    Friend Sub TokenizeLine(ByRef lineChars() As Char, ByRef position As Integer, ByRef tokens As ArrayList, ByVal isVisible As Boolean, ByVal section As PrintHelpers.SectionKind, ByVal skipIndent As Boolean, ByVal level As Integer, ByVal indentWidth As Integer)
        Dim errorContext As String = ""
        Try
            ' Sets the logging context before any work, so an exception caught below is reported
            ' under this method's context.
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(23804), EmbeddedStringTable.GetString(23831), "")


            Dim sb As StringBuilder
            Dim ch As String = ""
            Dim indent As Integer
            Dim spaces As Integer = 0
            ' A new scanner per call, positioned at the given offset into the line's characters.
            m_Scanner = New SourceScanner(lineChars, position)
            spaces = 0

            ' Consumes and counts the leading run of characters matching string table entry 269;
            ' the count is later emitted as that many space characters rather than as the original
            ' characters.
            While 1 = 1
                ch = m_Scanner.PeekChar()
                Select Case ch
                    Case EmbeddedStringTable.GetString(269)
                        ch = m_Scanner.ReadChar()
                        spaces += 1
                    Case Else
                        Exit While
                End Select
            End While

            ' Example: base indent 4, this line starts with 12 such characters, level went up by
            ' one and indentWidth is 4, so indent = 12 - 4 - 4 = 4 and one four-space token is
            ' added; a result of zero or less adds nothing.
            If m_LineContinued Then
                indent = spaces - m_BaseIndent
                If level > m_PrevLevel Then
                    indent = indent - indentWidth
                End If
                If indent > 0 Then
                    tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Whitespace, New String(" "c, indent), isVisible, m_InGroup))
                End If
            Else
                ' Starting a logical line: record its indent and level so that any following
                ' continued lines are measured against them.
                m_BaseIndent = spaces
                m_PrevLevel = level
                ' skipIndent has no effect on continued lines, which still get their relative
                ' indent above.
                If Not skipIndent Then
                    If spaces > 0 Then
                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Whitespace, New String(" "c, spaces), isVisible, m_InGroup))
                    End If
                End If
            End If
            ' Each pass dispatches on the next character; only the end-of-line and continuation
            ' cases leave the loop, and every other case consumes at least one character, so the
            ' loop always advances.
            While 1 = 1
                ch = m_Scanner.PeekChar()
                Select Case ch
                    Case EmbeddedStringTable.GetString(23842)
                        ' The end-of-line case leaves m_LineContinued unchanged; only the
                        ' continuation case below assigns it.
                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.EndOfLine, "", isVisible, m_InGroup))
                        Exit While
                    Case EmbeddedStringTable.GetString(2141)
                        ch = m_Scanner.ReadChar()
                        ' The continuation character is consumed and emitted as a token with an
                        ' empty caption; what follows it on the line is not tokenized.
                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.LineContinuation, "", isVisible, m_InGroup))
                        m_LineContinued = IsKeyword()
                        Exit While
                    Case EmbeddedStringTable.GetString(269)
                        ' Whitespace inside the line is collapsed into one token holding the whole
                        ' run.
                        sb = New StringBuilder()
                        ch = m_Scanner.ReadChar()
                        sb.Append(ch)
                        While 1 = 1
                            ch = m_Scanner.PeekChar()
                            Select Case ch
                                Case EmbeddedStringTable.GetString(269)
                                    ch = m_Scanner.ReadChar()
                                    sb.Append(ch)
                                Case Else
                                    Exit While
                            End Select
                        End While

                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Whitespace, sb.ToString(), isVisible, m_InGroup))
                    ' A word starts with a character in the table ranges 23845–23848 or
                    ' 23851–23854 or equal to entry 18559.
                    Case EmbeddedStringTable.GetString(23845) To EmbeddedStringTable.GetString(23848), EmbeddedStringTable.GetString(23851) To EmbeddedStringTable.GetString(23854), EmbeddedStringTable.GetString(18559)
                        sb = New StringBuilder()
                        ch = m_Scanner.ReadChar()
                        sb.Append(ch)
                        ' If the text after the first character matches entry 23857, the whole
                        ' rest of the line, up to but not including an end-of-line or continuation
                        ' character, becomes one comment token.
                        If m_Scanner.MatchesAt(EmbeddedStringTable.GetString(23857)) Then
                            errorContext = EmbeddedStringTable.GetString(23866)
                            While 1 = 1
                                ch = m_Scanner.PeekChar()
                                Select Case ch
                                    Case EmbeddedStringTable.GetString(2141), EmbeddedStringTable.GetString(23842)
                                        Exit While
                                    Case Else
                                        ch = m_Scanner.ReadChar()
                                        sb.Append(ch)
                                End Select
                            End While

                            tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Comment, sb.ToString(), isVisible, m_InGroup))
                        Else
                            errorContext = EmbeddedStringTable.GetString(23909)
                            While 1 = 1
                                ch = m_Scanner.PeekChar()
                                Select Case ch
                                    ' Later characters of a word may also fall in the range
                                    ' 8962–23952 or equal entry 23955.
                                    Case EmbeddedStringTable.GetString(23845) To EmbeddedStringTable.GetString(23848), EmbeddedStringTable.GetString(23851) To EmbeddedStringTable.GetString(23854), EmbeddedStringTable.GetString(8962) To EmbeddedStringTable.GetString(23952), EmbeddedStringTable.GetString(18559), EmbeddedStringTable.GetString(23955)
                                        ch = m_Scanner.ReadChar()
                                        sb.Append(ch)
                                    Case Else
                                        Exit While
                                End Select
                            End While

                            ' Merge check: with at least two tokens already in the list, the last
                            ' two captions plus this word are joined. Example: prior tokens A and
                            ' B and word W; if A+B+W is reserved, A and B are removed and one
                            ' keyword token A+B+W is added. With fewer than two prior tokens no
                            ' merge is tried.
                            Dim lastIndex As Integer = tokens.Count - 1
                            Dim combined As String = ""
                            If lastIndex > 0 Then
                                combined = ""
                                Dim lastitem As PrintHelpers.OutlineEntry = CType(tokens.Item(lastIndex - 1), PrintHelpers.OutlineEntry)
                                Dim lastitem2 As PrintHelpers.OutlineEntry = CType(tokens.Item(lastIndex), PrintHelpers.OutlineEntry)
                                combined = lastitem.Caption + lastitem2.Caption + sb.ToString()
                                If PrintHelpers.CharClass.IsReservedWord(combined) Then
                                    tokens.RemoveRange(lastIndex - 1, 2)
                                    tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Keyword, combined, isVisible, m_InGroup))
                                Else
                                    If PrintHelpers.CharClass.IsReservedWord(sb.ToString()) Then
                                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Keyword, sb.ToString(), isVisible, m_InGroup))
                                    Else
                                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Identifier, sb.ToString(), isVisible, m_InGroup))
                                    End If
                                End If
                            Else
                                If PrintHelpers.CharClass.IsReservedWord(sb.ToString()) Then
                                    tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Keyword, sb.ToString(), isVisible, m_InGroup))
                                Else
                                    tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Identifier, sb.ToString(), isVisible, m_InGroup))
                                End If
                            End If

                        End If
                    ' ch still holds the peeked character, so appending before ReadChar stores the
                    ' same character that is then consumed.
                    Case EmbeddedStringTable.GetString(46)
                        sb = New StringBuilder()
                        sb.Append(ch)
                        ch = m_Scanner.ReadChar()
                        ' The flag and depth are raised before the token is created, so the
                        ' opening token itself carries a true group flag.
                        m_InGroup = True
                        m_GroupDepth += 1
                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Punctuation, sb.ToString(), isVisible, m_InGroup))
                    Case EmbeddedStringTable.GetString(49)
                        sb = New StringBuilder()
                        ch = m_Scanner.ReadChar()
                        sb.Append(ch)
                        ' Updated before the token is added, so a matched closing token carries a
                        ' false group flag unless it closes a nested group. A closing without an
                        ' opening gets a different render code.
                        If m_InGroup Then
                            m_GroupDepth -= 1
                            m_InGroup = m_GroupDepth > 0
                            tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Punctuation, sb.ToString(), isVisible, m_InGroup))
                        Else
                            ' The depth is only decremented while m_InGroup is true, which
                            ' requires a depth of at least one, so an unmatched closing never
                            ' drives m_GroupDepth below zero.
                            tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.OperatorSymbol, sb.ToString(), isVisible, m_InGroup))
                        End If
                    ' A run starting in the range 8962–23952 continues through that range and
                    ' entry 3358 and becomes one literal token.
                    Case EmbeddedStringTable.GetString(8962) To EmbeddedStringTable.GetString(23952)
                        sb = New StringBuilder()
                        ch = m_Scanner.ReadChar()
                        sb.Append(ch)
                        While 1 = 1
                            ch = m_Scanner.PeekChar()
                            Select Case ch
                                Case EmbeddedStringTable.GetString(8962) To EmbeddedStringTable.GetString(23952), EmbeddedStringTable.GetString(3358)
                                    ch = m_Scanner.ReadChar()
                                    sb.Append(ch)
                                Case Else
                                    Exit While
                            End Select
                        End While

                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Literal, sb.ToString(), isVisible, m_InGroup))
                    ' After the entry 9740 character, if the next one matches entry 24003 a run of
                    ' characters from the listed ranges is added; otherwise the literal holds just
                    ' the first character.
                    Case EmbeddedStringTable.GetString(9740)
                        errorContext = EmbeddedStringTable.GetString(23958)
                        sb = New StringBuilder()
                        ch = m_Scanner.ReadChar()
                        sb.Append(ch)
                        ch = m_Scanner.PeekChar()
                        Select Case ch
                            Case EmbeddedStringTable.GetString(24003)
                                ch = m_Scanner.ReadChar()
                                sb.Append(ch)
                                While 1 = 1
                                    ch = m_Scanner.PeekChar()
                                    Select Case ch
                                        Case EmbeddedStringTable.GetString(23845) To EmbeddedStringTable.GetString(24006), EmbeddedStringTable.GetString(23851) To EmbeddedStringTable.GetString(24009), EmbeddedStringTable.GetString(9740)
                                            ch = m_Scanner.ReadChar()
                                            sb.Append(ch)
                                        Case EmbeddedStringTable.GetString(8962) To EmbeddedStringTable.GetString(23952)
                                            ch = m_Scanner.ReadChar()
                                            sb.Append(ch)
                                        Case Else
                                            Exit While
                                    End Select
                                End While
                        End Select
                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Literal, sb.ToString(), isVisible, m_InGroup))
                    ' A lone entry 3358 character becomes a one-character literal.
                    Case EmbeddedStringTable.GetString(3358)
                        sb = New StringBuilder()
                        ch = m_Scanner.ReadChar()
                        sb.Append(ch)
                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Literal, sb.ToString(), isVisible, m_InGroup))
                    ' Runs to the end of the line; a continuation character is left unread so the
                    ' main loop still handles it and updates the continuation state.
                    Case EmbeddedStringTable.GetString(20810)
                        sb = New StringBuilder()
                        ch = m_Scanner.ReadChar()
                        sb.Append(ch)
                        While 1 = 1
                            ch = m_Scanner.PeekChar()
                            Select Case ch
                                Case EmbeddedStringTable.GetString(2141), EmbeddedStringTable.GetString(23842)
                                    Exit While
                                Case Else
                                    ch = m_Scanner.ReadChar()
                                    sb.Append(ch)
                            End Select
                        End While

                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Comment, sb.ToString(), isVisible, m_InGroup))
                    ' The character is emitted as an operator first; if entry 23857 follows it, a
                    ' comment token is added as well, and because sb is seeded with ch that
                    ' comment caption begins with the same character again.
                    Case EmbeddedStringTable.GetString(24012)
                        sb = New StringBuilder()
                        ch = m_Scanner.ReadChar()
                        sb.Append(ch)
                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.OperatorSymbol, sb.ToString(), isVisible, m_InGroup))
                        If m_Scanner.MatchesAt(EmbeddedStringTable.GetString(23857)) Then
                            sb = New StringBuilder()
                            sb.Append(ch)
                            While 1 = 1
                                ch = m_Scanner.PeekChar()
                                Select Case ch
                                    Case EmbeddedStringTable.GetString(2141), EmbeddedStringTable.GetString(23842)
                                        Exit While
                                    Case Else
                                        ch = m_Scanner.ReadChar()
                                        sb.Append(ch)
                                End Select
                            End While
                            tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Comment, sb.ToString(), isVisible, m_InGroup))
                        End If
                    ' Reads up to and including the next matching delimiter. Example: delimiter,
                    ' x, delimiter, delimiter, y, delimiter gives two literals, because the first
                    ' close ends the token and the next pass starts another. An unclosed literal
                    ' stops before end of line or continuation.
                    Case EmbeddedStringTable.GetString(21861)
                        sb = New StringBuilder()
                        ch = m_Scanner.ReadChar()
                        sb.Append(ch)
                        While 1 = 1
                            ch = m_Scanner.PeekChar()
                            Select Case ch
                                Case EmbeddedStringTable.GetString(21861)
                                    ch = m_Scanner.ReadChar()
                                    sb.Append(ch)
                                    Exit While
                                Case EmbeddedStringTable.GetString(2141), EmbeddedStringTable.GetString(23842)
                                    Exit While
                                Case Else
                                    ch = m_Scanner.ReadChar()
                                    sb.Append(ch)
                            End Select
                        End While
                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Literal, sb.ToString(), isVisible, m_InGroup))
                    ' The marker character gets its own token, then the following word-like run
                    ' becomes a punctuation token, which has an empty caption when no character
                    ' matches.
                    Case EmbeddedStringTable.GetString(18562)
                        sb = New StringBuilder()
                        ch = m_Scanner.ReadChar()
                        sb.Append(ch)
                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.DirectiveMarker, sb.ToString(), isVisible, m_InGroup))
                        sb = New StringBuilder()
                        While 1 = 1
                            ch = m_Scanner.PeekChar()
                            Select Case ch
                                Case EmbeddedStringTable.GetString(23845) To EmbeddedStringTable.GetString(23848), EmbeddedStringTable.GetString(23851) To EmbeddedStringTable.GetString(23854)
                                    ch = m_Scanner.ReadChar()
                                    sb.Append(ch)

                                Case EmbeddedStringTable.GetString(8962) To EmbeddedStringTable.GetString(23952), EmbeddedStringTable.GetString(18559), EmbeddedStringTable.GetString(23955)
                                    ch = m_Scanner.ReadChar()
                                    sb.Append(ch)
                                Case Else
                                    Exit While
                            End Select
                        End While

                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Punctuation, sb.ToString(), isVisible, m_InGroup))
                    ' Any other character becomes a one-character punctuation token.
                    Case Else
                        sb = New StringBuilder()
                        ch = m_Scanner.ReadChar()
                        sb.Append(ch)
                        tokens.Add(New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.Punctuation, sb.ToString(), isVisible, m_InGroup))
                End Select
            End While

            ' Trims the caller's shared list after every line, including earlier lines' tokens.
            tokens.TrimToSize()
        Catch ex As Exception
            ' errorContext holds the label of the last labelled branch entered during this call,
            ' or an empty string; tokens added before the failure stay in the list.
            PrintHelpers.ReportException(ex, errorContext)
        End Try
    End Sub


#Region "IDisposable Support"

    ''' <summary>
    ''' The scanner is released only on an explicit dispose; disposedValue is set either way, so
    ''' later calls do nothing.
    ''' </summary>
    Protected Overridable Sub ReleaseResources(ByVal disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If m_Scanner IsNot Nothing Then
                    m_Scanner.Dispose()
                    m_Scanner = Nothing
                End If
            End If
        End If
        disposedValue = True
    End Sub

#Region " IDisposable Support "
    ''' <summary>
    ''' Releases the scanner and tells the runtime not to finalize this instance.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
        ReleaseResources(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
End Namespace
