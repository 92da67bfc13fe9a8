' Builds a preview table from separator-delimited strings, with a current row and column acting as
' a write cursor. ColumnFormats inserts a header row at index 0 and reads width and alignment
' codes for each column. ColumnHeadings fills that row and moves the cursor to row 1. FillCells,
' AppendCellText and AppendCellObject then write RenderText or other objects into body cells and
' advance the cursor. InsertRow, MoveToNextCell and the index properties move the cursor directly.
' Calling ColumnFormats after headings or data shifts them down one row, because it always inserts
' a new row at index 0.
Option Strict Off
Option Explicit On

Imports C1.C1Report
Imports C1.C1Preview

Namespace BelveNex.PrintPreview
Public Class S1RenderGrid
    Inherits RenderTable

    Private ReadOnly Indent As String = New String(" "c, 2)
    ''' <summary>
    ''' Separates fields when joining ParamArray arguments and when splitting in ColumnFormats and
    ''' ColumnHeadings. FillCells and AppendCellText split on a literal "|" regardless of this
    ''' value.
    ''' </summary>
    Private mColumnSeparator As Char
    ''' <summary>
    ''' Together with mCurrentRowIndex, this is the next cell to write. ColumnHeadings sets the row
    ''' to 1, InsertRow moves to a new last row at column 0, and FillCells leaves the cursor after
    ''' the last cell it wrote.
    ''' </summary>
    Private mCurrentColumnIndex As Integer
    Private mCurrentRowIndex As Integer
    Private mRowSeparator As Char

    ''' <summary>
    ''' Sets no separators or styles. HeaderStyle and TextStyle stay Nothing, and the separators
    ''' keep their default character until they are assigned through the properties.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal doc As S1PrintDocument)
        MyBase.New()

        ' vbLf is a String; with Option Strict Off it is converted to its single character.
        mRowSeparator = vbLf
        mColumnSeparator = "|"
        mCurrentColumnIndex = 0
        mCurrentRowIndex = 0
        
        ' Each grid creates two new child styles of the document's style, which callers can then
        ' format through HeaderStyle and TextStyle.
        HeaderStyle = doc.Style.Children.Add()
        TextStyle = doc.Style.Children.Add()
    End Sub

    ''' <summary>
    ''' Writes at the cursor without advancing it, and leaves the text on its default style rather
    ''' than TextStyle.
    ''' </summary>
    Public Function CellText(ByVal Text As String) As RenderObject
        Dim rt As New RenderText(Text)
        MyBase.Cells.Item(mCurrentRowIndex, mCurrentColumnIndex).RenderObject = rt

        Return rt
    End Function

    Public Function CellText(ByVal col As Integer, ByVal Text As String) As RenderObject
        Dim rt As New RenderText(Text)
        MyBase.Cells.Item(mCurrentRowIndex, col).RenderObject = rt

        Return rt
    End Function


    ''' <summary>
    ''' Joins the arguments, splits the result again, and writes each piece into the next column of
    ''' the current row. For example, ("a", "b|c") with the cursor at column 2 fills columns 2, 3
    ''' and 4 and leaves the cursor at 5. With no arguments, Split still yields one empty string, so
    ''' one blank cell is written.
    ''' </summary>
    Public Function AppendCellText(ByVal ParamArray Texts() As String) As RenderObject
        Dim format As String = ""
        Dim i As Integer

        Dim field As String
        Dim n As String()
        Dim rt As RenderText = Nothing

        For Each field In Texts
            If format = "" Then
                format = field
            Else
                format &= mColumnSeparator & field
            End If
        Next


        n = format.Split("|")
        For i = 0 To n.Length - 1
            rt = New RenderText(n(i), TextStyle)

            ' Indents left- or right-aligned text by the same padding that ColumnHeadings and
            ' FillCells use.
            If Cells(mCurrentRowIndex, mCurrentColumnIndex).Style.TextAlignHorz = AlignHorzEnum.Left Then
                rt.Style.Padding.Left = (10 / 15.26)
            ElseIf Cells(mCurrentRowIndex, mCurrentColumnIndex).Style.TextAlignHorz = AlignHorzEnum.Right Then
                rt.Style.Padding.Right = (10 / 15.26)
            End If

            Cells(mCurrentRowIndex, mCurrentColumnIndex).RenderObject = rt

            Rows(mCurrentRowIndex).SplitBehavior = SplitBehaviorEnum.SplitIfLarge    ' 표시되지 않는 빈줄 방지
            mCurrentColumnIndex = mCurrentColumnIndex + 1
        Next

        Return rt
    End Function

    Public Sub AppendCellObject(ByVal ro As RenderObject)
        MyBase.Cells.Item(mCurrentRowIndex, mCurrentColumnIndex).RenderObject = ro

        mCurrentColumnIndex = mCurrentColumnIndex + 1
    End Sub


    ''' <summary>
    ''' This setter and the three after it act on the current row at the given column, and write to
    ''' CellStyle rather than Style.
    ''' </summary>
    Public Sub CellBackColor(ByVal Column As Integer, ByVal clr As Color)
        MyBase.Cells(mCurrentRowIndex, Column).CellStyle.BackColor = clr
    End Sub

    Public Sub CellSpan(ByVal Column As Integer, ByVal SpanCount As Integer)
        MyBase.Cells(mCurrentRowIndex, Column).SpanCols = SpanCount
    End Sub

    Public Sub CellTextAlignHorz(ByVal Column As Integer, ByVal Alignment As AlignHorzEnum)
        MyBase.Cells(mCurrentRowIndex, Column).CellStyle.TextAlignHorz = Alignment
    End Sub

    Public Sub CellWordWrap(ByVal Column As Integer, ByVal WordWrap As Boolean)
        MyBase.Cells(mCurrentRowIndex, Column).CellStyle.WordWrap = WordWrap
    End Sub

    ''' <summary>
    ''' Joins the arguments with " | ". Because only the format codes are removed during parsing,
    ''' the surrounding spaces end up in each width text.
    ''' </summary>
    Public Sub ColumnFormats(ByVal ParamArray args() As String)
        Dim format As String = ""

        For Each field As String In args
            If format = "" Then
                format = field
            Else
                format &= " | " & field
            End If
        Next

        ColumnFormats(format)

    End Sub

    ''' <summary>
    ''' Each field mixes single-character codes with width text. For example, "&lt;100" gives a
    ''' left-aligned column 100pt wide, and "^+~50pt" gives one that is centered both ways, does not
    ''' wrap, and is 50pt wide.
    ''' </summary>
    Public Sub ColumnFormats(ByVal ColumnFormat As String)
        Dim repeatHeader As Boolean = False
        Dim i As Integer
        Dim v As String()
        Dim field As String

        Dim ch As Char
        Dim w As String

        v = ColumnFormat.Split(mColumnSeparator)

        w = ""

        ' One header row.
        MyBase.Rows.Insert(0, 1)
        ' The header row takes HeaderStyle as both its parent and ambient parent style.
        MyBase.RowGroups(0, 1).Style.Parent = HeaderStyle
        MyBase.RowGroups(0, 1).Style.AmbientParent = HeaderStyle

        For i = 0 To v.Length - 1
            field = v(i)

            Dim s = Cols(i).Style
            ' Top unless the format holds a vertical code.
            s.TextAlignVert = AlignVertEnum.Top

            ' Width.
            w = ""
            For Each ch In field
                Select Case ch
                    Case "<"c
                        s.TextAlignHorz = AlignHorzEnum.Left
                    Case "^"c
                        s.TextAlignHorz = AlignHorzEnum.Center
                    Case ">"c
                        s.TextAlignHorz = AlignHorzEnum.Right
                    Case "="c
                        s.TextAlignHorz = AlignHorzEnum.Justify
                    Case "+"c   ' 상하단
                        s.TextAlignVert = AlignVertEnum.Center
                    Case "_"c   ' 상하단
                        s.TextAlignVert = AlignVertEnum.Bottom
                    Case ":"c   ' 세로모드 - 한문자씩 수직으로 출력될 뿐 90도로 Rotate하지는 않음
                        s.TextAlignHorz = AlignHorzEnum.Center
                        s.TextAngle = 90
                    Case "~"c
                        s.WordWrap = False
                    Case "!"c
                        repeatHeader = True
                    Case Else
                        ' Every character that is not a code is kept in order as width text, so an
                        ' empty field leaves just "pt".
                        w &= ch
                End Select
            Next

            If Not w.EndsWith("pt") Then
                w &= "pt"
            End If
            Cols(i).Width = w
        Next

    End Sub

    Public Sub ColumnHeadings(ByVal ParamArray args() As String)
        Dim headings As String = ""

        For Each field As String In args
            If headings = "" Then
                headings = field
            Else
                headings &= mColumnSeparator & field
            End If
        Next

        ColumnHeadings(headings)

    End Sub

    ''' <summary>
    ''' A leading "!" is removed, and the heading is then rotated 90 degrees, left-aligned and
    ''' vertically centered. For example, "!Total" shows "Total" rotated. All other headings are
    ''' bottom-aligned and padded according to their alignment.
    ''' </summary>
    Public Sub ColumnHeadings(ByVal ColumnColumnHeadings As String)
        Dim rtCh As RenderText
        Dim v As String()
        Dim i As Integer
        Dim field As String
        Dim vertical As Boolean = False

        field = ""

        MyBase.RowSizingMode = TableSizingModeEnum.Auto

        v = ColumnColumnHeadings.Split(mColumnSeparator)

        For i = 0 To v.Length - 1
            field = v(i)
            vertical = False
            If field.StartsWith("!") Then
                field = Mid(field, 2)
                vertical = True
            End If

            rtCh = New RenderText(field, HeaderStyle)

            Cells(0, i).Style.TextAlignVert = AlignVertEnum.Bottom
            If vertical Then
                rtCh.Style.TextAngle = 90
                Cells(0, i).Style.TextAlignHorz = AlignHorzEnum.Left

                Cells(0, i).Style.TextAlignVert = AlignVertEnum.Center
            ElseIf Cells(0, i).Style.TextAlignHorz = AlignHorzEnum.Left Then
                rtCh.Style.Padding.Left = (10 / 15.26)
            ElseIf Cells(0, i).Style.TextAlignHorz = AlignHorzEnum.Right Then
                rtCh.Style.Padding.Right = (10 / 15.26)
            End If

            Cells(0, i).RenderObject = rtCh
        Next

        ' Data starts below the header. The column is not reset, so a following FillCells skips
        ' any columns left of the current column in its first row.
        mCurrentRowIndex = 1
    End Sub

    Public Sub FillCells(ByVal ParamArray args() As String)
        Dim strData As String = ""

        For Each field As String In args
            If strData = "" Then
                strData = field
            Else
                strData &= mColumnSeparator & field
            End If
        Next

        FillCells(strData)

    End Sub

    ''' <summary>
    ''' Starts at row Rows.Count, past the existing rows. In the first row, cells left of the current
    ''' column index are skipped; the rows after it start at the first column.
    ''' </summary>
    Public Sub FillCells(ByVal Data As String)
        Dim item As String()
        Dim arrCell As String()
        Dim minCellIndex As Integer
        Dim j As Integer
        Dim i As Integer

        ' A trailing row separator produces an empty last line, which still adds a row containing
        ' one blank cell.
        item = Data.Split(mRowSeparator)

        Dim cRow = Rows.Count

        Dim rt As RenderText

        ' Rows are appended from Rows.Count onward, whatever the current row is.
        For i = cRow To cRow + item.Length - 1
            arrCell = item(i - cRow).Split("|")

            ' Skipped positions drop their text rather than shifting it. For example, with the
            ' cursor at column 1, "a|b" writes only "b" into column 1.
            minCellIndex = If(i = cRow, mCurrentColumnIndex, 0)

            For j = minCellIndex To arrCell.Length - 1
                rt = New RenderText(arrCell(j), TextStyle)
                If Cells(i, j).Style.TextAlignHorz = AlignHorzEnum.Left Then    ' 들여쓰기 리포트 디자인 반영
                    rt.Style.Padding.Left = (10 / 15.26)
                ElseIf Cells(i, j).Style.TextAlignHorz = AlignHorzEnum.Right Then
                    rt.Style.Padding.Right = (10 / 15.26)
                End If

                Cells(i, j).RenderObject = rt

            Next

            ' After the loop, j is the number of fields, or minCellIndex if no field was written,
            ' so the cursor ends one past the last written cell.
            mCurrentColumnIndex = j
            mCurrentRowIndex = i


        Next


        ' 현재의 GroupHeading 행 이후에 계속해서 자료를 기입한다.

    End Sub

    Public Sub InsertRow()
        Dim appendIndex As Integer

        appendIndex = Rows.Count

        ' The new row goes after the last existing row.
        Rows.Insert(appendIndex, 1)
        Rows(appendIndex).SplitBehavior = SplitBehaviorEnum.SplitIfLarge

        ' The current row becomes the new row, and the column resets to 0.
        mCurrentRowIndex = appendIndex
        mCurrentColumnIndex = 0
    End Sub

    ''' <summary>
    ''' The column can reach Cols.Count, one past the last column. For example, with 3 columns the
    ''' column goes from 2 to 3 and then stays at 3.
    ''' </summary>
    Public Sub MoveToNextCell()
        If CurrentColumnIndex < Cols.Count Then
            CurrentColumnIndex = CurrentColumnIndex + 1
        End If
    End Sub

    ''' <summary>
    ''' Lets grid(2) return Cols(2) directly.
    ''' </summary>
    Default Public ReadOnly Property Column(ByVal index As Integer) As C1.C1Preview.TableCol
        Get
            Return Cols(index)
        End Get
    End Property

    Public Property ColumnSeparator As Char
        Get
            Return mColumnSeparator
        End Get
        Set(ByVal value As Char)
            mColumnSeparator = value
        End Set
    End Property

    Public ReadOnly Property CurrentCell As C1.C1Preview.TableCell
        Get
            Return Cells(mCurrentRowIndex, mCurrentColumnIndex)
        End Get
    End Property

    Public ReadOnly Property CurrentCellStyle As C1.C1Preview.Style
        Get
            ' Reads the cell left of the cursor, which is the one the last appending call wrote.
            ' At column 0, this asks for column -1.
            Return Cells(mCurrentRowIndex, mCurrentColumnIndex - 1).Style
        End Get
    End Property

    Public Property CurrentColumnIndex As Integer
        Get
            Return mCurrentColumnIndex
        End Get
        Set(ByVal value As Integer)
            mCurrentColumnIndex = value
        End Set
    End Property

    Public ReadOnly Property CurrentRow As TableRow
        Get
            Return Rows(mCurrentRowIndex)
        End Get
    End Property

    Public Property CurrentRowIndex As Integer
        Get
            Return mCurrentRowIndex
        End Get
        Set(ByVal value As Integer)
            mCurrentRowIndex = value
        End Set
    End Property

    Public Property RowSeparator As Char
        Get
            Return mRowSeparator
        End Get
        Set(ByVal value As Char)
            mRowSeparator = value
        End Set
    End Property


    ''' <summary>
    ''' Counts columns, not cells.
    ''' </summary>
    Public ReadOnly Property CellCount() As Integer
        Get
            Return Cols.Count
        End Get
    End Property

    Public Property HeaderStyle As Style

    Public Property TextStyle As Style


End Class
End Namespace
