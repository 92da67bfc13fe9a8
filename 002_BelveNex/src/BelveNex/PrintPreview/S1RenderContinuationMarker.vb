' Draws a continuation arrow in a preview cell: a line runs down near the right edge, turns left,
' and ends at a filled triangle that points left. The color comes from the render object's
' UserData. Every size comes from a quarter of the line height of an 8-point font named in the
' string table, and this value is recomputed into the instance fields on each draw.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports C1.C1Preview

Namespace BelveNex.PrintPreview

Public Class S1RenderContinuationMarker
    Inherits RenderRectangle

    Protected Shared sRowHeight As Decimal = 0D

    Private foldOffset As Integer = 16
    Private sRowHeightInPixels As Integer = 16

    Protected Overrides Sub DrawShape(ByVal g As System.Drawing.Graphics, ByVal drawBoundsPx As System.Drawing.Rectangle, ByVal shapeParams As RenderShapeBase.ShapeParams, ByVal pdp As C1.C1Preview.PageDrawParams)

        Dim rf As RenderFragment = TryCast(shapeParams.Context, RenderFragment)

        Dim ro As RenderObject = rf.Parent.Children(rf.IndexInParent).RenderObject

        Dim foreColor As System.Drawing.Color

        Dim userData As Object = ro.UserData
        ' Without UserData the default Color is used, whose alpha is zero, so nothing visible is
        ' drawn.
        If userData Is Nothing Then
            foreColor = New System.Drawing.Color
        Else
            foreColor = CType(userData, System.Drawing.Color)
        End If

        Dim pn As Pen = New Pen(foreColor, 1.0F)
        Dim f As Font = New Font(ResourceHelpers.StringResources.GetString(275), 8.0F)

        g.DrawString(ResourceHelpers.StringResources.GetString(288), f, Brushes.Black, New PointF(0.0F, 0.0F))
        sRowHeightInPixels = CInt(f.GetHeight(g) / 4)
        foldOffset = sRowHeightInPixels

        ' The right margin of width foldOffset is kept free of the line, so the arrow sits that
        ' far inside the cell.
        Dim drawBounds As Rectangle = New Rectangle(drawBoundsPx.X, drawBoundsPx.Y, drawBoundsPx.Width - foldOffset, drawBoundsPx.Height)

        Dim pntFoldHidePaper As PointF() = New PointF() {New PointF(drawBounds.X + drawBounds.Width, drawBounds.Y + foldOffset), New PointF(drawBounds.X + drawBounds.Width, drawBounds.Y + drawBounds.Height - foldOffset - sRowHeightInPixels), New PointF(drawBounds.X + drawBounds.Width - sRowHeightInPixels * 2, drawBounds.Y + drawBounds.Height - foldOffset - sRowHeightInPixels)}
        g.DrawLines(pn, pntFoldHidePaper)

        ' Example: a font height of 16 gives a unit of 4 and a fold of 4. For bounds 0,0,40,40 the
        ' line goes from (36,4) to (36,32) to (28,32), and the triangle has corners (28,28),
        ' (28,36) and (24,32), so the line ends at the middle of the triangle's back edge.
        Dim pntFold As PointF() = New PointF() {New PointF(drawBounds.X + drawBounds.Width - sRowHeightInPixels * 2, drawBounds.Y + drawBounds.Height - foldOffset - sRowHeightInPixels * 2), New PointF(drawBounds.X + drawBounds.Width - sRowHeightInPixels * 2, drawBounds.Y + drawBounds.Height - foldOffset), New PointF(drawBounds.X + drawBounds.Width - sRowHeightInPixels * 3, drawBounds.Y + drawBounds.Height - foldOffset - sRowHeightInPixels), New PointF(drawBounds.X + drawBounds.Width - sRowHeightInPixels * 2, drawBounds.Y + drawBounds.Height - foldOffset - sRowHeightInPixels * 2)}

        Dim pth As GraphicsPath = New GraphicsPath(Drawing2D.FillMode.Alternate)
        g.DrawPolygon(pn, pntFold)
        pth.AddLines(pntFold)
        pth.CloseFigure()

        Dim fillBrush As System.Drawing.Brush
        fillBrush = New SolidBrush(foreColor)

        g.FillPath(fillBrush, pth)

        g.DrawLines(pn, pntFold)

        pn.Dispose()
        pth.Dispose()

    End Sub

End Class

End Namespace
