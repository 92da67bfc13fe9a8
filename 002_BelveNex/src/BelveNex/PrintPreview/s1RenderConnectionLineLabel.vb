' Draws a one-character label in a preview table cell beside a connection line that continues past
' the end of the current page fragment. DrawShape finds the last data row of the fragment, then
' looks upward in the same column for a connection-line cell. It draws only when that line reaches
' far enough beyond the fragment. A shared flag is set by any cell in column 3 or later and
' cleared whenever a check fails, and it decides whether cells in lower columns draw.
Imports System.Drawing
Imports C1.C1Preview

Namespace BelveNex.PrintPreview

Public Class s1RenderConnectionLineLabel
    Inherits RenderRectangle

    Protected Shared s_DrawStringFormat As StringFormat
    Shared Sub New()
        s_DrawStringFormat = New StringFormat(StringFormat.GenericTypographic)
        s_DrawStringFormat.Alignment = StringAlignment.Far
        s_DrawStringFormat.LineAlignment = StringAlignment.Center
    End Sub

    ''' <summary>
    ''' Returns the zero-based source row of the last data row in fragments 0 through the given
    ''' index. Each fragment counts its rows minus footers and, after the first, minus repeated
    ''' headers. For example, 10 rows and then 8 rows with one repeated header give 16, and an index
    ''' of -1 returns -1.
    ''' </summary>
    Protected Function GetTableFragmentEndRow(ByVal renderTable As RenderTable, ByVal indexInRenderObject As Integer) As Integer
        Dim endRow As Integer = 0
        For index As Integer = 0 To indexInRenderObject
            Dim fragment As RenderTableFragment = CType(renderTable.Fragments(index), RenderTableFragment)
            endRow += fragment.RowCount - fragment.BottomFooterRowCount
            If index > 0 Then endRow -= fragment.TopHeaderRowCount
        Next
        Return endRow - 1
    End Function

    Protected Overrides Sub DrawShape(ByVal g As System.Drawing.Graphics, ByVal drawBoundsPx As System.Drawing.Rectangle, ByVal shapeParams As RenderShapeBase.ShapeParams, ByVal pdp As C1.C1Preview.PageDrawParams)

        If TableCell Is Nothing Then Return

        Dim rf As RenderFragment = TryCast(shapeParams.Context, RenderFragment)
        Dim rtf As RenderTableFragment = TryCast(rf.Parent, RenderTableFragment)

        If rtf Is Nothing Then Return

        If TableCell.Col >= 3 Then
            BasPrintPreviewMain._drawConnectionLabels = True
        End If

        If BasPrintPreviewMain._drawConnectionLabels = True Then

            Dim endRow As Integer
            ' A cell in row 0 is measured against the end of the previous fragment.
            If TableCell.Row = 0 Then
                endRow = GetTableFragmentEndRow(rtf.RenderObject, rtf.IndexInRenderObject - 1)
            Else
                endRow = GetTableFragmentEndRow(rtf.RenderObject, rtf.IndexInRenderObject)
            End If
            Dim tc As C1.C1Preview.TableCell = Nothing
            For lookupRow As Integer = endRow + 2 To 0 Step -1
                tc = rtf.RenderObject.Cells.FindCell(lookupRow, TableCell.Col)
                If tc IsNot Nothing Then
                    Exit For
                End If
            Next

            If tc Is Nothing Then
                BasPrintPreviewMain._drawConnectionLabels = False
                Return
            End If

            If Not TypeOf tc.RenderObject Is S1RenderConnectionLine Then
                BasPrintPreviewMain._drawConnectionLabels = False
                Return
            End If

            ' The line's last row is tc.Row + SpanRows - 1, so it must reach at least two rows
            ' past endRow. With endRow 16 and Row 10, a SpanRows of 9 draws the label and a
            ' SpanRows of 8 does not.
            If tc.Row + tc.SpanRows - 2 <= endRow Then
                BasPrintPreviewMain._drawConnectionLabels = False
                Return
            End If

            drawBoundsPx.Width -= 16

            Dim renderColumn As Integer = TableCell.Col
            ' The label character is chosen by column index from a string-table entry.
            Dim charBase As String = ResourceHelpers.StringResources.GetString(294).Substring(renderColumn, 1)

            Dim labelFont As Font = Style.Font
            Dim foreColor As Color = Style.TextColor

            Using sbrush As New SolidBrush(foreColor)
                g.DrawString(charBase, labelFont, sbrush, drawBoundsPx, s_DrawStringFormat)
            End Using

        End If

    End Sub

End Class

End Namespace
