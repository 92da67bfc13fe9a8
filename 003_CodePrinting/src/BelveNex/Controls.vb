Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace BelveNex.Controls

''' <summary>
''' A node of a tri-state tree: checking a node checks its children, and a parent whose children
''' disagree is indeterminate. A node not yet filled holds one dummy child, which the tree's owner
''' removes before filling it.
''' </summary>
Public Class TreeNode
    Implements INotifyPropertyChanged

    Public Enum CheckBoxState
        Unchecked
        Checked
        Indeterminate
    End Enum

    Public Class NodeCollection
        Inherits ObservableCollection(Of TreeNode)
        Private ReadOnly m_Owner As TreeNode

        Friend Sub New(ByVal owner As TreeNode)
            m_Owner = owner
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TreeNode)
            item.m_Parent = m_Owner
            MyBase.InsertItem(index, item)
        End Sub
    End Class

    Private m_Parent As TreeNode
    Private m_IsChecked As Boolean? = False
    Private m_IsSelected As Boolean
    Private m_IsExpanded As Boolean
    Private m_IsRendered As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(ByVal text As String, Optional ByVal tag As Object = Nothing)
        Me.Text = text
        Me.Tag = tag
        Children = New NodeCollection(Me)
    End Sub

    ''' <summary>The placeholder child of a node whose children are not read yet.</summary>
    Public Shared Function CreateDummy() As TreeNode
        Return New TreeNode("") With {.IsDummy = True}
    End Function

    Public Property Text As String
    Public Property Tag As Object
    Public Property IsDummy As Boolean
    Public ReadOnly Property Children As NodeCollection

    Public ReadOnly Property Parent As TreeNode
        Get
            Return m_Parent
        End Get
    End Property

    ''' <summary>The depth below the tree's top node, which is at level 0.</summary>
    Public ReadOnly Property Level As Integer
        Get
            Return If(m_Parent Is Nothing, 0, m_Parent.Level + 1)
        End Get
    End Property

    ''' <summary>The texts from the top node down to this node, joined by backslashes.</summary>
    Public ReadOnly Property FullPath As String
        Get
            If m_Parent Is Nothing Then Return Text
            Return m_Parent.FullPath & "\" & Text
        End Get
    End Property

    Public ReadOnly Property hasChildren As Boolean
        Get
            Return Children.Count > 0
        End Get
    End Property

    Public ReadOnly Property FirstChildNode As TreeNode
        Get
            Return If(Children.Count > 0, Children(0), Nothing)
        End Get
    End Property

    ''' <summary>True when the node's children are read: it has some and the first is no dummy.</summary>
    Public ReadOnly Property isPopulated As Boolean
        Get
            Return Children.Count > 0 AndAlso Not Children(0).IsDummy
        End Get
    End Property

    Public Property IsSelected As Boolean
        Get
            Return m_IsSelected
        End Get
        Set(ByVal value As Boolean)
            m_IsSelected = value
            OnPropertyChanged("IsSelected")
        End Set
    End Property

    Public Property IsExpanded As Boolean
        Get
            Return m_IsExpanded
        End Get
        Set(ByVal value As Boolean)
            m_IsExpanded = value
            OnPropertyChanged("IsExpanded")
        End Set
    End Property

    ''' <summary>The node has been printed; the tree shows it so.</summary>
    Public Property IsRendered As Boolean
        Get
            Return m_IsRendered
        End Get
        Set(ByVal value As Boolean)
            m_IsRendered = value
            OnPropertyChanged("IsRendered")
        End Set
    End Property

    Public Property IsChecked As Boolean?
        Get
            Return m_IsChecked
        End Get
        Set(ByVal value As Boolean?)
            SetIsChecked(value, True, True)
        End Set
    End Property

    Public ReadOnly Property CheckState As CheckBoxState
        Get
            If Not m_IsChecked.HasValue Then Return CheckBoxState.Indeterminate
            Return If(m_IsChecked.Value, CheckBoxState.Checked, CheckBoxState.Unchecked)
        End Get
    End Property

    ''' <summary>Sets the check, passing it down to the children and up to the parents as asked.</summary>
    Public Sub SetIsChecked(ByVal value As Boolean?, ByVal updateChildren As Boolean, ByVal updateParent As Boolean)
        m_IsChecked = value
        If updateChildren AndAlso value.HasValue Then
            For Each child As TreeNode In Children
                child.SetIsChecked(value, True, False)
            Next
        End If
        If updateParent AndAlso m_Parent IsNot Nothing Then m_Parent.VerifyCheckState()
        OnPropertyChanged("IsChecked")
    End Sub

    Private Sub VerifyCheckState()
        Dim state As Boolean? = Nothing
        For i As Integer = 0 To Children.Count - 1
            Dim current As Boolean? = Children(i).m_IsChecked
            If i = 0 Then
                state = current
            ElseIf Not Nullable.Equals(state, current) Then
                state = Nothing
                Exit For
            End If
        Next
        SetIsChecked(state, False, True)
    End Sub

    ''' <summary>Expands every node above this one, so that it can be seen.</summary>
    Public Sub ExpandParents()
        Dim node As TreeNode = m_Parent
        While node IsNot Nothing
            node.IsExpanded = True
            node = node.m_Parent
        End While
    End Sub

    ''' <summary>A copy of the node and, when deep, of all its descendants.</summary>
    Public Function Clone(ByVal deep As Boolean) As TreeNode
        Dim copy As New TreeNode(Text, Tag) With {.IsDummy = IsDummy, .m_IsChecked = m_IsChecked, .m_IsRendered = m_IsRendered}
        If deep Then
            For Each child As TreeNode In Children
                copy.Children.Add(child.Clone(True))
            Next
        End If
        Return copy
    End Function

    Protected Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
End Class

''' <summary>
''' A WPF tree of check boxes over TreeNode items. Its top node is RootNode, whose text and tag
''' the tree's owner sets; Nodes are the top node's children. A node's IsExpanded and IsSelected
''' are those of its item.
''' </summary>
Public Class wpfTreeview
    Inherits TreeView

    Public Sub New()
        RootNode = New TreeNode("")
        Dim check As New FrameworkElementFactory(GetType(CheckBox))
        check.SetBinding(CheckBox.IsCheckedProperty, New Binding("IsChecked"))
        check.SetBinding(CheckBox.ContentProperty, New Binding("Text"))
        Dim container As New Style(GetType(TreeViewItem))
        container.Setters.Add(New Setter(TreeViewItem.IsExpandedProperty, New Binding("IsExpanded") With {.Mode = BindingMode.TwoWay}))
        container.Setters.Add(New Setter(TreeViewItem.IsSelectedProperty, New Binding("IsSelected") With {.Mode = BindingMode.TwoWay}))
        ItemContainerStyle = container
        ItemTemplate = New HierarchicalDataTemplate(GetType(TreeNode)) With {.ItemsSource = New Binding("Children"), .VisualTree = check, .ItemContainerStyle = container}
        ItemsSource = New TreeNode() {RootNode}
    End Sub

    Public ReadOnly Property RootNode As TreeNode

    Public ReadOnly Property Nodes As TreeNode.NodeCollection
        Get
            Return RootNode.Children
        End Get
    End Property

    Public Sub UnCheckAllNodes()
        RootNode.SetIsChecked(False, True, False)
    End Sub

    ''' <summary>Replaces the target's children with copies of the source's (and their descendants when deep).</summary>
    Public Sub CloneNode(ByVal source As TreeNode, ByVal target As TreeNode, ByVal deep As Boolean)
        If source Is Nothing OrElse target Is Nothing Then Return
        target.Children.Clear()
        For Each child As TreeNode In source.Children
            target.Children.Add(child.Clone(deep))
        Next
    End Sub
End Class

End Namespace
