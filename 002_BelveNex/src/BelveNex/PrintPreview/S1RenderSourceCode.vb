' Lays out source code for print preview as a C1 RenderTable in which each printed line takes two
' table rows. The columns are, in order, an anchor, a line number, an outline marker, an optional
' connecting-line column, a run of indent-width text columns, a column taking the leftover width
' and a trailing column for a continuation marker. Callers set the indent level, line number and
' outline kind, add styled text with AppendText (which wraps long text onto continuation lines)
' and flush it with NewLine. AddCodeLine then fills the row's cells and SetupNextLine moves to the
' next row pair. Initialise must run before any line is built, and the text methods call it
' lazily. FinaliseSourceCodeLines adds the finished table to the document body and starts a fresh
' one.
Imports System.Drawing
Imports C1.C1Preview
Imports ResourceHelpers
Namespace BelveNex.PrintPreview

''' <summary>
''' Dispose releases only the reference to the divider; the table, styles and shapes are left as
''' they are.
''' </summary>
Public Class S1RenderSourceCode
    Implements IDisposable

    Private Const ModuleName As String = "S1RenderSourceCode"
    ''' <summary>
    ''' Fixed width in twips, one sixth of an inch, which CreateLineTable counts into the fixed
    ''' columns, subtracts again from the text area and gives to the trailing table column.
    ''' </summary>
    Private Const mSourceCodeIndentSize As Double = 240

    Private mAlternativeLineColor As Color
    Private mAlternativeLineColorAlphaBlend As Integer
    Private mAvailablePageWidth As Double
    Private mConnectingLineWidth As Double
    ''' <summary>
    ''' Column indexes are assigned by CreateLineTable and are -1 while the matching column is
    ''' absent; mConnectionLineColumn stays -1 unless connecting lines are drawn outside markup
    ''' mode.
    ''' </summary>
    Private mConnectionLineColumn As Integer
    Private mContinuationMarkerColumn As Integer
    Private mAnchorColumn As Integer
    Private mLineNumberColumn As Integer
    Private mOutlineMarkerColumn As Integer
    Private mColNumberSourceCode As Integer
    Private mConnectingLinesColor As Color
    Private mSourceCodeTextStyle As Style
    ''' <summary>
    ''' Holds the value of ConnectingLinesThickness, which AddConnectionLine formats into each
    ''' connecting line's UserData.
    ''' </summary>
    Private mlngMinLineHeight As Long
    Private mCurrentIndentLevel As Integer
    Private mCurrentLineConnectionType As BasPrintPreviewMain.LineConnectionType
    Private mCurrentLineNumber As Integer
    ''' <summary>
    ''' Top row of the two-row pair for the line being built; SetupNextLine adds 2 each time, so
    ''' after Initialise it starts at 3 and stays odd.
    ''' </summary>
    Private mCurrentRowIndex As Integer
    Private mCurrentOutlineKind As BasPrintPreviewMain.enOutlineKind
    Private mDrawConnectingLines As Boolean
    Private mConnectionColumnWidth As Integer
    Private mIndentLeft As Boolean
    ''' <summary>
    ''' Stack of row indexes, one entry per open indent level; AddCodeLine reads Count - 1 as the
    ''' previous line's indent level.
    ''' </summary>
    Private mConnectionLineRowIndexes As List(Of Integer)
    Private mIndentSize As Integer
    ''' <summary>
    ''' Twip width of one indent step, accessed through SourceCodeIntentSize; it is also the width
    ''' of every text column in the table.
    ''' </summary>
    Private mIndentWidth As Double
    Private misClosedOutline As Boolean
    Private mOutlineMarkerFont As Style
    Private mLabelConnectingLines As Boolean
    Private mConnectionLineImage As Image
    Private mLineNumber As Integer
    Private mLineNumberCharSize As Double
    Private mLineNumberDigits As Integer
    Private mLineNumberIncrement As Decimal
    Private mLineNumberFont As Style
    Private mSourceCodeTable As RenderTable
    ''' <summary>
    ''' Column count of the current table, so index mSourceCodeTableMaxColNo - 1 is the trailing
    ''' column that holds the continuation marker.
    ''' </summary>
    Private mSourceCodeTableMaxColNo As Integer
    ''' <summary>
    ''' Deepest indent level seen while drawing connecting lines; FinaliseSourceCodeLines uses it to
    ''' decide how many label columns to fill.
    ''' </summary>
    Private mMaxIndentLevel As Integer
    Private mOutlineColumnWidth As Integer
    Private mOutlineMarkerImage As Image
    Private mOutputLineNumbers As Boolean
    Private mPageWidth As Double
    Private misContinuationLine As Boolean
    Private mProcessingMarkupLanguage As Boolean
    Private mRenderDivider As S1RenderDivider
    Private mResetLineNumber As Boolean
    Private mMinLineHeight As Long = 0
    Private mPolygonLabelCorrection As RenderPolygon
    Private mPolygonPageBreakMarker As RenderPolygon
    Private mPolygonOutlineStart As RenderPolygon
    Private mPolygonOutlineMiddle As RenderPolygon
    Private mPolygonOutlineClosed As RenderPolygon
    Private mPolygonOutlineEnd As RenderPolygon
    Private mPolygonConnectionLine As RenderPolygon
    Private mPolygonOutlineOpen As RenderPolygon
    Private mPolygonContinuationMarker As RenderPolygon
    ''' <summary>
    ''' Paragraph collecting the current line's text; AddCodeLine places it in the text cell and
    ''' SetupNextLine replaces it with an empty one.
    ''' </summary>
    Private mRenderParagraph As RenderParagraph
    Private mS1PrintDocument As S1PrintDocument
    Private mShowGrid As Boolean
    ''' <summary>
    ''' Cells of the current row pair, each spanning both rows; all except mSourceCodeCell are
    ''' chosen by SetupNextLine, and mSourceCodeCell is chosen by MergeTextColumns.
    ''' </summary>
    Private mContinuationMarkerCell As TableCell
    Private mLineNumberCell As TableCell
    Private mSourceCodeCell As TableCell
    Private mOutlineMarkerCell As TableCell
    Private mAnchorCell As TableCell
    Private mTextStyle As Style
    Private mEnableEvents As Boolean
    ''' <summary>
    ''' Sum of the widths of all columns to the left of the text columns plus the indent allowance,
    ''' in twips; CalcRenderedLineWidth starts from it.
    ''' </summary>
    Private mFixedColumnsWidth As Double
    Private misWordWrapped As Boolean
    Private mDisposed As Boolean

    ''' <summary>
    ''' Sets no fields, so the print document, the styles, the divider and the connection stack stay
    ''' Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Create a new instance of the class specifying the 
    ''' source document.
    ''' </summary>
    ''' <param name="PrintDocument"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal PrintDocument As S1PrintDocument)

        mS1PrintDocument = PrintDocument

        ' Child styles of the document's style are created for source text, line numbers and
        ' general text.
        mSourceCodeTextStyle = mS1PrintDocument.Style.Children.Add()

        ' Indent level starts at 1, not 0.
        mCurrentIndentLevel = 1

        mCurrentLineConnectionType = BasPrintPreviewMain.LineConnectionType.None

        ' Row 0 until Initialise runs; NewPage treats 0 as nothing started yet.
        mCurrentRowIndex = 0
        mIndentSize = 1
        mLineNumber = 1
        mLineNumberDigits = 5

        ' An increment of 1 prints every line number; AddCodeLine prints only numbers divisible by
        ' this value.
        mLineNumberIncrement = 1

        mLineNumberFont = PrintDocument.Style.Children.Add()
        mOutputLineNumbers = True
        mRenderDivider = New S1RenderDivider()
        mResetLineNumber = False
        mTextStyle = mS1PrintDocument.Style.Children.Add()

        mPolygonLabelCorrection = Nothing
        mPolygonPageBreakMarker = Nothing
        mPolygonOutlineStart = Nothing
        mPolygonOutlineMiddle = Nothing
        mShowGrid = False
        mConnectionLineRowIndexes = New List(Of Integer)

        mS1PrintDocument.TagOpenParen = StringResources.GetString(2637)
        mS1PrintDocument.TagCloseParen = StringResources.GetString(2646)

        mCurrentOutlineKind = BasPrintPreviewMain.enOutlineKind.None
        mLabelConnectingLines = False
        misContinuationLine = False

        ' Usable width in twips is page width minus both margins: a 12240-twip page with 1440-twip
        ' margins gives 12240 - 1440 - 1440 = 9360. The wrapping in AppendText and the column
        ' layout in CreateLineTable both measure against this value.
        Dim Temp As Double
        Temp = mS1PrintDocument.PageLayout.PageSettings.Width.ConvertUnit(UnitTypeEnum.Twip)
        Temp -= mS1PrintDocument.PageLayout.PageSettings.LeftMargin.ConvertUnit(UnitTypeEnum.Twip)
        Temp -= mS1PrintDocument.PageLayout.PageSettings.RightMargin.ConvertUnit(UnitTypeEnum.Twip)
        AvailablePageWidth = Temp

        ' Full page width, margins included.
        PageWidth = mS1PrintDocument.PageLayout.PageSettings.Width.ConvertUnit(UnitTypeEnum.Twip)
    End Sub
    Public Property AlternativeLineColor() As Color
        Get
            Return mAlternativeLineColor
        End Get
        Set(ByVal Value As Color)
            mAlternativeLineColor = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as Integer through CInt, which rounds halves to even (2.5 becomes 2); SetupNextLine
    ''' uses it as the alpha of shaded rows, and values outside 0 to 255 make FromArgb throw there.
    ''' </summary>
    Public Property AlternativeLineColorAlphaBlend() As Decimal
        Get
            Return mAlternativeLineColorAlphaBlend
        End Get
        Set(ByVal Value As Decimal)
            mAlternativeLineColorAlphaBlend = CInt(Value)
        End Set
    End Property
    ''' <summary>
    ''' Used with Mod in AddCodeLine, so a value of zero makes every numbered flush throw
    ''' DivideByZeroException.
    ''' </summary>
    Public Property LineNumberIncrement() As Decimal
        Get
            Return mLineNumberIncrement
        End Get
        Set(ByVal Value As Decimal)
            mLineNumberIncrement = Value
        End Set
    End Property
    ''' <summary>
    ''' Set once by the constructor from the page settings; changing it later affects wrapping and
    ''' any table created afterwards, not columns already laid out.
    ''' </summary>
    <System.ComponentModel.Description("Returns page width after margins have been subtracted.")> _
    Public Property AvailablePageWidth() As Double
        Get
            Return mAvailablePageWidth
        End Get
        Set(ByVal Value As Double)
            mAvailablePageWidth = Value
        End Set
    End Property
    <System.ComponentModel.Description("Returns or sets the color for connecting lines.")> _
    Public Property ConnectingLinesColor() As Color
        Get
            Return mConnectingLinesColor
        End Get
        Set(ByVal Value As Color)
            mConnectingLinesColor = Value
        End Set
    End Property

    <System.ComponentModel.Description("Returns or sets the line thickness for connecting lines.")> _
    Public Property ConnectingLinesThickness() As Long
        Get
            Return mlngMinLineHeight
        End Get
        Set(ByVal Value As Long)
            mlngMinLineHeight = Value
        End Set
    End Property


    <System.ComponentModel.Description("Get set current indent level")> _
    Public Property CurrentIndentLevel() As Integer
        Get
            Return mCurrentIndentLevel
        End Get
        Set(ByVal Value As Integer)
            ' In markup mode the level is forced to 0 whatever is passed; otherwise negatives
            ' clamp to 0, so -3 becomes 0 while 4 stays 4.
            If ProcessingMarkupLanguage Then
                mCurrentIndentLevel = 0
            Else
                mCurrentIndentLevel = Value
                If mCurrentIndentLevel < 0 Then mCurrentIndentLevel = 0
            End If
        End Set
    End Property

    <System.ComponentModel.Description("Get set the type of connecting line for the current line")> _
    Public Property CurrentLineConnectionType() As BasPrintPreviewMain.LineConnectionType
        Get
            Return mCurrentLineConnectionType
        End Get
        Set(ByVal Value As BasPrintPreviewMain.LineConnectionType)
            mCurrentLineConnectionType = Value
        End Set
    End Property

    ''' <summary>
    ''' A value of -1 tells AddCodeLine to leave the line-number cell empty for the next flushed
    ''' line.
    ''' </summary>
    Public Property CurrentLineNumber() As Integer
        Get
            Return mCurrentLineNumber
        End Get
        Set(ByVal Value As Integer)
            mCurrentLineNumber = Value
        End Set
    End Property


    Public Property CurrentOutlineKind() As BasPrintPreviewMain.enOutlineKind
        Get
            Return mCurrentOutlineKind
        End Get
        Set(ByVal Value As BasPrintPreviewMain.enOutlineKind)
            mCurrentOutlineKind = Value
        End Set
    End Property


    Public ReadOnly Property CurrentRowIndex() As Integer
        Get
            Return mCurrentRowIndex
        End Get
    End Property


    Public ReadOnly Property Divider() As S1RenderDivider
        Get
            Return mRenderDivider
        End Get
    End Property
    <System.ComponentModel.Description("Returns or sets is connecting lines are to be drawn.")> _
    Public Property DrawConnectingLines() As Boolean
        Get
            Return mDrawConnectingLines
        End Get
        Set(ByVal Value As Boolean)
            mDrawConnectingLines = Value
        End Set
    End Property

    ''' <summary>
    ''' CreateLineTable resets this flag to False, so it only counts when set after the table
    ''' exists; MergeTextColumns then starts the text one column further left.
    ''' </summary>
    Public WriteOnly Property IndentLeft() As Boolean
        Set(ByVal Value As Boolean)
            mIndentLeft = Value
        End Set
    End Property


    Public Property IndentSize() As Integer
        Get
            Return mIndentSize
        End Get
        Set(ByVal Value As Integer)
            ' Values above 5 clamp to 5, with no lower bound; CreateLineTable measures this many F
            ' characters in the line-number font to size one indent column.
            If Value > 5 Then Value = 5
            mIndentSize = Value
        End Set
    End Property

    <System.ComponentModel.Description("Get/set indent size in twips")> _
    Private Property SourceCodeIntentSize() As Double
        Get
            Return mIndentWidth
        End Get
        Set(ByVal Value As Double)
            mIndentWidth = Value
        End Set
    End Property

    <System.ComponentModel.Description("Returns or sets is the current line is a closed Outline.")>
    Public Property isClosedOutline() As Boolean
        Get
            Return misClosedOutline
        End Get
        Set(ByVal Value As Boolean)
            misClosedOutline = Value
        End Set
    End Property

    ''' <summary>
    ''' True only while the current line-number cell holds a render object; because AddCodeLine ends
    ''' by moving to a fresh row pair, it reads False again after every flush.
    ''' </summary>
    Public ReadOnly Property isLineNumberRendered() As Boolean
        Get
            If mLineNumberCell Is Nothing Then
                Return False
            Else
                Return mLineNumberCell.RenderObject IsNot Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Takes effect only together with DrawConnectingLines, when FinaliseSourceCodeLines adds the
    ''' label rows.
    ''' </summary>
    Public Property LabelConnectingLines() As Boolean
        Get
            Return mLabelConnectingLines
        End Get
        Set(ByVal Value As Boolean)
            mLabelConnectingLines = Value
        End Set
    End Property


    Public Property LineNumber() As Integer
        Get
            Return mLineNumber
        End Get
        Set(ByVal Value As Integer)
            mLineNumber = Value
        End Set
    End Property

    Public Property LineNumberDigits() As Integer
        Get
            Return mLineNumberDigits
        End Get
        Set(ByVal Value As Integer)
            mLineNumberDigits = Value
        End Set
    End Property


    <System.ComponentModel.Description("Returns or sets the text color used for line numbers")> _
    <System.ComponentModel.Browsable(False)> _
    Public Property LineNumberStyle() As Style
        Get
            Return mLineNumberFont
        End Get
        Set(ByVal Value As Style)
            mLineNumberFont = Value
        End Set
    End Property

    <System.ComponentModel.Description("Sets the image to be used for rendering the Outlines.")> _
    Public WriteOnly Property OutlineMarkerImage() As Image
        Set(ByVal Value As Image)
            mOutlineMarkerImage = Value
        End Set
    End Property
    ''' <summary>
    ''' Read by CreateLineTable to size the line-number column and by FinaliseSourceCodeLines to
    ''' draw its border, so a change reaches only tables created afterwards.
    ''' </summary>
    Public Property OutputLineNumbers() As Boolean
        Get
            Return mOutputLineNumbers
        End Get
        Set(ByVal Value As Boolean)
            mOutputLineNumbers = Value
        End Set
    End Property

    <System.ComponentModel.Description("Returns page width after margins have been subtracted.")> _
    Public Property PageWidth() As Double
        Get
            Return mPageWidth
        End Get
        Set(ByVal Value As Double)
            mPageWidth = Value
        End Set
    End Property

    Public ReadOnly Property PrintDocument As S1PrintDocument
        Get
            Return mS1PrintDocument
        End Get
    End Property


    ''' <summary>
    ''' When True, CreateLineTable uses no connecting-line column and a fixed text column layout,
    ''' and CurrentIndentLevel is held at 0.
    ''' </summary>
    <System.ComponentModel.Description("Return and sets if the indenting is controlled using columns.")> _
    Public Property ProcessingMarkupLanguage() As Boolean
        Get
            Return mProcessingMarkupLanguage
        End Get
        Set(ByVal Value As Boolean)
            mProcessingMarkupLanguage = Value
        End Set
    End Property


    Public Property ResetLineNumber() As Boolean
        Get
            Return mResetLineNumber
        End Get
        Set(ByVal Value As Boolean)
            mResetLineNumber = Value
        End Set
    End Property


    ''' <summary>
    ''' CreateLineTable sets this flag back to False each time it builds a table.
    ''' </summary>
    Public WriteOnly Property ShowGrid() As Boolean
        Set(ByVal Value As Boolean)
            mShowGrid = Value
        End Set
    End Property

    Public Property TextStyle() As Style
        Get
            Return mTextStyle
        End Get
        Set(ByVal Value As Style)
            mTextStyle = Value
            ' Also makes sure the outline shapes exist; SetupPolygonPageBreakMarker builds them on
            ' the first call and does nothing afterwards.
            SetupPolygonPageBreakMarker()
        End Set
    End Property

    Public WriteOnly Property Trace() As Boolean
        Set(ByVal Value As Boolean)
            BasPrintPreviewMain._traceLogger.LoggingEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Flushes the current line: it updates the connecting-line stack, spans the text cell, places
    ''' mRenderParagraph and the line number, draws the outline marker and moves to the next row
    ''' pair. It works from field state and needs Initialise to have run, since it uses the table
    ''' and the current row's cells.
    ''' </summary>
    Public Sub AddCodeLine(ByVal text As RenderParagraph)

        If DrawConnectingLines Then
            ' An empty stack gives -1 here, so the first flushed line always pushes a row.
            Dim PreviousLineIndentLevel As Integer = mConnectionLineRowIndexes.Count - 1

            ' Deeper indent pushes this row as the start of one new level; only one level is added
            ' per call, so a jump from level 1 to level 3 takes two more lines for the stack to
            ' catch up.
            If CurrentIndentLevel > PreviousLineIndentLevel Then
                mConnectionLineRowIndexes.Add(mCurrentRowIndex)
            ElseIf CurrentIndentLevel < PreviousLineIndentLevel Then
                mConnectionLineRowIndexes.RemoveAt(mConnectionLineRowIndexes.Count - 1)

                ' Terminate this line by required amount
                Dim FirstLine As Integer = mConnectionLineRowIndexes.Item(mConnectionLineRowIndexes.Count - 1)
                AddConnectionLine(FirstLine + 1, mCurrentRowIndex, PreviousLineIndentLevel)
                mConnectionLineRowIndexes.Item(mConnectionLineRowIndexes.Count - 1) = mCurrentRowIndex
            Else
                ' At the same level the start moves to this row, so the next closing line begins
                ' below it; continuation rows keep the start at the row that began the wrapped
                ' line.
                If misContinuationLine = False Then
                    mConnectionLineRowIndexes.Item(mConnectionLineRowIndexes.Count - 1) = mCurrentRowIndex
                End If
            End If
            ' Tracks the deepest level for the label columns drawn in FinaliseSourceCodeLines.
            If PreviousLineIndentLevel > mMaxIndentLevel Then mMaxIndentLevel = PreviousLineIndentLevel
        End If
        ' Must run before the paragraph is placed, because it selects mSourceCodeCell for this row
        ' and indent level.
        MergeTextColumns()

        mSourceCodeCell.RenderObject = mRenderParagraph
        ' Continuation rows get no line number and leave roLineNumber unchanged.
        If misContinuationLine = False Then

            If CurrentLineNumber = -1 Then
                mLineNumberCell.RenderObject = Nothing
            Else
                LineNumber = CurrentLineNumber
                If LineNumber Mod LineNumberIncrement = 0 Then
                    mLineNumberCell.RenderObject = New C1.C1Preview.RenderText(LineNumber.ToString(StringResources.GetString(2570)), mLineNumberFont)
                Else
                    mLineNumberCell.RenderObject = New RenderEmpty
                End If
                ' The document keeps a reference to the most recent line-number object.
                mS1PrintDocument.roLineNumber = mLineNumberCell.RenderObject
            End If
        End If

        ' Uses CurrentOutlineKind; a kind of None leaves the marker cell empty.
        RenderOutlineMarker()

        ' Prepare data collection for the next row 
        SetupNextLine()
    End Sub


    ''' <summary>
    ''' Places one S1RenderConnectionLine in the cell at the start row and the level's column,
    ''' spanning down to the end row inclusive, so rows 4 to 9 give SpanRows 6. The thickness and
    ''' colour travel as formatted text in UserData.
    ''' </summary>
    Private Sub AddConnectionLine(ConnectionLineStartLine As Integer, ConnectionLineEndLine As Integer, ConnectionLineLevel As Integer)
        Dim LineColor As String
        Dim LinesColor As Color = ConnectingLinesColor
        Dim P As S1RenderConnectionLine
        Dim Cell As TableCell
        Dim P1, P2 As String

        ' The colour text is cut from Color.ToString between two resource markers; when the result
        ' starts with a resource prefix, the A, R, G and B components joined by a resource
        ' separator are used instead.
        Dim ColorText As String = LinesColor.ToString
        Dim Marker As String = StringResources.GetString(2741)
        P1 = BasPrintPreviewMain.TextAfter(ColorText, Marker)
        P2 = StringResources.GetString(2756)
        LineColor = BasPrintPreviewMain.TextBefore(P1, P2)
        If LineColor.StartsWith(StringResources.GetString(2759)) Then
            LineColor = LinesColor.A.ToString & StringResources.GetString(291) & LinesColor.R.ToString & StringResources.GetString(291) & LinesColor.G.ToString & StringResources.GetString(291) & LinesColor.B.ToString
        End If

        ' Draw the vertical connecting lines
        P = New S1RenderConnectionLine
        P.Width = Unit.Empty
        P.Height = Unit.Empty
        P.UserData = String.Format(StringResources.GetString(2764), ConnectingLinesThickness, LineColor)
        P.SplitVertBehavior = SplitBehaviorEnum.SplitIfNeeded
        ' Level 1 lands in column mOutlineMarkerColumn + 1, which is the connecting-line column
        ' when one exists, and deeper levels land in the text columns that follow.
        Cell = mSourceCodeTable.Cells(ConnectionLineStartLine, ConnectionLineLevel + mOutlineMarkerColumn)
        Cell.SpanRows = ConnectionLineEndLine - ConnectionLineStartLine + 1
        Cell.RenderObject = P

    End Sub

    ''' <summary>
    ''' Creates the table lazily, then puts an empty render object in the current row's anchor cell
    ''' and returns it so callers can reference this row.
    ''' </summary>
    <System.ComponentModel.Description("Renders anchor for TOC and Outlines")> _
    Public Function RenderAnchor() As RenderObject

        If mSourceCodeTable Is Nothing Then
            Initialise()
        End If

        mAnchorCell.RenderObject = New RenderEmpty()
        Return mAnchorCell.RenderObject

    End Function
    <System.ComponentModel.Description("Appends an empty string at the current editpoint.")> _
    Public Function AppendText() As RenderObject
        ' Adds an empty run in the current text style; it still goes through the wrapping checks
        ' of AppendText.
        Return AppendText("", mTextStyle)
    End Function
    ''' <summary>
    ''' Skips to the next row pair without flushing, so any text in the current paragraph is dropped
    ''' and the skipped rows stay empty apart from shading.
    ''' </summary>
    Public Sub RenderBlankLine()
        SetupNextLine()
    End Sub

    ''' <summary>
    ''' Wraps by character count rather than by measured width. The width left on the line, divided
    ''' by the width of one measuring string, minus the indent level, gives BreakLength. Text that
    ''' fits is added as a run; otherwise the current line is flushed first and the text is then cut
    ''' into BreakLength pieces, each on its own continuation line. Returns the paragraph being
    ''' built after any flushes.
    ''' </summary>
    <System.ComponentModel.Description("Appends text to the current line.")> _
    Public Function AppendText(ByVal txtToRender As String, ByVal style As Style) As RenderObject
        ' Appends text to the current line.

        Dim s As String = ""
        Try
            BasPrintPreviewMain._traceLogger.Configure(StringResources.GetString(2779), StringResources.GetString(2816), "")

            Dim ExtentOfExisting As Double = 0

            ' Prepare line if not Already done so
            If mSourceCodeTable Is Nothing Then
                Initialise()
            End If
            ' Setting TextStyle also makes sure the outline shapes exist.
            TextStyle = style

            ' Pumps pending window messages on every append.
            Application.DoEvents()

            Dim newPara As ParagraphText
            Dim existingTextValue As String = mRenderParagraph.Text
            ' Fixed columns plus (indent level + 1) indent widths; text already in the paragraph
            ' is not part of this extent.
            ExtentOfExisting = CalcRenderedLineWidth()
            ' Called so that mConnectingLineWidth holds the width of the measuring string in this
            ' style, which the next statement divides by.
            CalcText(existingTextValue & txtToRender, style)
            ' Identify location to break text, if at all
            Dim BreakLength As Integer = CInt((AvailablePageWidth - ExtentOfExisting) / mConnectingLineWidth - mCurrentIndentLevel)
            If BreakLength > 0 Then
                Dim IsFirstLoop As Boolean = True
                While True
                    existingTextValue = mRenderParagraph.Text
                    ' Compares character counts, including text already in the paragraph, against
                    ' BreakLength.
                    If (existingTextValue & txtToRender).Length < BreakLength Then
                        newPara = New ParagraphText(txtToRender)
                        newPara.Style.AmbientParent = style
                        newPara.Style.BackColor = style.BackColor
                        mRenderParagraph.Content.Add(newPara)
                        Exit While
                    End If

                    ' On the first overflow the line being flushed gets the continuation marker
                    ' and the whole new text is left for the next pass on an empty paragraph; the
                    ' flag is set only after the flush, so the flushed line keeps its number.
                    If IsFirstLoop Then
                        mContinuationMarkerCell.RenderObject = mPolygonContinuationMarker.Clone()
                        NewLine()
                        misContinuationLine = True
                    Else
                        ' Later passes take exactly BreakLength characters, flush them as a
                        ' continuation row and loop with the rest; BreakLength is not recomputed
                        ' for the new line.
                        Dim leftText As String = txtToRender.Substring(0, BreakLength)
                        newPara = New ParagraphText(leftText)
                        newPara.Style.AmbientParent = style
                        newPara.Style.BackColor = style.BackColor
                        mRenderParagraph.Content.Add(newPara)

                        mContinuationMarkerCell.RenderObject = mPolygonContinuationMarker.Clone()
                        misContinuationLine = True
                        NewLine()
                        txtToRender = txtToRender.Substring(BreakLength)
                    End If
                    IsFirstLoop = False
                End While
            Else
                ' With no room left at all, the line is flushed and the whole text goes on the
                ' next line without being split.
                NewLine()
                newPara = New ParagraphText(txtToRender)
                newPara.Style.AmbientParent = style
                newPara.Style.BackColor = style.BackColor
                mRenderParagraph.Content.Add(newPara)
            End If

        Catch ex As Exception
            BasPrintPreviewMain.ShowException(ex, s)
        End Try

        ' After any wrapping this is the new paragraph holding the last piece, not the one the
        ' text started in.
        Return Me.mRenderParagraph
    End Function

    ''' <summary>
    ''' Width-based variant that measures rendered widths instead of counting characters. When the
    ''' text would pass AvailablePageWidth, it searches for the longest prefix that fits, flushes it
    ''' and hands the rest to AppendText. Text longer than 256 characters is added unbroken, and
    ''' text no wider than a third of the remaining width, or a single character, moves whole to the
    ''' next line.
    ''' </summary>
    <System.ComponentModel.Description("Appends text to the current line.")> _
    Public Function AppendTextX(ByVal txtToRender As String, ByVal style As Style) As RenderObject
        ' Appends text to the current line.

        Dim s As String = ""
        Try
            BasPrintPreviewMain._traceLogger.Configure(StringResources.GetString(2779), StringResources.GetString(2816), "")

            Dim ExtentOfLine As Double = 0
            Dim ExtentOfExisting As Double = 0

            ' Prepare line if not Already done so
            If mSourceCodeTable Is Nothing Then
                Initialise()
            End If
            TextStyle = style

            Application.DoEvents()

            Dim newLineLength As Integer

            Dim newPara As ParagraphText
            Dim existingTextValue As String = mRenderParagraph.Text
            ExtentOfExisting = CalcRenderedLineWidth()
            ExtentOfLine = CalcText(existingTextValue & txtToRender, style)
            ' Overflow test: the indent extent, the combined text and one measuring width must
            ' stay within the available width.
            If (ExtentOfExisting + ExtentOfLine + mConnectingLineWidth) > AvailablePageWidth Then

                ' Uses a separate continuation marker type carrying the lines colour in UserData,
                ' not the polygon clone used by AppendText.
                mContinuationMarkerCell.RenderObject = New S1RenderContinuationMarker
                mContinuationMarkerCell.RenderObject.UserData = ConnectingLinesColor

                newLineLength = txtToRender.Length
                If newLineLength > 256 Then
                    ' Lines longer than 256 characters are not broken up

                ElseIf CalcText(txtToRender, style) > (Me.AvailablePageWidth - ExtentOfExisting) / 3 And newLineLength > 1 Then
                    ' Shrinks the prefix one character per pass and remeasures each time, so a
                    ' 200-character text whose first 120 characters fit takes 81 measurements.
                    While newLineLength > 0
                        Application.DoEvents()
                        ExtentOfLine = CalcText(existingTextValue & txtToRender.Substring(0, newLineLength), style)

                        If (ExtentOfExisting + ExtentOfLine + mConnectingLineWidth) < Me.AvailablePageWidth Then
                            newPara = New ParagraphText(txtToRender.Substring(0, newLineLength), style)
                            mRenderParagraph.Content.Add(newPara)


                            NewLine()
                            misContinuationLine = True

                            txtToRender = txtToRender.Substring(newLineLength)
                            ' The remainder goes through AppendText, the character-count path, not
                            ' back into this method.
                            AppendText(txtToRender, style)
                            Return Me.mRenderParagraph
                        End If
                        newLineLength -= 1
                    End While
                    ' Reached only when no prefix fitted; the text moves whole to the next line
                    ' behind a resource prefix.
                    If newLineLength = 0 Then
                        ' Text will not fit in the specified column. Push the text to the next line

                        NewLine()
                        misContinuationLine = True
                        txtToRender = StringResources.GetString(2697) & txtToRender
                    End If
                Else
                    ' No text will fit. Write it to the next line
                    ' to ensure left indent alignment.

                    NewLine()
                    misContinuationLine = True

                    txtToRender = StringResources.GetString(2697) & txtToRender
                End If
            End If
            ' replace tag
            newPara = New ParagraphText(txtToRender.Replace(StringResources.GetString(2697), StringResources.GetString(2837)))
            newPara.Style.AmbientParent = style
            newPara.Style.BackColor = style.BackColor
            mRenderParagraph.Content.Add(newPara)
        Catch ex As Exception
            BasPrintPreviewMain.ShowException(ex, s)
        End Try

        Return Me.mRenderParagraph
    End Function
    <System.ComponentModel.Description("Appends text to the current line.")> _
    Public Function AppendText(ByVal Value As String) As RenderObject
        ' Uses the current TextStyle.
        Return AppendText(Value, mTextStyle)
    End Function


    <System.ComponentModel.Description("Returns the height a string in twips.")> _
    Public Function CalcHeight(ByVal Text As String, ByVal TextStyle As Style) As Double

        ' Measures by adding a temporary RenderText to the document body, asking C1 for its size
        ' within resource-defined bounds, then removing it. It has no Catch, so failures reach the
        ' caller.
        Dim newS1Text As C1.C1Preview.RenderText
        Dim Result As Double
        ' Get dimensions
        newS1Text = New C1.C1Preview.RenderText(Text, TextStyle)
        mS1PrintDocument.Body.Children.Add(newS1Text)
        Dim bounds As C1.C1Preview.SizeD = newS1Text.CalcSize(CType(StringResources.GetString(2655), Unit), CType(StringResources.GetString(2655), Unit))
        ' remove s1 object
        mS1PrintDocument.Body.Children.Remove(newS1Text)
        Result = bounds.Height
        newS1Text = Nothing
        Return Result
    End Function
    <System.ComponentModel.Description("Returns the width of a string in twips.")> _
    Public Function CalcText(ByVal Text As String, ByVal TextStyle As Style) As Double
        ' Measures the text and a resource measuring string in the same style. Returns the text
        ' width and, as a side effect, stores the measuring string's width in
        ' mConnectingLineWidth, which AppendText, AppendTextX and CheckForLineWrap rely on. On
        ' failure it shows a message box and returns 0, leaving mConnectingLineWidth unchanged.
        Dim newS1Text As C1.C1Preview.RenderText
        Dim spaceS1Text As C1.C1Preview.RenderText
        Try
            ' Get dimensions
            newS1Text = New C1.C1Preview.RenderText(Text, TextStyle)
            spaceS1Text = New C1.C1Preview.RenderText(StringResources.GetString(2840), TextStyle)
            mS1PrintDocument.Body.Children.Add(newS1Text)
            mS1PrintDocument.Body.Children.Add(spaceS1Text)
            Dim bounds As C1.C1Preview.SizeD = newS1Text.CalcSize(CType(StringResources.GetString(2655), Unit), CType(StringResources.GetString(2655), Unit))
            Dim bounds2 As C1.C1Preview.SizeD = spaceS1Text.CalcSize(CType(StringResources.GetString(2655), Unit), CType(StringResources.GetString(2655), Unit))
            ' remove s1 object
            mS1PrintDocument.Body.Children.Remove(newS1Text)
            mS1PrintDocument.Body.Children.Remove(spaceS1Text)
            newS1Text = Nothing
            spaceS1Text = Nothing
            CalcText = bounds.Width
            mConnectingLineWidth = bounds2.Width

        Catch ex As Exception
            MsgBox(StringResources.GetString(2664) & Text & StringResources.GetString(2697) & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Only sets misWordWrapped and adds nothing to the line. Example: 1341 twips used, 8000-twip
    ''' text and a 100-twip measuring width give 9441 &gt; 9360, so the flag becomes True;
    ''' SetupNextLine clears it again.
    ''' </summary>
    Public Sub CheckForLineWrap(ByVal txtToRender As String)


        Dim s As String = ""
        Try
            BasPrintPreviewMain._traceLogger.Configure(StringResources.GetString(2779), StringResources.GetString(2843), "")

            Dim extentOfTextLine As Double = 0
            Dim extnetOfExistingLine As Double = 0

            ' Prepare line if not Already done so
            If mSourceCodeTable Is Nothing Then
                Initialise()
            End If

            extnetOfExistingLine = CalcRenderedLineWidth()

            ' Measures with TextStyle, so the style must already be set; the call also refreshes
            ' mConnectingLineWidth before the comparison below uses it.
            extentOfTextLine = CalcText(txtToRender, TextStyle)

            misWordWrapped = (extnetOfExistingLine + extentOfTextLine + (mConnectingLineWidth * 1)) > AvailablePageWidth

        Catch ex As Exception
            BasPrintPreviewMain.ShowException(ex, s)
        End Try
    End Sub


    <System.ComponentModel.Description("Create table to manage lines.")> _
    Private Function CreateLineTable(Optional ByVal InitialiseLineDetailVariables As Boolean = True) As C1.C1Preview.RenderTable

        Dim s As String = ""
        Dim newTable As C1.C1Preview.RenderTable = New C1.C1Preview.RenderTable
        Try
            Dim lngCurrentSourceCodeColumn As Integer
            Dim SourceCodeTextColSize As Integer
            Dim SourceColNo As Integer
            Dim SourceCodeExtentWidthAdjustment As Integer

            ' This 1-twip unit is what gets counted into mFixedColumnsWidth for the anchor column.
            Dim mOutlineMarkerColumnWidth As New Unit(1, UnitTypeEnum.Twip)
            mLineNumberColumn = -1
            mOutlineMarkerColumn = -1
            mConnectionLineColumn = -1
            mColNumberSourceCode = -1
            mContinuationMarkerColumn = -1
            mFixedColumnsWidth = 0
            mIndentLeft = False
            mShowGrid = False
            mConnectionColumnWidth = 1
            mOutlineColumnWidth = 240

            ' Get Default heights
            mConnectionColumnWidth = CInt(CalcText(StringResources.GetString(2876), mLineNumberFont))

            mAnchorColumn = 0

            With newTable.Cols(mAnchorColumn)
                ' Column in the table holding the anchor for the line
                .Width = New Unit(1, UnitTypeEnum.Twip)
                .SizingMode = TableSizingModeEnum.Fixed
                .CellStyle.WordWrap = False
                .CellStyle.TextAlignHorz = AlignHorzEnum.Right
                .CellStyle.Padding.Left = 0
            End With
            ' Increment the width of the fixed columns
            mFixedColumnsWidth += mOutlineMarkerColumnWidth.Value

            ' Set the column to store the line number
            mLineNumberColumn = mAnchorColumn + 1

            If mOutputLineNumbers Then
                ' The line-number column width is the measured width of a resource sample string,
                ' or 1 twip when numbers are off, which leaves the column practically invisible.
                mLineNumberCharSize = CalcText(StringResources.GetString(2881), mLineNumberFont)
            Else
                mLineNumberCharSize = 1
            End If

            With newTable.Cols(mLineNumberColumn)
                .Width = New Unit(mLineNumberCharSize, UnitTypeEnum.Twip)
                .SizingMode = TableSizingModeEnum.Fixed
                .CellStyle.WordWrap = False
                .CellStyle.TextAlignHorz = AlignHorzEnum.Right
                .CellStyle.Padding.Left = 0
                .CellStyle.Padding.Right = StringResources.GetString(2894)
            End With
            ' Increment the width of the fixed columns
            mFixedColumnsWidth += mLineNumberCharSize

            ' Set the column to store the outline marker
            mOutlineMarkerColumn = mLineNumberColumn + 1

            With newTable.Cols(mOutlineMarkerColumn)
                .Width = New Unit(mOutlineColumnWidth, UnitTypeEnum.Twip)
                .SizingMode = TableSizingModeEnum.Fixed
            End With
            mFixedColumnsWidth += mOutlineColumnWidth

            mColNumberSourceCode = mOutlineMarkerColumn + 1

            ' If configured set up column set up to store the connecting line
            If ProcessingMarkupLanguage Then
            Else
                ' Only outside markup mode does a connecting-line column exist, moving the first
                ' text column one place right.
                If mDrawConnectingLines Then
                    mConnectionLineColumn = mOutlineMarkerColumn + 1
                    mColNumberSourceCode = mConnectionLineColumn + 1
                    With newTable.Cols(mConnectionLineColumn)
                        .Width = New Unit(mConnectionColumnWidth, UnitTypeEnum.Twip)
                        .SizingMode = TableSizingModeEnum.Fixed
                    End With
                    ' Increment the width of the fixed columns
                    mFixedColumnsWidth += mConnectionColumnWidth
                End If
            End If

            ' Increment the width of the fixed columns
            mFixedColumnsWidth += mSourceCodeIndentSize


            ' calculate optimum number and width of source code text columns
            SourceCodeTextColSize = AvailablePageWidth - mFixedColumnsWidth - mSourceCodeIndentSize

            ' Calc Number of Characters for each indent level 
            SourceCodeIntentSize = CalcText("".PadLeft(mIndentSize, "F"c), mLineNumberFont)
            ' A failed or zero measurement falls back to 32 twips per indent step, which also
            ' keeps the division below from being by zero.
            If SourceCodeIntentSize <= 0 Then
                SourceCodeIntentSize = 32
            End If

            If ProcessingMarkupLanguage Then
                ' Markup mode uses index 2, below the first text column index, so the loop adds no
                ' indent columns and the leftover column lands right after the markers.
                SourceColNo = 2
            Else
                ' Example: 9360 available, fixed widths 1 + 500 + 240 + 240 = 981 and another 240
                ' leave 8139 twips; at 120 twips per step that is 8139 \ 120 = 67, and the
                ' leftover is 8139 - 8040 = 99 twips.
                SourceColNo = SourceCodeTextColSize \ SourceCodeIntentSize
            End If

            SourceCodeExtentWidthAdjustment = SourceCodeTextColSize - (SourceCodeIntentSize * SourceColNo)

            isClosedOutline = False

            ' Every call in this class passes True, so each new table starts at row 1.
            If InitialiseLineDetailVariables Then
                mCurrentRowIndex = 1
            End If

            With newTable
                .Style.Spacing.All = StringResources.GetString(2901)
                .Style.TextAlignVert = AlignVertEnum.Center
                .Style.Padding.All = StringResources.GetString(2901)
                .CellStyle.Spacing.All = StringResources.GetString(2901)
                .CellStyle.Spacing.All = StringResources.GetString(2901)

                .Style.WordWrap = True
                .Style.LineSpacing = 100

                ' Rows are split across pages only when they are too large to fit on one.
                .RowsSplitBehavior = SplitBehaviorEnum.SplitIfLarge
            End With

            mShowGrid = False

            If mShowGrid Then
                newTable.Style.GridLines.All = New LineDef(New Unit(0.25, UnitTypeEnum.Pixel), System.Drawing.Color.DarkBlue)
            End If


            ' The index runs from the first text column to SourceColNo and ends one past it; in
            ' the example columns 3 to 67 get 120 twips, column 68 gets the 99-twip leftover and
            ' column 69 the trailing 240 twips.
            For lngCurrentSourceCodeColumn = mColNumberSourceCode To SourceColNo
                ' Set source code column width to calculate width
                newTable.Cols(lngCurrentSourceCodeColumn).Width = New Unit(SourceCodeIntentSize, UnitTypeEnum.Twip)
                newTable.Cols(lngCurrentSourceCodeColumn).SizingMode = TableSizingModeEnum.Auto
            Next lngCurrentSourceCodeColumn

            ' Set variable width on last column
            newTable.Cols(lngCurrentSourceCodeColumn).Width = New Unit(SourceCodeExtentWidthAdjustment, UnitTypeEnum.Twip)
            newTable.Cols(lngCurrentSourceCodeColumn).SizingMode = TableSizingModeEnum.Auto

            ' This trailing column is where SetupNextLine places the continuation marker cell.
            newTable.Cols(lngCurrentSourceCodeColumn + 1).Width = New Unit(mSourceCodeIndentSize, UnitTypeEnum.Twip)
            newTable.Cols(lngCurrentSourceCodeColumn + 1).SizingMode = TableSizingModeEnum.Auto


            ' Column count, 70 in the example, so index 69 is the trailing column.
            mSourceCodeTableMaxColNo = newTable.Cols.Count

            mMaxIndentLevel = 0
            mRenderParagraph = New RenderParagraph()

        Catch ex As Exception
            ' On failure the partly configured table is still returned.
            BasPrintPreviewMain.ShowException(ex, s)
        End Try

        Return newTable
    End Function

    ''' <summary>
    ''' Builds the closed, filled polygon that AppendText clones into the trailing cell of a row
    ''' that continues. Its colour is read from ConnectingLinesColor when this runs inside
    ''' Initialise, so later colour changes do not reach it.
    ''' </summary>
    Private Sub SetupPolygonContinuationMarker()
        ' Setup a polygon to mark a continued line
        mPolygonContinuationMarker = New RenderPolygon()
        With mPolygonContinuationMarker


            .Width = Unit.Empty
            .Height = Unit.Empty
            .Line.Points = New UnitPoint() {
                New UnitPoint(CType(StringResources.GetString(2908), Unit), CType(StringResources.GetString(2931), Unit)),
                New UnitPoint(CType(StringResources.GetString(2950), Unit), CType(StringResources.GetString(2971), Unit)),
                New UnitPoint(CType(StringResources.GetString(2996), Unit), CType(StringResources.GetString(2971), Unit)),
                New UnitPoint(CType(StringResources.GetString(2996), Unit), CType(StringResources.GetString(3033), Unit)),
                New UnitPoint(CType(StringResources.GetString(3056), Unit), CType(StringResources.GetString(2971), Unit)),
                New UnitPoint(CType(StringResources.GetString(2996), Unit), CType(StringResources.GetString(3093), Unit)),
                New UnitPoint(CType(StringResources.GetString(2996), Unit), CType(StringResources.GetString(2971), Unit)),
                New UnitPoint(CType(StringResources.GetString(2908), Unit), CType(StringResources.GetString(2971), Unit)),
                New UnitPoint(CType(StringResources.GetString(2908), Unit), CType(StringResources.GetString(2931), Unit))
            }

            .Style.BackColor = System.Drawing.Color.Transparent

            .Style.ShapeLine = New LineDef(New Unit(2, UnitTypeEnum.Pixel), ConnectingLinesColor)
            .Line.Closed = True
            .Style.ShapeFillColor = ConnectingLinesColor
            .SplitVertBehavior = SplitBehaviorEnum.SplitIfLarge
        End With
    End Sub

    ''' <summary>
    ''' Builds the open, end, closed and connection outline shapes once; the Nothing test on
    ''' mPolygonOutlineOpen makes later calls do nothing. RenderOutlineMarker places only clones of
    ''' them, never the shapes themselves.
    ''' </summary>
    Private Sub SetupPolygonPageBreakMarker()
        ' Setup the shapes used to mark outlines
        If mPolygonOutlineOpen Is Nothing Then
            ' All four measures are Strings, so + between them joins the text before CType
            ' converts the result to a Unit.
            Dim InchMargin As String = StringResources.GetString(3106)
            Dim LineWidth As String = StringResources.GetString(3117)
            Dim Indent As String = StringResources.GetString(2894)
            Dim TopParagraph As String = StringResources.GetString(3128)

            mPolygonOutlineOpen = New RenderPolygon()
            With mPolygonOutlineOpen


                .Width = Unit.Empty
                .Height = Unit.Empty
                .Line.Points = New UnitPoint() {New UnitPoint(CType(Indent, Unit), CType(TopParagraph, Unit)),
                        New UnitPoint(CType(Indent + InchMargin, Unit), CType(TopParagraph, Unit)),
                        New UnitPoint(CType(Indent + InchMargin, Unit), CType(TopParagraph + InchMargin, Unit)),
                        New UnitPoint(CType(Indent, Unit), CType(TopParagraph + InchMargin, Unit)),
                        New UnitPoint(CType(Indent, Unit), CType(TopParagraph, Unit)),
                        New UnitPoint(CType(Indent, Unit), CType(TopParagraph + LineWidth, Unit)),
                        New UnitPoint(CType(Indent + InchMargin, Unit), CType(TopParagraph + LineWidth, Unit))
                }

                .Style.BackColor = System.Drawing.Color.Transparent

                .Style.ShapeLine = New LineDef(CType(StringResources.GetString(3165), Unit), System.Drawing.Color.DimGray)
                .Line.Closed = False
                .SplitVertBehavior = SplitBehaviorEnum.SplitIfLarge
            End With

            mPolygonOutlineEnd = New RenderPolygon()
            With mPolygonOutlineEnd


                .Width = Unit.Empty
                .Height = Unit.Empty
                .Line.Points = New UnitPoint() {New UnitPoint(CType(Indent + LineWidth, Unit), CType(0, Unit)),
                        New UnitPoint(CType(Indent + LineWidth, Unit), CType(StringResources.GetString(3093), Unit)),
                        New UnitPoint(CType(Indent + InchMargin, Unit), CType(StringResources.GetString(3093), Unit))
                }

                .Style.BackColor = System.Drawing.Color.Transparent
                .Style.ShapeLine = New LineDef(CType(StringResources.GetString(3165), Unit), System.Drawing.Color.DimGray)
                .Line.Closed = False
                .SplitVertBehavior = SplitBehaviorEnum.SplitIfLarge
            End With

            mPolygonOutlineClosed = New RenderPolygon()
            With mPolygonOutlineClosed


                .Width = Unit.Empty
                .Height = Unit.Empty
                .Line.Points = New UnitPoint() {New UnitPoint(CType(Indent, Unit), CType(TopParagraph, Unit)),
                        New UnitPoint(CType(Indent + InchMargin, Unit), CType(TopParagraph, Unit)),
                        New UnitPoint(CType(Indent + InchMargin, Unit), CType(TopParagraph + InchMargin, Unit)),
                        New UnitPoint(CType(Indent, Unit), CType(TopParagraph + InchMargin, Unit)),
                        New UnitPoint(CType(Indent, Unit), CType(TopParagraph, Unit)),
                        New UnitPoint(CType(Indent + LineWidth, Unit), CType(TopParagraph, Unit)),
                        New UnitPoint(CType(Indent + LineWidth, Unit), CType(TopParagraph + InchMargin, Unit)),
                        New UnitPoint(CType(Indent, Unit), CType(TopParagraph + InchMargin, Unit)),
                        New UnitPoint(CType(Indent, Unit), CType(TopParagraph + LineWidth, Unit)),
                        New UnitPoint(CType(Indent + InchMargin, Unit), CType(TopParagraph + LineWidth, Unit))
                }

                .Style.BackColor = System.Drawing.Color.Transparent
                .Style.ShapeLine = New LineDef(New Unit(2, UnitTypeEnum.Twip), System.Drawing.Color.SlateGray)
                .Line.Closed = False
                .SplitVertBehavior = SplitBehaviorEnum.SplitIfLarge
            End With

            mPolygonConnectionLine = New RenderPolygon()
            With mPolygonConnectionLine


                .Width = Unit.Empty
                .Height = Unit.Empty
                .Line.Points = New UnitPoint() {New UnitPoint(CType(Indent + LineWidth, Unit), CType(0, Unit)),
                        New UnitPoint(CType(Indent + LineWidth, Unit), CType(StringResources.GetString(3093), Unit))}

                .Style.BackColor = System.Drawing.Color.Transparent
                'Loads the line colour
                .Style.ShapeLine = New LineDef(New Unit(2, UnitTypeEnum.Twip), System.Drawing.Color.SlateGray)


                .Line.Closed = False
                .SplitVertBehavior = SplitBehaviorEnum.SplitIfLarge
            End With
        End If

    End Sub

    ''' <summary>
    ''' Splits the text on | into left, centre and right cells of a one-row table. Anything other
    ''' than exactly three parts, such as "A|B", returns the table empty and unstyled. A top border
    ''' and spacing are added unless the trimmed text equals a resource string.
    ''' </summary>
    Public Function CreatePageFooter(ByVal FooterText As String, ByVal style As Style) As RenderTable
        Dim Parts() As String
        Dim FooterTable As RenderTable = New RenderTable(1, 3)
        Parts = FooterText.Split(New Char() {"|"c})
        If Parts.Length = 3 Then
            FooterTable.Cells(0, 0).Text = Parts(0)
            FooterTable.Cells(0, 1).Text = Parts(1)
            FooterTable.Cells(0, 2).Text = Parts(2)
            FooterTable.Cells(0, 0).Style.TextAlignHorz = AlignHorzEnum.Left
            FooterTable.Cells(0, 1).Style.TextAlignHorz = AlignHorzEnum.Center
            FooterTable.Cells(0, 2).Style.TextAlignHorz = AlignHorzEnum.Right
            FooterTable.Style.Parent = style
            FooterTable.Style.AmbientParent = style
            If FooterText.Trim() = StringResources.GetString(2161) Then
            Else
                FooterTable.Style.Borders.Top = New LineDef(CType(StringResources.GetString(2166), Unit), System.Drawing.Color.DarkGray)
                FooterTable.Style.Spacing.Top = StringResources.GetString(2173)
            End If
        End If
        Return FooterTable
    End Function

    ''' <summary>
    ''' Uses the same three-part split as the footer, but the border goes below the row and is
    ''' always added when the text has three parts.
    ''' </summary>
    Public Function CreatePageHeader(ByVal HeaderText As String, ByVal style As Style) As RenderTable
        Dim Parts() As String
        Dim HeaderTable As RenderTable = New RenderTable(1, 3)
        ' The 1x3 table is replaced here by a 1x2 one, which is the table that gets filled and
        ' returned.
        HeaderTable = New RenderTable(1, 2)
        Parts = HeaderText.Split(New Char() {"|"c})
        If Parts.Length = 3 Then
            HeaderTable.Cells(0, 0).Text = Parts(0)
            HeaderTable.Cells(0, 1).Text = Parts(1)
            HeaderTable.Cells(0, 2).Text = Parts(2)
            HeaderTable.Cells(0, 0).Style.TextAlignHorz = AlignHorzEnum.Left
            HeaderTable.Cells(0, 1).Style.TextAlignHorz = AlignHorzEnum.Center
            HeaderTable.Cells(0, 2).Style.TextAlignHorz = AlignHorzEnum.Right
            HeaderTable.Style.Parent = style
            HeaderTable.Style.AmbientParent = style
            HeaderTable.Style.Borders.Bottom = New LineDef(CType(StringResources.GetString(2166), Unit), System.Drawing.Color.DarkGray)
            HeaderTable.Style.Spacing.Bottom = StringResources.GetString(2173)
        End If
        Return HeaderTable
    End Function

    ''' <summary>
    ''' Puts the line on the top border of the paragraph being built, so it shows above that line
    ''' once flushed. Thickness 0 or below becomes 1, and the unit text is the number followed by a
    ''' resource suffix. Nothing happens before a paragraph exists.
    ''' </summary>
    Public Sub DrawDividerLine(ByVal color As Color, ByVal Thickness As Short)


        ' Draw a line above the current line
        If Thickness <= 0 Then Thickness = 1

        If mRenderParagraph IsNot Nothing Then
            mRenderParagraph.Style.Borders.Top = New LineDef(CType(Thickness.ToString & StringResources.GetString(3174), Unit), color)
        End If
    End Sub

    ''' <summary>
    ''' Ends the current table: styles the line-number column, adds connecting-line labels if asked,
    ''' adds the table to the document body and starts a new table, so later lines go into a
    ''' separate table after it. Nothing happens before any table exists.
    ''' </summary>
    Public Sub FinaliseSourceCodeLines()
        If Me.mSourceCodeTable Is Nothing Then
            ' The source code table was never loaded into the renderer object
        Else

            If mOutputLineNumbers Then
                With mSourceCodeTable.Cols(mLineNumberColumn)
                    .Style.Borders.Right = New LineDef(CType(StringResources.GetString(3181), Unit), mLineNumberFont.TextColor)
                    .Style.TextAlignHorz = AlignHorzEnum.Right
                End With
            End If

            ' Row 0 becomes a page header and the current row, the one SetupNextLine prepared
            ' after the last flush, becomes a page footer, both in a small bold font.
            If LabelConnectingLines And (DrawConnectingLines) Then
                ' Set up grouping for Grid Table headers and footer
                Dim RowGroup As TableVectorGroup = mSourceCodeTable.RowGroups(0, 1)
                RowGroup.PageHeader = True
                RowGroup.Style.Font = New System.Drawing.Font(StringResources.GetString(275), 6, FontStyle.Bold)

                mSourceCodeTable.Rows(0).Height = StringResources.GetString(3192)

                RowGroup = mSourceCodeTable.RowGroups(mCurrentRowIndex, 1)
                RowGroup.PageFooter = True
                RowGroup.Style.Font = New System.Drawing.Font(StringResources.GetString(275), 6, FontStyle.Bold)
                mSourceCodeTable.Rows(mCurrentRowIndex).Height = StringResources.GetString(3192)
                mSourceCodeTable.Cells(0, 0).Style.Borders.Right = New LineDef(CType(StringResources.GetString(3181), Unit), System.Drawing.Color.Transparent)
                mSourceCodeTable.Cells(mCurrentRowIndex, 0).Style.Borders.Right = New LineDef(CType(StringResources.GetString(3181), Unit), System.Drawing.Color.Transparent)

                ' Labels span from the column before the first text column up to mMaxIndentLevel +
                ' 2; with the first text column at 4 and a deepest level of 3 that is columns 3 to
                ' 5.
                For intI As Integer = mColNumberSourceCode - 1 To mMaxIndentLevel + 2
                    mSourceCodeTable.Cells(0, intI).RenderObject = New s1RenderConnectionLineLabel
                    mSourceCodeTable.Cells(mCurrentRowIndex, intI).RenderObject = New s1RenderConnectionLineLabel
                Next intI
            End If

            ' Text appended since the last NewLine is not flushed here, and CreateLineTable
            ' replaces its paragraph.
            mS1PrintDocument.Body.Children.Add(mSourceCodeTable)
            ' Start a new line table; its rows start again, so no connecting line stays open.
            mSourceCodeTable = CreateLineTable(True)
            mConnectionLineRowIndexes.Clear()


            ' Moves the new table from row 1 to row 3, matching the state Initialise leaves.
            SetupNextLine()
        End If

    End Sub
    Public Sub Generate(ByVal doc As Object)
        ' If required, close out last couple of lines in the table
        FinaliseSourceCodeLines()
    End Sub
    ''' <summary>
    ''' Left extent of the line: fixed columns plus one indent width per level plus one more. With
    ''' 981 fixed twips, 120 per step and level 2 it is 981 + 120 × 3 = 1341.
    ''' </summary>
    Private Function CalcRenderedLineWidth() As Double
        Return mFixedColumnsWidth + SourceCodeIntentSize * (mCurrentIndentLevel + 1)
    End Function

    Public Sub Initialise()

        ' Order matters: SetupNextLine needs the table and column indexes from CreateLineTable,
        ' and the continuation marker must exist before AppendText clones it. Calling this again
        ' discards the unfinished table without adding it to the document.
        mSourceCodeTable = CreateLineTable(True)

        SetupPolygonPageBreakMarker()
        SetupPolygonContinuationMarker()
        SetupNextLine()
        misContinuationLine = False
    End Sub

    <System.ComponentModel.Description("Get the last rendered paragraph object into the text part of the line.")> _
    Public Function LastRenderedObject() As RenderObject
        ' Returns the anchor cell content that RenderAnchor set for the current row; on each new
        ' row it is Nothing until then.
        Return mAnchorCell.RenderObject
    End Function
    <System.ComponentModel.Description("Merges row columns that contain the line text.")> _
    Public Sub MergeTextColumns()

        Dim s As String = ""
        BasPrintPreviewMain._traceLogger.Configure(StringResources.GetString(2779), StringResources.GetString(3199), "")

        Dim Padding As Integer = 0
        If mIndentLeft Then Padding = 1
        Try
            ' The test uses the column without the IndentLeft shift; when it fails, deep indents
            ' get a single-column cell.
            If mSourceCodeTableMaxColNo - 1 - (mCurrentIndentLevel + mColNumberSourceCode) > 1 Then
                With mSourceCodeTable.Cells(mCurrentRowIndex, mCurrentIndentLevel + mColNumberSourceCode - Padding)
                    .SpanCols = mSourceCodeTableMaxColNo - 1 - (mCurrentIndentLevel + mColNumberSourceCode - Padding)
                End With
            End If

            mSourceCodeCell = mSourceCodeTable.Cells(mCurrentRowIndex, mCurrentIndentLevel + mColNumberSourceCode - Padding)
            ' Spans both rows of the pair, like the cells SetupNextLine prepares.
            mSourceCodeCell.SpanRows = 2
        Catch ex As Exception
            BasPrintPreviewMain.ShowException(ex, s)
        End Try

    End Sub

    <System.ComponentModel.Description("Flushes the current contents of the current line and prepares the next line.")> _
    Public Sub NewLine()
        ' The text, indent level, line number and outline kind must all be set before calling,
        ' since AddCodeLine reads them from fields.
        AddCodeLine(mRenderParagraph)
    End Sub

    <System.ComponentModel.Description("Add new page to the canvas.")> _
    Public Sub NewPage()
        Dim s As String = ""
        Try
            BasPrintPreviewMain._traceLogger.Configure(StringResources.GetString(2779), StringResources.GetString(3232), "")

            ' Check status of page
            If mCurrentRowIndex > 0 Then
                StartCurrentTextOnNewPage()
            End If

        Catch ex As Exception
            BasPrintPreviewMain.ShowException(ex, s)
        End Try
    End Sub

    <System.ComponentModel.Description("Prepare next line.")> _
    Private Sub SetupNextLine()
        Dim s As String = ""
        Try
            BasPrintPreviewMain._traceLogger.Configure(StringResources.GetString(2779), StringResources.GetString(3247), "")

            ' Never checked against the row count; the table cells are addressed at whatever index
            ' this reaches.
            mCurrentRowIndex += 2

            mAnchorCell = mSourceCodeTable.Cells(mCurrentRowIndex, mAnchorColumn)
            mAnchorCell.SpanRows = 2

            mLineNumberCell = mSourceCodeTable.Cells(mCurrentRowIndex, mLineNumberColumn)
            mLineNumberCell.SpanRows = 2

            mOutlineMarkerCell = mSourceCodeTable.Cells(mCurrentRowIndex, mOutlineMarkerColumn)
            mOutlineMarkerCell.SpanRows = 2

            mContinuationMarkerCell = mSourceCodeTable.Cells(mCurrentRowIndex, mSourceCodeTableMaxColNo - 1)
            mContinuationMarkerCell.SpanRows = 2

            ' Set the text data to vertically align to the top of the cell
            mSourceCodeTable.Rows(mCurrentRowIndex).Style.TextAlignVert = AlignVertEnum.Top

            ' Shade alternate lines
            If AlternativeLineColor = System.Drawing.Color.Transparent Or AlternativeLineColor = System.Drawing.Color.White Then
                mSourceCodeTable.Rows(mCurrentRowIndex).Style.BackColor = System.Drawing.Color.Transparent
                mSourceCodeTable.Rows(mCurrentRowIndex + 1).Style.BackColor = System.Drawing.Color.Transparent
            Else
                If (mCurrentRowIndex - 1) Mod 4 = 0 Then
                    mSourceCodeTable.Rows(mCurrentRowIndex).Style.BackColor = System.Drawing.Color.FromArgb(30, System.Drawing.Color.White)
                    mSourceCodeTable.Rows(mCurrentRowIndex + 1).Style.BackColor = System.Drawing.Color.FromArgb(30, System.Drawing.Color.White)
                Else
                    mSourceCodeTable.Rows(mCurrentRowIndex).Style.BackColor = System.Drawing.Color.FromArgb(CInt(AlternativeLineColorAlphaBlend), AlternativeLineColor)
                    mSourceCodeTable.Rows(mCurrentRowIndex + 1).Style.BackColor = System.Drawing.Color.FromArgb(CInt(AlternativeLineColorAlphaBlend), AlternativeLineColor)
                End If
            End If

            mRenderParagraph = New RenderParagraph()
            misWordWrapped = False
            misClosedOutline = False
        Catch ex As Exception
            BasPrintPreviewMain.ShowException(ex, s)
        End Try
    End Sub

    ''' <summary>
    ''' mSourceCodeCell is assigned only in MergeTextColumns, so the image replaces the content of
    ''' the line most recently flushed by AddCodeLine; before the first flush the cell is Nothing
    ''' and the resulting exception goes to ShowException.
    ''' </summary>
    Public Sub RenderImageInTextArea(ByVal Filename As String)
        Dim s As String = ""
        Try
            BasPrintPreviewMain._traceLogger.Configure(StringResources.GetString(2779), StringResources.GetString(3280), "")

            Dim arCodeField As C1.C1Preview.RenderArea = New C1.C1Preview.RenderArea
            Dim cImage As C1.C1Preview.RenderImage = New C1.C1Preview.RenderImage()

            cImage.Image = Image.FromFile(Filename)


            cImage.Style.FlowAlignChildren = C1.C1Preview.FlowAlignEnum.Center

            arCodeField.Children.Add(cImage)
            mSourceCodeCell.RenderObject = arCodeField
        Catch ex As Exception
            BasPrintPreviewMain.ShowException(ex, s)
        End Try
    End Sub

    <System.ComponentModel.Description("Set line number to output.")> _
    Public Sub SetLineNumberToOutput(ByVal NewLineNumber As Integer)
        ' Takes effect at the next flush, where AddCodeLine copies it into LineNumber.
        CurrentLineNumber = NewLineNumber
    End Sub

    Public Sub RenderOutlineMarker()
        RenderOutlineMarker(CurrentOutlineKind)
    End Sub

    <System.ComponentModel.Description("Render Outline marker.")> _
    Public Sub RenderOutlineMarker(ByVal OutlineKind As BasPrintPreviewMain.enOutlineKind)
        Dim s As String = ""
        Try
            BasPrintPreviewMain._traceLogger.Configure(StringResources.GetString(2779), StringResources.GetString(3323), "")

            If mPolygonOutlineClosed Is Nothing Then
                SetupPolygonPageBreakMarker()
            End If

            Select Case OutlineKind
                Case BasPrintPreviewMain.enOutlineKind.Connection
                    mOutlineMarkerCell.RenderObject = mPolygonConnectionLine.Clone()
                    isClosedOutline = False
                Case BasPrintPreviewMain.enOutlineKind.Open
                    mOutlineMarkerCell.RenderObject = mPolygonOutlineOpen.Clone()
                    isClosedOutline = False
                Case BasPrintPreviewMain.enOutlineKind.Closed
                    mOutlineMarkerCell.RenderObject = mPolygonOutlineClosed.Clone()
                    isClosedOutline = True
                Case BasPrintPreviewMain.enOutlineKind.[End]
                    mOutlineMarkerCell.RenderObject = mPolygonOutlineEnd.Clone()
                    isClosedOutline = False
                Case BasPrintPreviewMain.enOutlineKind.None
            End Select
        Catch ex As Exception
            BasPrintPreviewMain.ShowException(ex, s)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the split rule to EndRowIndex - StartRowIndex - 1 rows starting at StartRowIndex, so
    ''' 3 and 9 cover rows 3 to 7. Nothing happens before the table exists or when EndRowIndex
    ''' passes the row count.
    ''' </summary>
    Public Sub SetRowGroupPageSplitBehaviour(ByVal StartRowIndex As Integer, ByVal EndRowIndex As Integer, ByVal SplitBehaviour As SplitBehaviorEnum)
        If mSourceCodeTable IsNot Nothing Then
            If Not (EndRowIndex > mSourceCodeTable.Rows.Count) Then
                mSourceCodeTable.RowGroups(StartRowIndex, EndRowIndex - StartRowIndex - 1).SplitBehavior = SplitBehaviour
            End If
        End If
    End Sub

    ''' <summary>
    ''' When no paragraph exists, CreateLineTable runs for its side effects, including a new
    ''' mRenderParagraph and a reset row index, and the table it returns is not kept. The paragraph
    ''' then carries a page break before it when rendered.
    ''' </summary>
    Public Sub StartCurrentTextOnNewPage()
        If mRenderParagraph Is Nothing Then
            CreateLineTable(True)
        End If
        mRenderParagraph.BreakBefore = BreakEnum.Page
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Drops only the divider reference when disposing; mDisposed is set either way, so repeated
    ''' calls do nothing further.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not mDisposed Then
            If disposing Then
                mRenderDivider = Nothing
            End If
        End If
        mDisposed = True
    End Sub

    ''' <summary>
    ''' Besides Initialise, the only way to clear misContinuationLine, which AppendText and
    ''' AppendTextX set when wrapping and SetupNextLine leaves alone; while it is True, flushed
    ''' lines get no line number.
    ''' </summary>
    Public Property ContinuationLine() As Boolean
        Get
            Return misContinuationLine
        End Get
        Set(ByVal Value As Boolean)
            misContinuationLine = Value
        End Set
    End Property

End Class
End Namespace
