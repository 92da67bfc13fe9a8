' Stand-in for ComponentOne's C1Preview library (not available here): tables.
' Cells, rows, columns and row groups come into being when they are addressed.
Namespace C1.C1Preview

    Public Class RenderTable
        Inherits RenderObject

        Friend ReadOnly m_Cells As New Dictionary(Of Long, TableCell)

        Public Sub New()
            Cells = New TableCellCollection(Me)
            Rows = New TableRowCollection(Me)
            Cols = New TableColCollection(Me)
            RowGroups = New TableVectorGroupCollection
        End Sub

        Public Sub New(ByVal rows As Integer, ByVal cols As Integer)
            Me.New()
            Me.Rows.EnsureCount(rows)
            Me.Cols.EnsureCount(cols)
        End Sub

        Public ReadOnly Property Cells As TableCellCollection
        Public ReadOnly Property Rows As TableRowCollection
        Public ReadOnly Property Cols As TableColCollection
        Public ReadOnly Property RowGroups As TableVectorGroupCollection
        Public ReadOnly Property CellStyle As New Style
        Public Property RowSizingMode As TableSizingModeEnum
        Public Property RowsSplitBehavior As SplitBehaviorEnum

        Friend Shared Function Key(ByVal row As Integer, ByVal col As Integer) As Long
            Return CLng(row) * 100000L + col
        End Function

        ''' <summary>One line a row, the cells' text separated by tabs.</summary>
        Friend Overrides Function GetText() As String
            Dim lines As New List(Of String)
            For r As Integer = 0 To Rows.Count - 1
                Dim cellsText As New List(Of String)
                For c As Integer = 0 To Cols.Count - 1
                    Dim cell As TableCell = Nothing
                    If m_Cells.TryGetValue(Key(r, c), cell) AndAlso cell.RenderObject IsNot Nothing Then cellsText.Add(cell.RenderObject.GetText())
                Next
                Dim line As String = String.Join(vbTab, cellsText.Where(Function(t) t.Length > 0))
                If line.Length > 0 Then lines.Add(line)
            Next
            Return String.Join(vbCrLf, lines)
        End Function
    End Class

    Public Class TableCell
        Private m_RenderObject As RenderObject
        Friend ReadOnly Table As RenderTable

        Friend Sub New(ByVal table As RenderTable, ByVal row As Integer, ByVal col As Integer)
            Me.Table = table
            Me.Row = row
            Me.Col = col
        End Sub

        Public Property Row As Integer
        Public Property Col As Integer
        Public Property SpanRows As Integer = 1
        Public Property SpanCols As Integer = 1
        Public ReadOnly Property Style As New Style
        Public ReadOnly Property CellStyle As New Style

        Public Property RenderObject As RenderObject
            Get
                Return m_RenderObject
            End Get
            Set(ByVal value As RenderObject)
                m_RenderObject = value
                If value IsNot Nothing Then value.m_TableCell = Me
            End Set
        End Property

        ''' <summary>Setting the text puts a RenderText with that text in the cell.</summary>
        Public Property Text As String
            Get
                Return If(m_RenderObject Is Nothing, "", m_RenderObject.GetText())
            End Get
            Set(ByVal value As String)
                Dim rt As New RenderText(value)
                rt.Style.Parent = Style
                RenderObject = rt
            End Set
        End Property
    End Class

    Public Class TableCellCollection
        Private ReadOnly m_Table As RenderTable

        Friend Sub New(ByVal table As RenderTable)
            m_Table = table
        End Sub

        Default Public ReadOnly Property Item(ByVal row As Integer, ByVal col As Integer) As TableCell
            Get
                Dim cell As TableCell = Nothing
                If Not m_Table.m_Cells.TryGetValue(RenderTable.Key(row, col), cell) Then
                    cell = New TableCell(m_Table, row, col)
                    m_Table.m_Cells(RenderTable.Key(row, col)) = cell
                    m_Table.Rows.EnsureCount(row + 1)
                    m_Table.Cols.EnsureCount(col + 1)
                End If
                Return cell
            End Get
        End Property

        ''' <summary>The cell whose area, spans included, covers the position; Nothing where none does.</summary>
        Public Function FindCell(ByVal row As Integer, ByVal col As Integer) As TableCell
            For Each cell As TableCell In m_Table.m_Cells.Values
                If row >= cell.Row AndAlso row < cell.Row + Math.Max(1, cell.SpanRows) AndAlso col >= cell.Col AndAlso col < cell.Col + Math.Max(1, cell.SpanCols) Then Return cell
            Next
            Return Nothing
        End Function
    End Class

    Public Class TableVector
        Public ReadOnly Property Style As New Style
        Public ReadOnly Property CellStyle As New Style
        Public Property Width As Unit = Unit.Empty
        Public Property Height As Unit = Unit.Empty
        Public Property SizingMode As TableSizingModeEnum
        Public Property SplitBehavior As SplitBehaviorEnum
    End Class

    Public Class TableRow
        Inherits TableVector
    End Class

    Public Class TableCol
        Inherits TableVector
    End Class

    ''' <summary>The rows or the columns of a table: each comes into being when addressed.</summary>
    Public Class TableVectorCollection(Of T As {TableVector, New})
        Private ReadOnly m_Table As RenderTable
        Private ReadOnly m_Rows As Boolean
        Private ReadOnly m_Items As New List(Of T)

        Friend Sub New(ByVal table As RenderTable, ByVal rows As Boolean)
            m_Table = table
            m_Rows = rows
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        Friend Sub EnsureCount(ByVal n As Integer)
            While m_Items.Count < n
                m_Items.Add(New T)
            End While
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                EnsureCount(index + 1)
                Return m_Items(index)
            End Get
        End Property

        ''' <summary>Inserts count empty vectors at index; the cells after it move along.</summary>
        Public Sub Insert(ByVal index As Integer, ByVal count As Integer)
            EnsureCount(index)
            For i As Integer = 1 To count
                m_Items.Insert(index, New T)
            Next
            Dim cells As List(Of TableCell) = m_Table.m_Cells.Values.ToList()
            m_Table.m_Cells.Clear()
            For Each cell As TableCell In cells
                If m_Rows AndAlso cell.Row >= index Then cell.Row += count
                If Not m_Rows AndAlso cell.Col >= index Then cell.Col += count
                m_Table.m_Cells(RenderTable.Key(cell.Row, cell.Col)) = cell
            Next
        End Sub
    End Class

    Public Class TableRowCollection
        Inherits TableVectorCollection(Of TableRow)
        Friend Sub New(ByVal table As RenderTable)
            MyBase.New(table, True)
        End Sub
    End Class

    Public Class TableColCollection
        Inherits TableVectorCollection(Of TableCol)
        Friend Sub New(ByVal table As RenderTable)
            MyBase.New(table, False)
        End Sub
    End Class

    Public Class TableVectorGroup
        Public ReadOnly Property Start As Integer
        Public ReadOnly Property Count As Integer
        Public ReadOnly Property Style As New Style
        Public Property PageHeader As Boolean
        Public Property PageFooter As Boolean
        Public Property SplitBehavior As SplitBehaviorEnum

        Friend Sub New(ByVal start As Integer, ByVal count As Integer)
            Me.Start = start
            Me.Count = count
        End Sub
    End Class

    Public Class TableVectorGroupCollection
        Private ReadOnly m_Groups As New Dictionary(Of Long, TableVectorGroup)

        Default Public ReadOnly Property Item(ByVal start As Integer, ByVal count As Integer) As TableVectorGroup
            Get
                Dim group As TableVectorGroup = Nothing
                If Not m_Groups.TryGetValue(RenderTable.Key(start, count), group) Then
                    group = New TableVectorGroup(start, count)
                    m_Groups(RenderTable.Key(start, count)) = group
                End If
                Return group
            End Get
        End Property

        Friend ReadOnly Property Groups As IEnumerable(Of TableVectorGroup)
            Get
                Return m_Groups.Values
            End Get
        End Property
    End Class

End Namespace
