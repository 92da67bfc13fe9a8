Namespace CodePrinting

''' <summary>
''' Reads a line of source code one character at a time. Past the end, PeekChar and ReadChar give
''' PrintHelpers.NullChar.
''' </summary>
Friend Class SourceScanner
    Implements IDisposable

    Private m_Chars As Char()
    Private m_Position As Integer

    Friend Sub New(ByVal text As String)
        Me.New(If(text, "").ToCharArray(), 0)
    End Sub

    Friend Sub New(ByVal chars As Char(), ByVal position As Integer)
        m_Chars = If(chars, New Char() {})
        m_Position = position
    End Sub

    ''' <summary>The character at the current position, which stays where it is.</summary>
    Friend Function PeekChar() As Char
        If m_Position >= m_Chars.Length Then Return PrintHelpers.NullChar
        Return m_Chars(m_Position)
    End Function

    ''' <summary>The character at the current position; the position moves past it.</summary>
    Friend Function ReadChar() As Char
        Dim ch As Char = PeekChar()
        If m_Position < m_Chars.Length Then m_Position += 1
        Return ch
    End Function

    ''' <summary>True when the text, in any case, comes next; nothing is read.</summary>
    Friend Function MatchesAt(ByVal text As String) As Boolean
        If m_Position + text.Length > m_Chars.Length Then Return False
        Return String.Compare(New String(m_Chars, m_Position, text.Length), text, StringComparison.OrdinalIgnoreCase) = 0
    End Function

    ''' <summary>True when the text, trailing blanks left out, ends with one of the marks.</summary>
    Friend Function EndsWithAny(ByVal marks As String()) As Boolean
        Dim text As String = New String(m_Chars).TrimEnd()
        Return marks.Any(Function(mark) mark.Length > 0 AndAlso text.EndsWith(mark, StringComparison.Ordinal))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Chars = New Char() {}
    End Sub
End Class

''' <summary>
''' One block instruction on the connection stack: the keyword, whether it opens, continues or
''' closes a block, and the lines it spans.
''' </summary>
Friend Class IndentInfo
    Friend Instruction As String
    Friend IsOpening As Boolean
    Friend IsContinuing As Boolean
    Friend IsClosing As Boolean
    Friend IsClosed As Boolean
    Friend StartLineNo As Integer
    Friend EndLineNo As Integer
    Private m_IndentAfter As Integer?

    ''' <summary>The indent change before the line is written: one step back for a closing or continuing line.</summary>
    Friend ReadOnly Property IndentBefore As Integer
        Get
            Return If(IsClosing OrElse IsContinuing, -1, 0)
        End Get
    End Property

    ''' <summary>The indent change after the line: one step in after an opening or continuing line, unless set.</summary>
    Friend Property IndentAfter As Integer
        Get
            Return If(m_IndentAfter, If(IsOpening OrElse IsContinuing, 1, 0))
        End Get
        Set(ByVal value As Integer)
            m_IndentAfter = value
        End Set
    End Property
End Class

End Namespace
