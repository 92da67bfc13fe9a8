' Builds a print-preview grid on top of a C1 RenderTable and keeps a cursor of current row and
' column that the fill methods read and advance. ColumnFormats parses a separator-delimited format
' string into alignment and width for each column and links the header group styles to
' HeaderStyle. InsertRow adds rows, and AppendCellText or AppendCellObject fill them cell by cell,
' while FillCells writes several rows at once. Each ParamArray overload joins its arguments into
' one string and passes it to the single-string form. The column cursor, column separator and both
' styles live in a GridState structure, while the row cursor and row separator are separate
' fields.
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports C1.C1Preview
Imports C1.Win.C1Preview
Imports Support

Namespace S1PrintPreviewControl
Partial Public Class S1RenderGrid
  Inherits RenderTable

#Region " Declarations "
  ''' <summary>
  ''' Row half of the cursor. CellText, the Cell* setters and CurrentCell read it, InsertRow moves
  ''' it onto the new row, and FillCells leaves it on the last row it wrote.
  ''' </summary>
  Private m_currentRow As Integer
  ''' <summary>
  ''' Row separator, used only by FillCells(String) to split its input into rows. The second
  ''' constructor sets it to a line feed, and the parameterless one leaves it as Chr(0).
  ''' </summary>
  Private m_separator As Char
  ''' <summary>
  ''' Because this is a structure held in a field, assignments such as m_state.ColumnIndex = 0
  ''' change it in place. Copying it to a local first would change only the copy.
  ''' </summary>
  Private m_state As GridState
#End Region

