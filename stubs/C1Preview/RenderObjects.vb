' Stand-in for ComponentOne's C1Preview library (not available here): the tree of render objects.
' It keeps what the code sets; text is measured with System.Drawing; there is no layout engine.
Imports System.Collections.ObjectModel

Namespace C1.C1Preview

    Public Class RenderObject
        Private ReadOnly m_Children As RenderObjectCollection
        Friend m_Parent As RenderObject
        Friend m_Document As C1PrintDocument
        Friend m_TableCell As TableCell
        Friend ReadOnly m_Fragments As New RenderFragmentCollection

        Public Sub New()
            m_Children = New RenderObjectCollection(Me)
        End Sub

        Public ReadOnly Property Style As New Style
        Public ReadOnly Property Anchors As New C1AnchorCollection
        Public Property BreakBefore As BreakEnum
        Public Property LayoutChangeBefore As LayoutChangeBase
        Public Property Width As Unit = Unit.Empty
        Public Property Height As Unit = Unit.Empty
        Public Property X As Unit = Unit.Empty
        Public Property Y As Unit = Unit.Empty
        Public Property ObjectResolvedScript As String
        Public Property SplitVertBehavior As SplitBehaviorEnum
        Public Property UserData As Object

        Public ReadOnly Property Children As RenderObjectCollection
            Get
                Return m_Children
            End Get
        End Property

        Public ReadOnly Property Parent As RenderObject
            Get
                Return m_Parent
            End Get
        End Property

        Public ReadOnly Property TableCell As TableCell
            Get
                Return m_TableCell
            End Get
        End Property

        ''' <summary>The document that holds this object, found through its parents.</summary>
        Public ReadOnly Property Document As C1PrintDocument
            Get
                Dim ro As RenderObject = Me
                While ro IsNot Nothing
                    If ro.m_Document IsNot Nothing Then Return ro.m_Document
                    If ro.m_Parent Is Nothing AndAlso ro.m_TableCell IsNot Nothing Then
                        ro = ro.m_TableCell.Table
                    Else
                        ro = ro.m_Parent
                    End If
                End While
                Return Nothing
            End Get
        End Property

        ''' <summary>The pieces of this object on the pages, made by Generate.</summary>
        Public ReadOnly Property Fragments As RenderFragmentCollection
            Get
                Return m_Fragments
            End Get
        End Property

        ''' <summary>The plain text of this object, children included, one line a row.</summary>
        Friend Overridable Function GetText() As String
            Dim parts As New List(Of String)
            For Each child As RenderObject In m_Children
                Dim t As String = child.GetText()
                If t.Length > 0 Then parts.Add(t)
            Next
            Return String.Join(vbCrLf, parts)
        End Function

        ''' <summary>Measures the object's text with its style's font on the screen, in the unit of the width given (else the document's resolved unit, else twips).</summary>
        Public Function CalcSize(ByVal width As Unit, ByVal height As Unit) As SizeD
            Dim unitType As UnitTypeEnum = UnitTypeEnum.Twip
            If Document IsNot Nothing Then unitType = Document.ResolvedUnit
            If Not width.IsEmpty AndAlso width.Units <> UnitTypeEnum.Document Then unitType = width.Units
            Dim text As String = GetText()
            Using bmp As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(bmp), f As Font = Style.Font
                Dim maxWidth As Single = 0
                If Not width.IsEmpty AndAlso Style.WordWrap Then maxWidth = CSng(width.ConvertUnit(UnitTypeEnum.Pixel) * g.DpiX / 96)
                Dim sz As SizeF = If(maxWidth > 0, g.MeasureString(text, f, CInt(maxWidth), StringFormat.GenericTypographic), g.MeasureString(text, f, New PointF(0, 0), StringFormat.GenericTypographic))
                Dim toUnit As Double = (1 / g.DpiX) / Unit.InchesPer(unitType)
                Return New SizeD(sz.Width * toUnit, sz.Height * (1 / g.DpiY) / Unit.InchesPer(unitType))
            End Using
        End Function
    End Class

    Public Class RenderObjectCollection
        Inherits IndexedCollection(Of RenderObject)
        Private ReadOnly m_Owner As RenderObject

        Friend Sub New(ByVal owner As RenderObject)
            m_Owner = owner
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As RenderObject)
            item.m_Parent = m_Owner
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            Me(index).m_Parent = Nothing
            MyBase.RemoveItem(index)
        End Sub
    End Class

    Public Class RenderArea
        Inherits RenderObject
    End Class

    Public Class RenderEmpty
        Inherits RenderObject
    End Class

    Public Class RenderText
        Inherits RenderObject

        Public Property Text As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal text As String)
            Me.Text = text
        End Sub

        Public Sub New(ByVal text As String, ByVal style As Style)
            Me.Text = text
            Me.Style.Parent = style
        End Sub

        Friend Overrides Function GetText() As String
            Return If(Text, "")
        End Function
    End Class

    Public Class ParagraphObject
        Public ReadOnly Property Style As New Style
        Friend Overridable Function GetText() As String
            Return ""
        End Function
    End Class

    Public Class ParagraphText
        Inherits ParagraphObject

        Public Property Text As String

        Public Sub New(ByVal text As String)
            Me.Text = text
        End Sub

        Public Sub New(ByVal text As String, ByVal style As Style)
            Me.Text = text
            Me.Style.Parent = style
        End Sub

        Friend Overrides Function GetText() As String
            Return If(Text, "")
        End Function
    End Class

    Public Class ParagraphObjectCollection
        Inherits IndexedCollection(Of ParagraphObject)
    End Class

    Public Class RenderParagraph
        Inherits RenderObject

        Public ReadOnly Property Content As New ParagraphObjectCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal style As Style)
            Me.Style.Parent = style
        End Sub

        ''' <summary>The paragraph's text; setting it replaces the content with that text.</summary>
        Public Property Text As String
            Get
                Return GetText()
            End Get
            Set(ByVal value As String)
                Content.Clear()
                Content.Add(New ParagraphText(value))
            End Set
        End Property

        Friend Overrides Function GetText() As String
            Return String.Concat(Content.Select(Function(p) p.GetText()))
        End Function
    End Class

    Public Class RenderImage
        Inherits RenderObject
        Public Property Image As Image
        Public Property ImageName As String
    End Class

    Public Class RenderRichText
        Inherits RenderObject
        Public Property Rtf As String

        Public Sub New(ByVal rtf As String)
            Me.Rtf = rtf
        End Sub

        Friend Overrides Function GetText() As String
            Using box As New RichTextBox
                Try
                    box.Rtf = Rtf
                    Return box.Text
                Catch ex As ArgumentException
                    Return If(Rtf, "")
                End Try
            End Using
        End Function
    End Class

    Public Class PageDrawParams
    End Class

    ''' <summary>A shape that its subclass draws in DrawShape, given pixel bounds.</summary>
    Public Class RenderShapeBase
        Inherits RenderObject

        Public Class ShapeParams
            Public ReadOnly Property Context As Object
            Public Sub New(ByVal context As Object)
                Me.Context = context
            End Sub
        End Class

        Protected Overridable Sub DrawShape(ByVal g As Graphics, ByVal drawBoundsPx As Rectangle, ByVal shapeParams As ShapeParams, ByVal pdp As PageDrawParams)
        End Sub

        ''' <summary>Draws the shape of the given fragment. Nothing calls it: the stand-in's preview pane and
        ''' Print draw each page's text only, not its shapes.</summary>
        Friend Sub Draw(ByVal g As Graphics, ByVal bounds As Rectangle, ByVal fragment As RenderFragment)
            DrawShape(g, bounds, New ShapeParams(fragment), New PageDrawParams)
        End Sub
    End Class

    ''' <summary>
    ''' Nothing is drawn in this stub, because the DrawShape it inherits has an empty body; in
    ''' C1Preview a RenderRectangle renders a rectangle with its style's line and fill.
    ''' </summary>
    Public Class RenderRectangle
        Inherits RenderShapeBase
    End Class

    Public Class PolygonProps
        Public Property Points As UnitPoint()
        Public Property Closed As Boolean
    End Class

    ''' <summary>
    ''' This stub keeps the points but draws nothing, because the DrawShape it inherits is empty;
    ''' C1Preview's RenderPolygon renders the lines through its points.
    ''' </summary>
    Public Class RenderPolygon
        Inherits RenderShapeBase

        Public ReadOnly Property Line As New PolygonProps

        Public Function Clone() As RenderPolygon
            Dim copy As New RenderPolygon
            copy.Line.Points = If(Line.Points Is Nothing, Nothing, CType(Line.Points.Clone(), UnitPoint()))
            copy.Line.Closed = Line.Closed
            copy.Style.Parent = Style
            copy.UserData = UserData
            Return copy
        End Function
    End Class

End Namespace
