' Wraps an S1RenderSourceCode renderer so callers can add text, styled text, divider lines, a
' header and line numbers to a print preview document. Most of the output methods do nothing while
' PrintHelpers.IsPrintingActive is true. Each method except WriteHeader sets the PrintHelpers.Log
' context first. Most of them pass exceptions to PrintHelpers.ReportException instead of throwing,
' and the text methods then return a RenderEmpty placeholder. Line numbering shares state with
' other code through PrintHelpers.LastTicks, PrintHelpers.PrintCopies and the host window's
' OutputLineCount. GetItemResult walks an ArrayList of OutlineEntry items with an index that the
' caller holds.
Option Compare Text

Imports BelveNex.PrintPreview

Namespace CodePrinting
Friend Class SourceCodeRenderer2
    Private Const ModuleName As String = "clsParseBasic"

    ''' <summary>
    ''' Every drawing call in this class goes to this renderer, including line numbers, divider
    ''' lines and new lines.
    ''' </summary>
    Private m_Renderer As S1RenderSourceCode
    Private m_Host As VBAcodePrint.SolutionExplorerWindow

    Friend Sub New(ByRef renderer As S1RenderSourceCode, ByRef host As VBAcodePrint.SolutionExplorerWindow)
        m_Renderer = renderer
        m_Host = host
    End Sub

    ''' <summary>
    ''' Draws a divider using the border width from DividerLineOptions for the given indent kind.
    ''' The caller's indentKind is set to IndentNone through ByRef only after the line has been
    ''' drawn.
    ''' </summary>
    Friend Sub DrawDivider(
        ByRef indentKind As PrintHelpers.IndentKind,
        ByVal lineIndex As Integer
    )

        Const procName As String = ""

        Try
            Dim stepName As String = ""

            Dim lineWidth As Short, lineColor As Color, found As Boolean = False

            PrintHelpers.Log _
                .SetContext(EmbeddedStringTable.GetString(23804),
                           EmbeddedStringTable.GetString(24015),
                           "")

            ' Leaving here skips both the drawing and the reset, so the caller's indentKind keeps
            ' its value while printing is active.
            If PrintHelpers.IsPrintingActive Then Exit Sub

            stepName = EmbeddedStringTable.GetString(24046)

            lineWidth = PrintHelpers _
                .Config _
                .DividerLineOptions(indentKind).Border.LineWidth

            ' With ColorMode off, the divider is black whatever colour is configured for this
            ' indent kind.
            If Not PrintHelpers.Config.FontManager.ColorMode Then
                lineColor = Color.Black
            Else
                lineColor = PrintHelpers _
                    .Config _
                    .DividerLineOptions(indentKind).Border.LineColor
            End If

            m_Renderer.DrawDividerLine(lineColor, lineWidth)

            indentKind = PrintHelpers.IndentKind.IndentNone

        Catch ex As Exception
            PrintHelpers _
                .ReportException(ex,
                                 procName)

        End Try
    End Sub

    ''' <summary>
    ''' AppendText passes this style through unchanged, so it is Nothing until a caller sets it.
    ''' </summary>
    Friend Property CurrentStyle As C1.C1Preview.Style

    ''' <summary>
    ''' Returns the renderer's object for the text, or the RenderEmpty placeholder when printing is
    ''' active or the renderer throws.
    ''' </summary>
    Friend Function AppendStyledText(ByVal text As String,
                                     ByVal style As C1.C1Preview.Style) As C1.C1Preview.RenderObject

        Dim procName As String = ""
        Dim result As C1.C1Preview.RenderObject = New C1.C1Preview.RenderEmpty

        Try
            PrintHelpers.Log _
                .SetContext(EmbeddedStringTable.GetString(23804),
                           EmbeddedStringTable.GetString(2225),
                           "")

            If Not PrintHelpers.IsPrintingActive Then
                result = m_Renderer.AppendText(text,
                                               style)
            End If

        Catch ex As Exception
            PrintHelpers _
                .ReportException(ex,
                                 procName)

        End Try

        Return result

    End Function

    Friend Function AppendText(ByVal text As String) As C1.C1Preview.RenderObject

        Const procName As String = ""

        Dim result As C1.C1Preview.RenderObject = New C1.C1Preview.RenderEmpty

        Try
            PrintHelpers.Log _
                .SetContext(EmbeddedStringTable.GetString(23804),
                           EmbeddedStringTable.GetString(2225),
                           "")

            ' Under VB string rules a Nothing string also equals "", so null text takes this path
            ' too. The parameterless renderer call runs even while printing is active, and its
            ' result is returned directly.
            If text = "" Then
                Return m_Renderer.AppendText()

            End If

            If Not PrintHelpers.IsPrintingActive Then
                result = m_Renderer.AppendText(text,
                                               CurrentStyle)
            End If

        Catch ex As Exception
            PrintHelpers _
                .ReportException(ex,
                                 procName)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Index is advanced before reading, so start at -1 to get item 0. The increment stays even
    ''' past the end: with 3 items and index 2, index becomes 3 and an EndOfLine entry is returned. Any
    ''' exception returns ReadFailed.
    ''' </summary>
    Friend Function GetItemResult(ByVal items As ArrayList,
                                  ByRef index As Integer) As PrintHelpers.OutlineEntry

        Const procName As String = ""

        Try
            PrintHelpers.Log _
                .SetContext(EmbeddedStringTable.GetString(23804),
                           EmbeddedStringTable.GetString(24049),
                           "")

            index = index + 1

            ' A negative start index is not caught by this test. For example, -2 becomes -1,
            ' items(-1) throws, and ReadFailed is returned.
            If Not index < items.Count Then
                Return New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.EndOfLine,
                                                     "", False, False)
            End If

            ' An element that is not an OutlineEntry makes DirectCast throw, which also gives
            ' ReadFailed.
            Return DirectCast(items(index),
                              PrintHelpers.OutlineEntry)

        Catch ex As Exception
            Return New PrintHelpers.OutlineEntry(PrintHelpers.RenderCode.ReadFailed,
                                                 "", False, False)
        End Try

    End Function

    ''' <summary>
    ''' Handles queued window messages so the UI responds during long rendering loops. Event
    ''' handlers may run inside this call.
    ''' </summary>
    Friend Sub ProcessPendingEvents()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Writes a fixed header line in BasicPrintFont and starts a new line. It then adds an empty
    ''' run in the same font and clears ContinuationLine. Exceptions are not caught here.
    ''' </summary>
    Friend Sub WriteHeader()

        If Not PrintHelpers.IsPrintingActive _
        Then
            Dim headerObject As C1.C1Preview.RenderObject

            headerObject = AppendStyledText(EmbeddedStringTable.GetString(269),
                                            GetStyleForFont(enFonts.BasicPrintFont))
            m_Renderer.NewLine()

            headerObject = AppendStyledText("",
                                            GetStyleForFont(enFonts.BasicPrintFont))

            m_Renderer.ContinuationLine = False
        End If

    End Sub

    Friend Sub RenderLineNumber(Optional ByVal renderNow As Boolean = True)

        Const procName As String = ""

        Try
            PrintHelpers.Log _
                .SetContext(EmbeddedStringTable.GetString(23804),
                           EmbeddedStringTable.GetString(24074),
                           "")

            ' The renderer's flag keeps the number from being output twice on the same line.
            If Not m_Renderer.isLineNumberRendered Then

                If PrintHelpers _
                        .Config _
                        .LineNumberOptions _
                        .Interval = 0 Then

                    ' This changes the shared configuration, so an interval of 0 stays 1 for later
                    ' calls as well.
                    PrintHelpers.Config.LineNumberOptions.Interval = 1

                End If

                ' LastTicks counts the lines processed and is copied to the host window's
                ' OutputLineCount.
                PrintHelpers.LastTicks = PrintHelpers.LastTicks + 1

                m_Host.OutputLineCount = PrintHelpers.LastTicks

                Dim lineNumberStyle As C1.C1Preview.Style

                ' If HasLineNumbers is set and PrintCopies is not -1, the current number is output
                ' without being advanced. In the OutputLineNumbers branch the number is output and
                ' then advanced, so 5 is shown and 6 is stored for the next line.
                If PrintHelpers _
                        .Config _
                        .LineNumberOptions _
                        .HasLineNumbers _
                And PrintHelpers.PrintCopies <> -1 _
                Then

                    lineNumberStyle = GetStyleForFont(enFonts.LineNumberFont)

                    m_Renderer.LineNumberStyle = lineNumberStyle

                    m_Renderer.SetLineNumberToOutput(PrintHelpers.PrintCopies)

                Else
                    If PrintHelpers _
                            .Config _
                            .LineNumberOptions _
                            .OutputLineNumbers _
                    Then

                        lineNumberStyle = GetStyleForFont(enFonts.LineNumberFont)

                        m_Renderer.LineNumberStyle = lineNumberStyle

                        m_Renderer.SetLineNumberToOutput(PrintHelpers.PrintCopies)

                        PrintHelpers.PrintCopies = PrintHelpers.PrintCopies + 1

                    Else
                        ' Passes -1, the same value the first branch excludes.
                        m_Renderer.SetLineNumberToOutput(-1)

                    End If
                End If
            End If

        Catch ex As Exception
            PrintHelpers _
                .ReportException(ex,
                                 procName)
        End Try

    End Sub

    ''' <summary>
    ''' Looks the style up in the renderer's print document on every call; nothing is cached.
    ''' </summary>
    Friend Function GetStyleForFont(ByVal font As enFonts) As C1.C1Preview.Style

        Return m_Renderer.PrintDocument().getStyle(font)

    End Function

End Class
End Namespace
