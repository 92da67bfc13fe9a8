' Draws a rounded bracket for a connection line in a preview table cell. DrawShape takes the pen
' width and color from the cell's render object UserData. It sizes the curve from half the line
' height of an 8-point font named in the string table, then strokes a top arc, a vertical line and
' a bottom arc along the cell's right edge.
Imports System.Drawing
Imports C1.C1Preview

Namespace BelveNex.PrintPreview

Public Class S1RenderConnectionLine
    Inherits RenderRectangle

    Protected Overrides Sub DrawShape(ByVal g As System.Drawing.Graphics, ByVal drawBoundsPx As System.Drawing.Rectangle, ByVal shapeParams As RenderShapeBase.ShapeParams, ByVal pdp As C1.C1Preview.PageDrawParams)

        Dim rf As RenderFragment = TryCast(shapeParams.Context, RenderFragment)

        Dim foreColor As System.Drawing.Color

        Dim ro As RenderObject = rf.Parent.Children(rf.IndexInParent).RenderObject

        ' UserData must be text of the form width, space, color. For example, "2 Red" gives a
        ' 2-pixel pen through FromName. Color text that contains a comma is split into numbers:
        ' three parts map to R, G and B, and any other count uses parts 1 to 3.
        Dim colors() As String = ro.UserData.ToString().Split(New Char() {" "c})
        Dim colors2 As String = colors(1)
        Dim pixels As Object = colors(0)
        If (colors2.IndexOf(","c) >= 0) Then
            'Color is RGB
            Dim colors3() As String = Split(colors2, ResourceHelpers.StringResources.GetString(291))
            If (UBound(colors3) = 2) Then
                foreColor = System.Drawing.Color.FromArgb(CType(colors3(0), Byte), CType(colors3(1), Byte), CType(colors3(2), Byte))
            Else
                foreColor = System.Drawing.Color.FromArgb(CType(colors3(1), Byte), CType(colors3(2), Byte), CType(colors3(3), Byte))
            End If
        Else
            foreColor = System.Drawing.Color.FromName(colors2)
        End If

        Dim f As Font = New Font(ResourceHelpers.StringResources.GetString(275), 8.0F)

        g.DrawString(ResourceHelpers.StringResources.GetString(288), f, Brushes.Transparent, New PointF(0.0F, 0.0F))
        Dim sRowHeight As Single = f.GetHeight(g) / 2

        Dim newBoundsPx As Rectangle = New Rectangle(CInt(drawBoundsPx.Right - sRowHeight), drawBoundsPx.Top, CInt(sRowHeight), drawBoundsPx.Height)

        Dim pn As Pen = New Pen(foreColor, Single.Parse(CStr(pixels)))
        ' With a font height of 16 the strip is 8 wide. For Right 100, Top 0 and Height 60, the
        ' curve runs from (100,0) to (92,8), straight down to (92,52), then round to (100,60).
        g.DrawArc(pn, newBoundsPx.Left, newBoundsPx.Top, newBoundsPx.Width * 2, newBoundsPx.Width * 2, -90, -90)
        g.DrawLine(pn, newBoundsPx.Left, newBoundsPx.Top + newBoundsPx.Width, newBoundsPx.Left, newBoundsPx.Bottom - newBoundsPx.Width)
        g.DrawArc(pn, newBoundsPx.Left, newBoundsPx.Bottom - newBoundsPx.Width * 2, newBoundsPx.Width * 2, newBoundsPx.Width * 2, -180, -90)

    End Sub

End Class

End Namespace