#Region " Methods "
#Region " Constructors "
  ' Construct an empty Render Grid object
  Public Sub New()
    MyBase.New()

    ' The parameterless form sets only LookupName. The canvas, separators, cursor and both styles
    ' keep their defaults, so HeaderStyle and TextStyle are Nothing until they are assigned.
    m_state.LookupName = My.MyApplication.ResolveString(GetType(clsFonts), 626135661, Nothing, 5)
  End Sub

  ' Contstruct a Render Grid object tha generates output on the
  ' specified Render Area object
  Public Sub New(ByVal objOutputCanvas As S1RenderArea)
    MyBase.New()

    m_state.LookupName = My.MyApplication.ResolveString(GetType(PrintTraceWriter), 626135659, Nothing, 3)
    ' The canvas supplies the S1PrintDocument from which the header and text styles below are
    ' built, so it must be set before those lines run.
    m_state.Canvas = objOutputCanvas
    ' Rows are split on line feeds and cells on the bar, so "a|b" & vbLf & "c|d" passed to
    ' FillCells gives two rows of two cells.
    m_separator = ControlChars.Lf
    m_state.Separator = "|"c
    m_state.ColumnIndex = 0
    m_currentRow = 0

    ' Add a style for ourselves to render the column headings with
    m_state.HeaderStyle2 = My.MyApplication.CreateStyle(clsFonts.GetDocumentStyle(m_state.Canvas.S1PrintDocument, 619, "ɘ"c).Children, "ˮ"c, "˭"c)
    ' TextStyle is a new entry added to the Children of a document style returned by
    ' clsFonts.GetDocumentStyle. Every RenderText built by FillCells and AppendCellText uses it.
    m_state.TextStyle2 = clsFonts.GetDocumentStyle(m_state.Canvas.S1PrintDocument, 620, "ɟ"c).Children.Add()
  End Sub

  ''' <summary>
  ''' The shared constructor runs once, before the first instance is created or a shared member is
  ''' used, so PrintTraceWriter.RegisterResolver has run before any instance method calls
  ''' ResolveString.
  ''' </summary>
  Shared Sub New()
    PrintTraceWriter.RegisterResolver()
  End Sub
#End Region

#Region " Public Methods "

  ' Set the current cell to the text passed in.
  Public Overloads Function CellText(ByVal Text As String) As RenderObject
    ' Places a new RenderText at the cursor cell (m_currentRow, m_state.ColumnIndex) through
    ' PrintTraceWriter.AssignRenderObject and returns it for further styling. Unlike
    ' AppendCellText it does not advance the cursor, so a second call targets the same cell.
    Dim ro As RenderText

    ro = New RenderText(Text)

    PrintTraceWriter.AssignRenderObject(S1RenderDivider.GetCell(S1RenderArea.GetCells(Me, ChrW(9), 105), m_currentRow, m_state.ColumnIndex, 148, "Ø"c), ro, "ſ"c, 290)
    Return ro

  End Function

  ' Same as CellText(string) but with 2 overload argument to set specified cell
  Public Overloads Function CellText(ByVal col As Integer, ByVal Text As String) As RenderObject
    ' The row is still m_currentRow, but the column comes from col. The column cursor is left
    ' unchanged.
    Dim ro As RenderText

    ro = New RenderText(Text)

    PrintTraceWriter.AssignRenderObject(S1RenderDivider.GetCell(S1RenderArea.GetCells(Me, ChrW(31), 127), m_currentRow, col, 647, "ˋ"c), ro, "Ơ"c, 509)
    Return ro

  End Function

  ' Set the back color of a cell
  Public Sub CellBackColor(ByVal Column As Integer, ByVal clr As Color)
    ' Each Cell* setter acts on the given column of the cursor row m_currentRow, and none of them
    ' reads or moves the column cursor.
    S1RenderDivider.GetCell(S1RenderArea.GetCells(Me, "ĉ"c, 361), m_currentRow, Column, 449, "ƍ"c).CellStyle.BackColor = clr
  End Sub

  ' Span a cell into more than one column.
  Public Sub CellSpan(ByVal Column As Integer, ByVal SpanCount As Integer)
    ' Sets SpanCols, so a SpanCount of 3 at column 1 covers columns 1 to 3 of the cursor row.
    S1RenderDivider.GetCell(S1RenderArea.GetCells(Me, "Ɣ"c, 500), m_currentRow, Column, 468, "Ƙ"c).SpanCols = SpanCount
  End Sub

  ' Set the text's horizontal alignment in a cell.
  Public Sub CellTextAlignHorz(ByVal Column As Integer, ByVal Alignment As AlignHorzEnum)
    S1RenderDivider.GetCell(S1RenderArea.GetCells(Me, ChrW(&H355), 821), m_currentRow, Column, 263, "ŋ"c).CellStyle.TextAlignHorz = Alignment
  End Sub

  ' Set the cell so that it wraps the text lines when it reaches the end.
  Public Sub CellWordWrap(ByVal Column As Integer, ByVal WordWrap As Boolean)
    S1RenderDivider.GetCell(S1RenderArea.GetCells(Me, "ŵ"c, 277), m_currentRow, Column, 169, "å"c).CellStyle.WordWrap = WordWrap
  End Sub


  ''' <summary>
  ''' While the accumulated string compares equal to the resolved lookup value, each arg replaces
  ''' it. Otherwise JoinStrings appends the arg behind a resolved joiner. The result goes to
  ''' ColumnFormats(String), which splits it on ColumnSeparator.
  ''' </summary>
  Public Sub ColumnFormats(ByVal ParamArray args() As String)
    Dim formats As String = My.MyApplication.ResolveString(GetType(S1RenderSourceCode), 626138004, Nothing, 8)

    For Each format As String In args
      If My.MyApplication.CompareStrings(formats, My.MyApplication.ResolveString(GetType(LongOperationEventHandler), 626138012, Nothing, 0), False, "Ǧ"c, "ƚ"c) = 0 Then
        formats = format
      Else
        formats = clsFonts.JoinStrings(formats, My.MyApplication.ResolveString(GetType(S1RenderArea), 626137978, Nothing, 8), format, 1018, 927)
      End If
    Next

    ColumnFormats(formats)
  End Sub


  ''' <summary>
  ''' Applies one format segment per column: the string is split on ColumnSeparator and segment nc
  ''' configures column nc. Recognised characters set alignment, and every other character is
  ''' appended to the width text, which becomes the column's Unit width. Example: with separator
  ''' "|", the string "&lt;|&gt;" left-aligns column 0 and right-aligns column 1.
  ''' </summary>
  Public Sub ColumnFormats(ByVal ColumnFormat As String)
    Dim flag As Boolean = False
    Dim strb() As String = ColumnFormat.Split(m_state.Separator)
    Dim columnWidth As String = My.MyApplication.ResolveString(GetType(SettingsKeys), 626138010, Nothing, 6)
    Dim nc As Integer
    Dim i As Integer

    ' Same argument pattern InsertRow uses: the table rows, an index (here 0) and a count of 1.
    PrintTraceWriter.InsertTableVector(clsFonts.GetTableRows(Me, 834, 804), 0, 1, 934, "Ϟ"c)
    ' This line and the next each fetch a group with arguments 0 and 1 and pass its style,
    ' together with HeaderStyle, to SetStyleParent.
    My.MyApplication.SetStyleParent(CharArithmetic.GetGroupStyle(clsFonts.GetVectorGroup(CharArithmetic.GetVectorGroups(Me, 746, "ˠ"c), 0, 1, 215, 133), 627, "Ɂ"c), HeaderStyle, 876, 801)
    My.MyApplication.SetStyleParent(CharArithmetic.GetGroupStyle(clsFonts.GetVectorGroup(CharArithmetic.GetVectorGroups(Me, 885, "Ϳ"c), 0, 1, 400, 450), 1017, "ϋ"c), HeaderStyle, 967, 907)

    For nc = 0 To strb.Length - 1
      Dim str As String = strb(nc)
      ' The settings below go straight onto column nc's style. Columns beyond the number of
      ' segments are not touched.
      Dim s As Style = S1RenderDivider.GetStyle(S1RenderDivider.GetColumn(S1RenderArea.GetColumns(Me, 981, "ϡ"c), nc, 977, 983), ChrW(17), 92)
      ' Top unless the format holds a vertical code.
      s.TextAlignVert = AlignVertEnum.Top
      ' columnWidth is reset for every column, so width characters from one segment never carry
      ' into the next.
      columnWidth = My.MyApplication.ResolveString(GetType(BasPrintPreviewMain), 626138004, ColumnFormat, 8)

      ' The scan covers the first charCount characters, with charCount taken from
      ' S1RenderArea.ConvertToInt on the segment.
      Dim charCount As Integer = S1RenderArea.ConvertToInt(str, 785, ChrW(&H360))
      For i = 0 To charCount - 1
        Dim c As Char = My.MyApplication.GetCharAt(str, i, 208, 222)
        Select Case c
          ' Horizontal codes: "<" means left, "^" center, ">" right and "=" justify.
          Case "<"c
            S1RenderDivider.SetTextAlignment(s, AlignHorzEnum.Left, 812, 856)
          Case "^"c
            S1RenderDivider.SetTextAlignment(s, AlignHorzEnum.Center, 627, 519)
          Case ">"c
            S1RenderDivider.SetTextAlignment(s, AlignHorzEnum.Right, 953, 973)
          Case "="c
            S1RenderDivider.SetTextAlignment(s, AlignHorzEnum.Justify, 237, 153)
          Case "+"c
            ' "+" and "_" set vertical alignment, replacing the Top default applied above.
            My.MyApplication.SetVerticalAlignment(s, AlignVertEnum.Center, "ť"c, 264)
          Case "_"c
            My.MyApplication.SetVerticalAlignment(s, AlignVertEnum.Bottom, "Ͷ"c, 795)
          Case ":"c
            ' ":" centres the text horizontally and also passes 90.0 to ApplyTextMetrics on the
            ' same style.
            S1RenderDivider.SetTextAlignment(s, AlignHorzEnum.Center, 867, 791)
            S1RenderDivider.ApplyTextMetrics(s, 90.0F, 89, 14)
          Case "~"c
            ' "~" passes False to ApplyStyleFlags for this column's style.
            S1RenderSourceCode.ApplyStyleFlags(s, False, 27, 57)
          Case "!"c
            flag = True
          Case Else
            ' Any unrecognised character, such as a digit, becomes part of the width text. For
            ' example, the segment "<120" gives Left alignment and appends "120".
            columnWidth = columnWidth & CStr(c)
        End Select
      Next

      ' Set the column's width
      If Not columnWidth.EndsWith(My.MyApplication.ResolveString(GetType(PrintTraceWriter), 626138896, ColumnFormat, 2)) Then
        ' The resolved suffix is added only when the width text does not already end with the
        ' checked ending.
        columnWidth = columnWidth & My.MyApplication.ResolveString(GetType(BasPrintPreviewMain.LineConnectionType), 626138901, Nothing, 7)
      End If
      MyBase.Cols(nc).Width = CType(columnWidth, Unit)

    Next

  End Sub

  ''' <summary>
  ''' Same joining as ColumnFormats, but the joiner is ColumnSeparator. The combined headings
  ''' therefore split back into the original items as long as the separator does not appear inside
  ''' them.
  ''' </summary>
  Public Sub ColumnHeadings(ByVal ParamArray args() As String)
    Dim headings As String = My.MyApplication.ResolveString(GetType(My.MyComputer), 626138015, Nothing, 3)

    For Each heading As String In args
      If My.MyApplication.CompareStrings(headings, My.MyApplication.ResolveString(GetType(LongOperationEventHandler), 626138012, Nothing, 0), False, "ʣ"c, "˟"c) = 0 Then
        headings = heading
      Else
        headings = clsFonts.JoinStrings(headings, S1RenderArea.ToStringValue(m_state.Separator, "ι"c, 995), heading, 790, 883)
      End If
    Next

    ColumnHeadings(headings)

  End Sub

  ''' <summary>
  ''' Joins the items with ColumnSeparator into one row string. FillCells(String) splits cells on
  ''' "|", so items land in separate cells only while ColumnSeparator is "|".
  ''' </summary>
  Public Sub FillCells(ByVal ParamArray args() As String)
    Dim data As String = My.MyApplication.ResolveString(GetType(S1MultiDocument), 626138009, Nothing, 5)

    For Each item As String In args
      If My.MyApplication.CompareStrings(data, My.MyApplication.ResolveString(GetType(SettingsModule), 626138010, Nothing, 6), False, ChrW(&H32E), ChrW(&H352)) = 0 Then
        data = item
      Else
        data = clsFonts.JoinStrings(data, S1RenderArea.ToStringValue(m_state.Separator, "-"c, 119), item, 220, 185)
      End If
    Next

    FillCells(data)
  End Sub

  ' A handy way to write a line with multiple cells. The text in the
  ' data is set into the columns. It is up to the caller to make sure each section of data
  ' matches up with the right column heading. Current implementation just uses the
  ' same format for all columns, just like the rest of the code
  Public Sub FillCells(ByVal Data As String)
    ' Rows come from splitting on RowSeparator. Each row is then split on "|", whatever
    ' ColumnSeparator is set to.
    Dim strb() As String = Data.Split(m_separator)
    Dim splstr() As String
    Dim ro As RenderText
    Dim c2 As Integer
    Dim r As Integer
    Dim firstRow As Integer
    Dim firstColumn As Integer

    ' Writing starts at the current row count, just past the last existing row. For example, a
    ' table with 2 rows receives its first data row at index 2.
    firstRow = S1RenderDivider.CountVectors(clsFonts.GetTableRows(Me, 880, 790), "Ĵ"c, 280)
    ' firstColumn is read once before the loop, so every row starts at that column even though the
    ' cursor moves after each row.
    firstColumn = CurrentColumnIndex
    For r = firstRow To firstRow + strb.Length - 1
      splstr = strb(r - firstRow).Split("|"c)
      For c2 = firstColumn To splstr.Length - 1
        ro = New RenderText(splstr(c2), TextStyle)
        ' Left-aligned cells give the text a left offset and right-aligned cells a right offset,
        ' each taken from a resolved string. Centred or justified cells get no offset.
        If My.MyApplication.GetHorizontalAlignment(PrintTraceWriter.GetCellStyle(S1RenderDivider.GetCell(S1RenderArea.GetCells(Me, "ɔ"c, 564), r, c2, 862, ChrW(&H312)), "Ǘ"c, 464), 888, ChrW(&H352)) = AlignHorzEnum.Left Then
          My.MyApplication.GetOffsets(clsFonts.GetStyle(ro, 971, "ϰ"c), "Ƨ"c, "Ƥ"c).Left = ToUnit(My.MyApplication.ResolveString(GetType(S1RenderArea), 626135454, Nothing, 1), "ȅ"c, "ȳ"c)
        ElseIf My.MyApplication.GetHorizontalAlignment(PrintTraceWriter.GetCellStyle(S1RenderDivider.GetCell(S1RenderArea.GetCells(Me, "ϙ"c, 953), r, c2, 827, "ͷ"c), "ʗ"c, 656), 305, "ě"c) = AlignHorzEnum.Right Then
          My.MyApplication.GetOffsets(clsFonts.GetStyle(ro, 257, "ĺ"c), "å"c, "æ"c).Right = CType(My.MyApplication.ResolveString(GetType(My.MySettings), 626135447, Nothing, 8), Unit)
        End If

        MyBase.Cells(r, c2).RenderObject = ro
      Next

      ' After the inner loop ends, c2 is one past its last value. For example, the pieces "a|b"
      ' written from column 0 leave CurrentColumnIndex at 2, with CurrentRowIndex on that row.
      CurrentColumnIndex = c2
      CurrentRowIndex = r
    Next

  End Sub

  ' Set the current cell object to the render object specified
  Public Sub AppendCellObject(ByVal ro As RenderObject)
    ' Stores ro at the cursor cell and moves the column cursor one step right, so consecutive
    ' calls fill a row from left to right. Afterwards CurrentCellStyle refers to this cell.
    PrintTraceWriter.AssignRenderObject(S1RenderDivider.GetCell(S1RenderArea.GetCells(Me, "§"c, 199), CurrentRowIndex, CurrentColumnIndex, 611, "ȯ"c), ro, ChrW(&H300), 861)
    CurrentColumnIndex = CurrentColumnIndex + 1
  End Sub

  ' Add Cells to the end of the current line with the text passed in.
  Public Function AppendCellText(ByVal ParamArray Texts() As String) As RenderObject

    Dim text As String = My.MyApplication.ResolveString(GetType(clsFont), 626138010, Nothing, 6)
    Dim ro As RenderText = Nothing
    Dim i As Integer

    ' Same join as ColumnHeadings, using ColumnSeparator as the joiner.
    For Each item As String In Texts
      If My.MyApplication.CompareStrings(text, My.MyApplication.ResolveString(GetType(LongOperationEventHandler), 626138008, Nothing, 4), False, "¦"c, "Ú"c) = 0 Then
        text = item
      Else
        text = clsFonts.JoinStrings(text, S1RenderArea.ToStringValue(m_state.Separator, "ƿ"c, 485), item, 227, 134)
      End If
    Next

    ' Split the text according to the position of the bar character "|",
    ' add each of the texts one by one

    Dim astr() As String = text.Split("|"c)

    ' Each piece goes into the cursor cell, and the column cursor then advances by one. For
    ' example, "x|y" starting at column 2 fills columns 2 and 3 and leaves the cursor at 4.
    For i = 0 To astr.Length - 1

      ro = New RenderText(astr(i), TextStyle)

      ' The target cell's alignment is checked before placement, so the matching left or right
      ' offset goes onto the new text's style.
      If My.MyApplication.GetHorizontalAlignment(PrintTraceWriter.GetCellStyle(S1RenderDivider.GetCell(S1RenderArea.GetCells(Me, ";"c, 798), CurrentRowIndex, CurrentColumnIndex, 323, "ď"c), "ΰ"c, 951), 900, "ή"c) = AlignHorzEnum.Left Then
        My.MyApplication.GetOffsets(clsFonts.GetStyle(ro, 417, "ƚ"c), "]"c, "^"c).Left = ToUnit(My.MyApplication.ResolveString(GetType(BasPrintPreviewMain.LineConnectionType), 626135454, Nothing, 1), "_"c, "i"c)
      ElseIf My.MyApplication.GetHorizontalAlignment(PrintTraceWriter.GetCellStyle(S1RenderDivider.GetCell(S1RenderArea.GetCells(Me, ChrW(&H308), 872), CurrentRowIndex, CurrentColumnIndex, 52, "x"c), "ũ"c, 366), 252, "Ö"c) = AlignHorzEnum.Right Then
        My.MyApplication.GetOffsets(clsFonts.GetStyle(ro, 431, "Ɣ"c), "ū"c, "Ũ"c).Right = CType(My.MyApplication.ResolveString(GetType(S1PrintDocument.enSTYLES), 626135448, Nothing, 7), Unit)
      End If

      MyBase.Cells(CurrentRowIndex, CurrentColumnIndex).RenderObject = ro
      ' Every row that receives appended text is marked SplitIfNeeded.
      MyBase.Rows(CurrentRowIndex).SplitBehavior = SplitBehaviorEnum.SplitIfNeeded
      CurrentColumnIndex = CurrentColumnIndex + 1
    Next

    ' Returns the last RenderText created. String.Split yields at least one piece, so a call with
    ' no Texts still writes one cell from the resolved starting string.
    Return ro

  End Function

  ' Add a new row to the grid
  Public Sub InsertRow()
    Dim nRowCount As Integer

    ' The row count is the index just past the last row.
    nRowCount = S1RenderDivider.CountVectors(clsFonts.GetTableRows(Me, 200, 174), "δ"c, 920)
    ' The insert goes after the last row, and the cursor row becomes the new row. Example: with 3
    ' rows the insert is at index 3, the count becomes 4 and m_currentRow becomes 3.
    PrintTraceWriter.InsertTableVector(clsFonts.GetTableRows(Me, 521, 623), nRowCount, 1, 101, ChrW(29))
    ' The new row gets the same SplitIfNeeded behaviour that AppendCellText gives the rows it
    ' fills.
    clsFonts.GetTableRows(Me, 784, 886).Item(nRowCount).SplitBehavior = SplitBehaviorEnum.SplitIfNeeded
    m_currentRow = nRowCount
    ' The column cursor returns to 0 so the next append starts at the first cell of the new row.
    m_state.ColumnIndex = 0
  End Sub

  Public Sub MoveToNextCell()
    ' The cursor stops at the column count, one past the last column index. With 4 columns it can
    ' reach 4 but not 5.
    If m_state.ColumnIndex < S1RenderDivider.CountVectors(S1RenderArea.GetColumns(Me, 498, "ǆ"c), "˃"c, 751) Then
      m_state.ColumnIndex = m_state.ColumnIndex + 1
    End If
  End Sub


#End Region

#Region " Public Properties "
  ' Return the column at the specified index
  Default Public ReadOnly Property Column(ByVal index As Integer) As TableCol
    Get
      ' This is the Default property, so grid(2) returns the column at index 2, cast to TableCol.
      Return CType(S1RenderDivider.GetColumn(S1RenderArea.GetColumns(Me, 466, "Ǧ"c), index, 982, 976), TableCol)
    End Get
  End Property

  ' Return or set the character used to separate column headings
  Public Property ColumnSeparator() As Char
    Get
      ' ColumnFormats splits on this character and the ParamArray overloads join with it. Cell
      ' placement in FillCells and AppendCellText splits on "|" regardless.
      Return m_state.Separator
    End Get
    Set(ByVal Value As Char)
      m_state.Separator = Value
    End Set
  End Property

  ' Return a reference to the cell that the cursor is currently set to.
  Public ReadOnly Property CurrentCell() As TableCell
    Get
      ' Uses the cursor as it stands, unlike CurrentCellStyle, which looks one column back.
      Return S1RenderDivider.GetCell(S1RenderArea.GetCells(Me, "ô"c, 148), m_currentRow, m_state.ColumnIndex, 145, "Ý"c)
    End Get
  End Property

  Public ReadOnly Property CurrentCellStyle() As Style
    Get
      ' Looks at CurrentColumnIndex - 1, the cell last filled by AppendCellText or
      ' AppendCellObject, since both advance the cursor afterwards. After filling column 3 the
      ' cursor is 4 and this returns column 3's style. With the cursor at 0 the index is -1.
      Return S1RenderDivider.GetCell(S1RenderArea.GetCells(Me, "ȷ"c, 599), CurrentRowIndex, CurrentColumnIndex - 1, 888, ChrW(&H334)).Style
    End Get
  End Property

  ' Return the current column index.
  ' set the position of the cursor at any time.
  Public Property CurrentColumnIndex() As Integer
    Get
      ' This is the same storage that CellText and CurrentCell read, so setting it redirects those
      ' calls too.
      Return m_state.ColumnIndex
    End Get
    Set(ByVal Index As Integer)
      m_state.ColumnIndex = Index
    End Set
  End Property

  ' Return a reference to the RenderRow that the cursor is in.
  Public ReadOnly Property CurrentRow() As TableRow
    Get
      Return clsFonts.GetTableRows(Me, 825, 863).Item(m_currentRow)
    End Get
  End Property

  ' Return or set the CurrentRowIndex.
  Public Property CurrentRowIndex() As Integer
    Get
      Return m_currentRow
    End Get
    Set(ByVal Value As Integer)
      ' Setting the index adds no rows. InsertRow is the method here that both adds a row and
      ' moves the cursor onto it.
      m_currentRow = Value
    End Set
  End Property


  ' Return or set the character used to separate output rows
  Public Property RowSeparator() As Char
    Get
      Return Me.m_separator
    End Get
    Set(ByVal Value As Char)
      Me.m_separator = Value
    End Set
  End Property


  ' Return the number of columns in the grid.
  Public ReadOnly Property CellCount() As Integer
    Get
      Dim nCellCount As Integer
      ' Counts the column collection through CountVectors, so the result is the number of columns,
      ' not cells.
      nCellCount = S1RenderDivider.CountVectors(S1RenderArea.GetColumns(Me, 1, "5"c), ChrW(14), 34)
      Return nCellCount
    End Get
  End Property

  ' Return or set the style that is used to display the column headings
  Public Property HeaderStyle() As Style
    Get
      ' ColumnFormats passes the Style object held here at call time. Assigning a new style
      ' afterwards does not re-point the groups it already set up.
      Return m_state.HeaderStyle2
    End Get
    Set(ByVal Value As Style)
      m_state.HeaderStyle2 = Value
    End Set
  End Property

  ' Return or set the style that is used to display text in each cell
  Public Property TextStyle() As Style
    Get
      ' Passed to every RenderText created by FillCells and AppendCellText. CellText does not use
      ' it.
      Return m_state.TextStyle2
    End Get
    Set(ByVal Value As Style)
      m_state.TextStyle2 = Value
    End Set
  End Property

#End Region

#Region " Friend Helpers "
  ''' <summary>
  ''' Each shared helper below performs one library operation only when its two keys combine to a
  ''' fixed constant, and otherwise returns a default. Here key1 = 0 and key2 = 104 give 104 - 104 =
  ''' 0, so the result is Now.
  ''' </summary>
  Friend Shared Function GetTimestamp(ByVal key1 As Integer, ByVal key2 As Short) As Date
    If ((key2 Xor key1) - 104) = 0 Then
      Return Now
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' The character codes must XOR to 54. The calls in FillCells and AppendCellText pass "ȅ" and "ȳ"
  ''' (U+0205 Xor U+0233 = 54), so the value is cast to String and converted to a Unit.
  ''' </summary>
  Friend Shared Function ToUnit(Of T0 As Class)(ByVal value As T0, ByVal key1 As Char, ByVal key2 As Char) As Unit
    If ((AscW(key2) Xor AscW(key1)) - 54) = 0 Then
      Return CType(DirectCast(CObj(value), String), Unit)
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns settings.IsValid only when key1 Xor key2 is 118. Otherwise it returns False without
  ''' checking the settings.
  ''' </summary>
  Friend Shared Function IsPrinterValid(Of T0 As PrinterSettings)(ByVal settings As T0, ByVal key1 As Integer, ByVal key2 As Short) As Boolean
    If ((key1 Xor key2) - 118) = 0 Then
      Return settings.IsValid
    End If
    Return False
  End Function

  ''' <summary>
  ''' Requires an XOR of 21 before converting the value with CStr. Otherwise it returns Nothing.
  ''' </summary>
  Friend Shared Function ConvertToString(Of T0)(ByVal value As T0, ByVal key1 As Char, ByVal key2 As Char) As String
    If ((AscW(key1) Xor AscW(key2)) - 21) = 0 Then
      Return CStr(CObj(value))
    End If
    Return Nothing
  End Function

  ''' <summary>
  ''' Requires an XOR of 54. Otherwise the style's FontName is left untouched.
  ''' </summary>
  Friend Shared Sub SetFontName(Of T0 As Style, T1 As Class)(ByVal style As T0, ByVal value As T1, ByVal key1 As Char, ByVal key2 As Char)
    If ((AscW(key1) Xor AscW(key2)) - 54) = 0 Then
      style.FontName = DirectCast(CObj(value), String)
    End If
  End Sub

  ''' <summary>
  ''' Requires key2's code Xor key1 to equal 96 before the name is assigned.
  ''' </summary>
  Friend Shared Sub SetControlName(Of T0 As Class, T1 As Control)(ByVal control As T1, ByVal value As T0, ByVal key1 As Short, ByVal key2 As Char)
    If ((AscW(key2) Xor key1) - 96) = 0 Then
      control.Name = DirectCast(CObj(value), String)
    End If
  End Sub

  Friend Shared Sub ConfigureMultiline(Of T0 As TextBox)(ByVal textBox As T0, ByVal value As Boolean, ByVal key1 As Short, ByVal key2 As Char)
    ' A result of 90 sets AcceptsReturn and 91 sets Multiline, and any other value leaves the box
    ' unchanged. For example, key1 = 1 with key2 "Z" (90) gives 91, which selects Multiline.
    Select Case (key1 Xor AscW(key2)) - 90
      Case 0
        textBox.AcceptsReturn = value
      Case 1
        textBox.Multiline = value
    End Select
  End Sub

  Friend Shared Function RenderBlockObject(Of T0 As RenderObject, T1 As C1PrintDocument)(ByVal document As T1, ByVal ro As T0, ByVal key1 As Char, ByVal key2 As Short) As Boolean
    ' Requires an XOR of 97, and then returns the result of RenderBlock. Otherwise it returns
    ' False and nothing is rendered.
    If ((key2 Xor AscW(key1)) - 97) = 0 Then
      Return document.RenderBlock(ro)
    End If
    Return False
  End Function

  Friend Shared Function GetParagraphStyle(Of T0 As ParagraphObject)(ByVal paragraph As T0, ByVal key1 As Short, ByVal key2 As Char) As Style
    ' Returns the paragraph's Style only when the XOR equals 20.
    If ((AscW(key2) Xor key1) - 20) = 0 Then
      Return paragraph.Style
    End If
    Return Nothing
  End Function

  Friend Shared Sub SetCellTextValue(Of T0 As TableCell, T1 As Class)(ByVal cell As T0, ByVal value As T1, ByVal key1 As Char, ByVal key2 As Integer)
    ' Requires an XOR of 82 before the cell's Text is set.
    If ((key2 Xor AscW(key1)) - 82) = 0 Then
      cell.Text = DirectCast(CObj(value), String)
    End If
  End Sub

  Friend Shared Sub ApplyDialogSettings(Of T0 As FileDialog, T1 As Class)(ByVal dialog As T0, ByVal value As T1, ByVal key1 As Char, ByVal key2 As Char)
    ' XOR results 56 to 59 select InitialDirectory, FileName, Title and Filter in that order. Any
    ' other value leaves the dialog unchanged.
    Select Case (AscW(key2) Xor AscW(key1)) - 56
      Case 0
        dialog.InitialDirectory = DirectCast(CObj(value), String)
      Case 1
        dialog.FileName = DirectCast(CObj(value), String)
      Case 2
        dialog.Title = DirectCast(CObj(value), String)
      Case 3
        dialog.Filter = DirectCast(CObj(value), String)
    End Select
  End Sub

  Friend Shared Function ShowDialogResult(Of T0 As CommonDialog)(ByVal dialog As T0, ByVal key1 As Short, ByVal key2 As Short) As DialogResult
    ' Shows the dialog only when the XOR is 108. Otherwise it returns DialogResult.None without
    ' showing it.
    If ((key1 Xor key2) - 108) = 0 Then
      Return dialog.ShowDialog()
    End If
    Return DialogResult.None
  End Function

  Friend Shared Function GetAvailableActions(Of T0 As C1PrintPreviewControl)(ByVal control As T0, ByVal key1 As Char, ByVal key2 As Short) As C1PreviewActionFlags
    ' result starts as Nothing, so a failed check of 121 returns the empty flag value.
    Dim result As C1PreviewActionFlags = Nothing
    If ((key2 Xor AscW(key1)) - 121) = 0 Then
      result = control.AvailablePreviewActions
    End If
    Return result
  End Function

  Friend Shared Function ConvertRectangle(ByRef rect As RectangleD, ByVal key1 As Short, ByVal key2 As Integer) As RectangleF
    ' Requires an XOR of 40. rect is passed ByRef but only read, and a failed check returns an
    ' empty RectangleF.
    Dim result As RectangleF = Nothing
    If ((key2 Xor key1) - 40) = 0 Then
      result = rect.ToRectangleF()
    End If
    Return result
  End Function
#End Region

#End Region

#Region " Nested Types "
  ''' <summary>
  ''' Pairs an S1PrintDocument with a RenderParagraph in Friend fields that callers fill directly.
  ''' </summary>
  Friend NotInheritable Class PrintContext
    Friend Document As S1PrintDocument
    Friend Paragraph As RenderParagraph

    Friend Sub New()
    End Sub
  End Class

  ''' <summary>
  ''' LayoutKind.Auto lets the runtime choose the field order, so the structure has no fixed memory
  ''' layout for interop.
  ''' </summary>
  <StructLayout(LayoutKind.Auto)>
  Friend Structure GridState
    Friend LookupName As String
    Friend Separator As Char
    ''' <summary>
    ''' Column half of the cursor, read and written through CurrentColumnIndex.
    ''' </summary>
    Friend ColumnIndex As Integer
    Friend HeaderStyle2 As Style
    Friend Canvas As S1RenderArea
    Friend TextStyle2 As Style
  End Structure
#End Region

End Class
End Namespace
