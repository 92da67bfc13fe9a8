' Stand-in for ComponentOne's C1Preview library (not available here): documents, page layouts,
' navigation (anchors, outlines, table of contents, index) and the image dictionary.
' Generate counts pages from the explicit page breaks only: there is no layout engine.
Imports System.Collections.ObjectModel
Imports System.Drawing.Printing

Namespace C1.C1Preview

    Public Class LongOperationEventArgs
        Inherits EventArgs
        Public ReadOnly Property Complete As Double
        Public Sub New(ByVal complete As Double)
            Me.Complete = complete
        End Sub
    End Class

    Public Delegate Sub LongOperationEventHandler(ByVal sender As Object, ByVal e As LongOperationEventArgs)

    Public Class C1PageSettings
        Private m_Width As Unit = Unit.Empty
        Private m_Height As Unit = Unit.Empty

        Public Property Landscape As Boolean
        Public Property Color As Boolean = True
        Public Property PaperKind As PaperKind = PaperKind.Letter
        Public Property LeftMargin As Unit = New Unit(1, UnitTypeEnum.Inch)
        Public Property RightMargin As Unit = New Unit(1, UnitTypeEnum.Inch)
        Public Property TopMargin As Unit = New Unit(1, UnitTypeEnum.Inch)
        Public Property BottomMargin As Unit = New Unit(1, UnitTypeEnum.Inch)

        ''' <summary>The paper's width as set, else from PaperKind and Landscape.</summary>
        Public Property Width As Unit
            Get
                If Not m_Width.IsEmpty Then Return m_Width
                Return New Unit(If(Landscape, PaperInches().Height, PaperInches().Width), UnitTypeEnum.Inch)
            End Get
            Set(ByVal value As Unit)
                m_Width = value
            End Set
        End Property

        Public Property Height As Unit
            Get
                If Not m_Height.IsEmpty Then Return m_Height
                Return New Unit(If(Landscape, PaperInches().Width, PaperInches().Height), UnitTypeEnum.Inch)
            End Get
            Set(ByVal value As Unit)
                m_Height = value
            End Set
        End Property

        ''' <summary>Portrait size in inches of the common paper kinds (Letter for the rest).</summary>
        Private Function PaperInches() As SizeF
            Select Case PaperKind
                Case PaperKind.A3 : Return New SizeF(11.69F, 16.54F)
                Case PaperKind.A4 : Return New SizeF(8.27F, 11.69F)
                Case PaperKind.A5 : Return New SizeF(5.83F, 8.27F)
                Case PaperKind.B5 : Return New SizeF(6.93F, 9.84F)
                Case PaperKind.Legal : Return New SizeF(8.5F, 14.0F)
                Case PaperKind.Executive : Return New SizeF(7.25F, 10.5F)
                Case PaperKind.Tabloid : Return New SizeF(11.0F, 17.0F)
                Case Else : Return New SizeF(8.5F, 11.0F)
            End Select
        End Function

        Public Function Clone() As C1PageSettings
            Return CType(MemberwiseClone(), C1PageSettings)
        End Function
    End Class

    ''' <summary>A list whose Add gives back the index of the item added.</summary>
    Public Class IndexedCollection(Of T)
        Inherits Collection(Of T)
        Public Overloads Function Add(ByVal item As T) As Integer
            MyBase.Add(item)
            Return Count - 1
        End Function
    End Class

    Public Class PageColumnDefs
        Inherits Collection(Of Object)
        Public Overloads Function Add() As Object
            Dim column As New Object
            MyBase.Add(column)
            Return column
        End Function
    End Class

    Public Class PageLayout
        Public Property PageSettings As New C1PageSettings
        Public Property PageHeader As RenderObject
        Public Property PageFooter As RenderObject
        Public Property Watermark As RenderObject
        Public Property Overlay As RenderObject
        Public ReadOnly Property Columns As New PageColumnDefs

        Public Function Clone() As Object
            Dim copy As PageLayout = CType(MemberwiseClone(), PageLayout)
            copy.PageSettings = PageSettings.Clone()
            Return copy
        End Function
    End Class

    Public Class PageLayouts
        Public ReadOnly Property [Default] As New PageLayout
        Public Property PrintHeaderOnFirstPage As Boolean = True
        Public Property PrintFooterOnFirstPage As Boolean = True
    End Class

    Public Class LayoutChangeBase
        Public Property PageLayout As PageLayout
        Public Sub New(ByVal pl As PageLayout)
            PageLayout = pl
        End Sub
    End Class

    Public Class LayoutChangeNewPage
        Inherits LayoutChangeBase
        Public Property Nested As Boolean
        Public Property Hide As Boolean
        Public Sub New(ByVal pl As PageLayout)
            MyBase.New(pl)
        End Sub
    End Class

    Public Class C1Anchor
        Public ReadOnly Property Name As String
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class C1AnchorCollection
        Inherits IndexedCollection(Of C1Anchor)
    End Class

    Public MustInherit Class C1LinkTarget
    End Class

    Public Class C1LinkTargetAnchor
        Inherits C1LinkTarget
        Public ReadOnly Property AnchorName As String
        Public Sub New(ByVal anchorName As String)
            Me.AnchorName = anchorName
        End Sub
    End Class

    Public Class C1Hyperlink
        Public ReadOnly Property LinkTarget As C1LinkTarget
        Public Sub New(ByVal target As C1LinkTarget)
            LinkTarget = target
        End Sub
    End Class

    Public Class OutlineNode
        Public ReadOnly Property Caption As String
        Public ReadOnly Property LinkTarget As C1LinkTarget
        Public ReadOnly Property Children As New OutlineNodeCollection
        ''' <summary>The render object that the node's anchor names, once the document is generated.</summary>
        Public Property Location As Object

        Public Sub New(ByVal caption As String, ByVal target As C1LinkTarget)
            Me.Caption = caption
            LinkTarget = target
        End Sub
    End Class

    Public Class OutlineNodeCollection
        Inherits IndexedCollection(Of OutlineNode)
    End Class

    Public Class RenderTocItem
        Public ReadOnly Property Text As String
        Public ReadOnly Property Hyperlink As C1Hyperlink
        Public ReadOnly Property Level As Integer
        Friend Sub New(ByVal text As String, ByVal link As C1Hyperlink, ByVal level As Integer)
            Me.Text = text
            Hyperlink = link
            Me.Level = level
        End Sub
    End Class

    Public Class RenderToc
        Inherits RenderObject
        Private ReadOnly m_Items As New List(Of RenderTocItem)
        Public Property LevelSpacing As Unit

        Public Function AddItem(ByVal text As String, ByVal link As C1Hyperlink, ByVal level As Integer) As RenderTocItem
            Dim item As New RenderTocItem(text, link, level)
            m_Items.Add(item)
            Return item
        End Function

        Friend Overrides Function GetText() As String
            Return String.Join(vbCrLf, m_Items.Select(Function(i) New String(" "c, 2 * Math.Max(0, i.Level - 1)) & i.Text))
        End Function
    End Class

    Public Class IndexEntryOccurrence
        Public ReadOnly Property Target As C1LinkTargetAnchor
        Public Sub New(ByVal target As C1LinkTargetAnchor)
            Me.Target = target
        End Sub
    End Class

    Public Class IndexEntryOccurrenceCollection
        Inherits IndexedCollection(Of IndexEntryOccurrence)
    End Class

    Public Class IndexEntry
        Public ReadOnly Property Text As String
        Public ReadOnly Property Occurrences As New IndexEntryOccurrenceCollection
        Public Sub New(ByVal text As String)
            Me.Text = text
        End Sub
        Public ReadOnly Property HasOccurrences As Boolean
            Get
                Return Occurrences.Count > 0
            End Get
        End Property
    End Class

    Public Class IndexEntryCollection
        Inherits IndexedCollection(Of IndexEntry)
    End Class

    ''' <summary>An alphabetical index: its entries, sorted, one line each.</summary>
    Public Class RenderIndex
        Inherits RenderObject
        Public ReadOnly Property Entries As New IndexEntryCollection
        Public ReadOnly Property HeadingStyle As New Style
        Public ReadOnly Property EntryStyles As New StyleCollection(Style)
        Public Property FillChar As Char = "."c
        Public Property PageNumbersAtRight As Boolean
        Public Property RunIn As Boolean

        Public Sub New()
            EntryStyles.Add()
        End Sub

        Friend Overrides Function GetText() As String
            Return String.Join(vbCrLf, Entries.Select(Function(e) e.Text).OrderBy(Function(t) t, StringComparer.CurrentCultureIgnoreCase))
        End Function
    End Class

    Public MustInherit Class DictionaryItem
        Public ReadOnly Property Name As String
        Protected Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class DictionaryImage
        Inherits DictionaryItem
        Public ReadOnly Property Image As Image
        Public Sub New(ByVal name As String, ByVal image As Image)
            MyBase.New(name)
            Me.Image = image
        End Sub
    End Class

    Public Class Dictionary
        Private ReadOnly m_Items As New List(Of DictionaryItem)

        Public Function Add(ByVal item As DictionaryItem) As Integer
            m_Items.Add(item)
            Return m_Items.Count - 1
        End Function

        Public Function IndexOfName(ByVal key As String) As Integer
            Return m_Items.FindIndex(Function(i) String.Equals(i.Name, key, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>A piece of a render object on one page, made by Generate.</summary>
    Public Class RenderFragment
        Friend m_Children As New RenderFragmentCollection

        Friend Sub New(ByVal ro As RenderObject, ByVal parent As RenderFragment, ByVal pageIndex As Integer, ByVal bounds As RectangleD)
            RenderObject = ro
            Me.Parent = parent
            Me.PageIndex = pageIndex
            Me.Bounds = bounds
            If parent IsNot Nothing Then
                IndexInParent = parent.m_Children.Count
                parent.m_Children.Add(Me)
            End If
            ro.m_Fragments.Add(Me)
        End Sub

        Public ReadOnly Property RenderObject As RenderObject
        Public ReadOnly Property Parent As RenderFragment
        Public ReadOnly Property PageIndex As Integer
        Public ReadOnly Property Bounds As RectangleD
        Public ReadOnly Property IndexInParent As Integer

        Public ReadOnly Property Children As RenderFragmentCollection
            Get
                Return m_Children
            End Get
        End Property

        Public ReadOnly Property Document As C1PrintDocument
            Get
                Return RenderObject.Document
            End Get
        End Property
    End Class

    Public Class RenderTableFragment
        Inherits RenderFragment

        Friend Sub New(ByVal table As RenderTable, ByVal parent As RenderFragment, ByVal pageIndex As Integer, ByVal bounds As RectangleD)
            MyBase.New(table, parent, pageIndex, bounds)
            RowCount = table.Rows.Count
            TopHeaderRowCount = table.RowGroups.Groups.Where(Function(g) g.PageHeader).Sum(Function(g) g.Count)
            BottomFooterRowCount = table.RowGroups.Groups.Where(Function(g) g.PageFooter).Sum(Function(g) g.Count)
        End Sub

        Public ReadOnly Property RowCount As Integer
        Public ReadOnly Property TopHeaderRowCount As Integer
        Public ReadOnly Property BottomFooterRowCount As Integer
        Public ReadOnly Property IndexInRenderObject As Integer

        Public Shadows ReadOnly Property RenderObject As RenderTable
            Get
                Return CType(MyBase.RenderObject, RenderTable)
            End Get
        End Property
    End Class

    Public Class RenderFragmentCollection
        Inherits Collection(Of RenderFragment)
    End Class

End Namespace
