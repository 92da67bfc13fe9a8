' Builds a hyperlinked table of contents and a matching document outline from a tree whose nodes
' carry PrintRequest objects in their Tag. RenderTableOfContents sets up the page header, twip
' units and a RenderToc styled from the summary font. It then walks the tree from the root through
' AddTocNode. Nodes without an anchor borrow one from a descendant via FindAnchorNode. Because
' each anchored child attaches its outline under the Outline its parent stored, parents must be
' handled before their children. The debug and paragraph helpers walk the same tree recursively.
Imports System.Text
Imports CodePrinting.PrintHelpers
Imports C1.C1Preview
Imports BelveNex.PrintPreview
Imports C1.C1Report
Imports BelveNex.Controls

Namespace CodePrinting
Class TocBuilder
    ''' <summary>
    ''' A twip is 1/1440 inch, so 720 twips is half an inch.
    ''' </summary>
    Const LevelIndent = 720.0

    ''' <summary>
    ''' Passed to the logger as the class part of the context.
    ''' </summary>
    Private className As String = EmbeddedStringTable.GetString(20985)

    ''' <summary>
    ''' These three fields are assigned by RenderTableOfContents, and AddTocNode reads tocRender, so
    ''' RenderTableOfContents must run first.
    ''' </summary>
    Private printDocument As S1PrintDocument
    Private tocRender As RenderToc
    Private treeView As wpfTreeview


    ''' <summary>
    ''' This is a pre-order recursion, so a node stores its Outline before its children run, and
    ''' those children attach their outlines under it. nodeTree and isChecked are passed down
    ''' unchanged.
    ''' </summary>
    Private Sub AddTocNode(ByVal multiDocument As S1MultiDocument, ByRef nodeTree As wpfTreeview, _
        ByVal node As TreeNode, ByVal isChecked As Boolean?)


        Dim errorContext As String = ""
        Try
            PrintHelpers.Log.SetContext(className, EmbeddedStringTable.GetString(20818), "")

            Dim caption As New StringBuilder

            Dim parentNode As TreeNode = Nothing

            Dim parentOutline As OutlineNode = Nothing


            ' For the root node, parentOutline stays Nothing.
            Dim parentRequest As New PrintRequest

            Dim request = DirectCast(node.Tag, PrintRequest)
            parentNode = node.Parent
            If parentNode IsNot Nothing Then
                parentRequest = DirectCast(parentNode.Tag, PrintRequest)
                parentOutline = parentRequest.Outline
            End If

            ' The borrowed anchor is written into this request, so its TOC link and outline point
            ' at the first anchored descendant.
            If request.Anchor Is Nothing Then
                Dim anchorNode = FindAnchorNode(node)
                If anchorNode IsNot Nothing Then
                    Dim anchorRequest = DirectCast(anchorNode.Tag, PrintRequest)
                    request.Anchor = anchorRequest.Anchor
                End If
            End If


            If request.Anchor IsNot Nothing Then

                caption.Append(request.Caption)
                Select Case request.Kind
                    Case PrintHelpers.ItemLevel.LevelOne
                        ' A level-one node without children gets no TOC entry, and its Outline is
                        ' left unset.
                        If node.FirstChildNode IsNot Nothing Then
                            If request.Anchor IsNot Nothing Then

                                tocRender.AddItem(caption.ToString(), _
                                   New C1Hyperlink(New C1LinkTargetAnchor(request.Anchor.Name)), node.Level + 1)

                                Dim rootOutline As New OutlineNode(caption.ToString(), New C1LinkTargetAnchor(request.Anchor.Name))
                                ' Add returns the new index, and reading that index back stores
                                ' the collection's entry on the request.
                                request.Outline = multiDocument.Outlines(multiDocument.Outlines.Add(rootOutline))
                                node.Tag = request


                            End If
                        End If
                    ' parentOutline must already have been set by the parent's pass. Otherwise the
                    ' call below throws, the handler reports it, and this node's descendants are
                    ' not visited.
                    Case PrintHelpers.ItemLevel.LevelTwo, PrintHelpers.ItemLevel.LevelThree, PrintHelpers.ItemLevel.LevelFive

                        ' The tree depth plus one becomes the TOC level, so a node at Level 2 is
                        ' listed at level 3.
                        Dim tocItem As RenderTocItem = tocRender.AddItem(caption.ToString(), New C1Hyperlink(New C1LinkTargetAnchor(request.Anchor.Name)), node.Level + 1)

                        Dim childOutline As New OutlineNode(caption.ToString(), New C1LinkTargetAnchor(request.Anchor.Name))

                        Dim outlineIndex = parentOutline.Children.Add(childOutline)
                        request.Outline = parentOutline.Children(outlineIndex)

                        node.Tag = request

                    Case Else
                        ' For level-four items, unless the procedure key matches one table value,
                        ' the group name is appended between two delimiter strings.
                        If request.Kind = PrintHelpers.ItemLevel.LevelFour Then
                            Dim procedureInfo = request.Procedure

                            If procedureInfo.Key <> EmbeddedStringTable.GetString(1667) Then
                                caption.Append(EmbeddedStringTable.GetString(20839))
                                caption.Append(request.GroupName)
                                caption.Append(EmbeddedStringTable.GetString(20844))
                            End If
                        End If

                        Dim tocItem As RenderTocItem = tocRender.AddItem(caption.ToString(), New C1Hyperlink(New C1LinkTargetAnchor(request.Anchor.Name)), node.Level + 1)
                        Dim childOutline As New OutlineNode(caption.ToString(), New C1LinkTargetAnchor(request.Anchor.Name))

                        Dim outlineIndex = parentOutline.Children.Add(childOutline)
                        request.Outline = parentOutline.Children(outlineIndex)
                        node.Tag = request

                End Select

            End If

            ' Children are visited even when this node had no anchor and added nothing.
            For Each child As TreeNode In node.Children
                AddTocNode(multiDocument, nodeTree, child, isChecked)
            Next
        Catch ex As Exception
            ' errorContext is never changed from its empty start value.
            PrintHelpers.ReportException(ex, errorContext)
        End Try
    End Sub

    Friend Sub RenderTableOfContents(ByVal multiDocument As S1MultiDocument, ByVal nodeTree As wpfTreeview, _
                                 ByRef renderArea As S1RenderArea, ByVal previewForm As VBAcodePrint.winPrintPreview)


        Dim errorContext As String = ""
        Try
            PrintHelpers.Log.SetContext(className, EmbeddedStringTable.GetString(3345), "")

            treeView = nodeTree
            printDocument = renderArea.S1PrintDocument
            renderArea.SetPageHeaderFooter(EmbeddedStringTable.GetString(20849), PrintHelpers.BuildDocumentInfo(PrintHelpers.ActiveProject, PrintHelpers.ActiveComponent), 0, False, True)
            Dim rootNode = nodeTree.RootNode

            ' All document lengths are measured in twips from here on.
            printDocument.DefaultUnit = UnitTypeEnum.Twip
            printDocument.ResolvedUnit = UnitTypeEnum.Twip

            Dim tocStyle = printDocument.getStyle(enFonts.Summary_Details)

            tocRender = New RenderToc()
            tocRender.Style.Parent = tocStyle
            tocRender.Style.AmbientParent = tocStyle
            tocRender.LevelSpacing = EmbeddedStringTable.GetString(20888)
            renderArea.Children.Add(tocRender)

            ' The root's checked state is wrapped in a nullable and passed down the whole
            ' recursion.
            AddTocNode(multiDocument, nodeTree, rootNode, New Boolean?(rootNode.CheckState = TreeNode.CheckBoxState.Checked))

        Catch ex As Exception
            PrintHelpers.ReportException(ex, errorContext)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each node and then its descendants, in pre-order, to the debug output.
    ''' </summary>
    Private Sub WriteNodeDebug(ByVal node As TreeNode)

        Dim request = DirectCast(node.Tag, PrintRequest)
        Debug.WriteLine(String.Format(EmbeddedStringTable.GetString(20903), node.Text, node.FullPath, request.Start, request.Caption))
        For Each child In node.Children
            WriteNodeDebug(child)
        Next
    End Sub

    Private Sub WriteTreeDebug(ByVal nodeTree As wpfTreeview)

        For Each child In nodeTree.Nodes
            WriteNodeDebug(child)
        Next
    End Sub

    ''' <summary>
    ''' Adds one 8-point paragraph per node in pre-order. It fills missing anchors the same way
    ''' AddTocNode does.
    ''' </summary>
    Private Sub AddNodeParagraphs(ByVal node As TreeNode, ByVal renderArea As S1RenderArea)


        Dim request = DirectCast(node.Tag, PrintRequest)
        If request.Anchor Is Nothing Then
            Dim anchorNode = FindAnchorNode(node)
            If anchorNode IsNot Nothing Then
                Dim anchorRequest = DirectCast(anchorNode.Tag, PrintRequest)
                request.Anchor = anchorRequest.Anchor
            End If
        End If


        Dim paragraph As New RenderParagraph
        paragraph.Text = String.Format(EmbeddedStringTable.GetString(20950), node.FullPath, node.Text)

        paragraph.Style.FontSize = 8


        renderArea.Children.Add(paragraph)

        For Each child In node.Children
            AddNodeParagraphs(child, renderArea)
        Next
    End Sub
    ''' <summary>
    ''' This takes a Windows Forms TreeView, unlike the wpfTreeview used elsewhere.
    ''' </summary>
    Private Sub AddTreeParagraphs(ByVal nodeTree As System.Windows.Forms.TreeView, ByVal renderArea As S1RenderArea)

        For Each child As TreeNode In nodeTree.Nodes
            AddNodeParagraphs(child, renderArea)
        Next


    End Sub

    ''' <summary>
    ''' Searches depth-first and returns the node itself when it has an anchor. Otherwise it returns
    ''' the first anchored node found in child order, or Nothing when no node in the subtree has an
    ''' anchor. For example, with A unanchored having children B then D, B unanchored over anchored
    ''' C, and D anchored, the result is C.
    ''' </summary>
    Friend Function FindAnchorNode(ByVal node As TreeNode) As TreeNode

        ' The Object Tag is converted implicitly to PrintRequest.
        Dim request As PrintRequest = node.Tag

        Dim anchor As C1Anchor = request.Anchor
        If anchor IsNot Nothing Then

            Return node

        Else
            For Each child As TreeNode In node.Children

                Dim found As TreeNode = FindAnchorNode(child)
                If found IsNot Nothing Then Return found
            Next
        End If
        Return Nothing
    End Function

End Class
End Namespace
