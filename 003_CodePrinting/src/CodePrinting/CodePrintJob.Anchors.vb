' Attaches C1Preview anchors to rendered code so that nodes in the left tree view can point to
' where a component or procedure starts. Each node's Tag holds a PrintHelpers.PrintRequest, and a
' node gets an anchor only while its request has no Anchor. TryAddAnchor anchors a member's render
' object and then calls InsertComponentAnchor, which anchors the component at the head of the
' document body.
Imports BelveNex.Controls
Imports BelveNexTools.Interop.VBAExtensibility
Imports C1.C1Preview

Namespace CodePrinting
Partial Friend Class CodePrintJob

    Implements IDisposable

#Region " Operations"

    ''' <summary>
    ''' Finds the component's node by its formatted name. If the node's request has no anchor yet,
    ''' it places a named anchor on an empty render object. A missing node or an existing anchor
    ''' leaves the document unchanged, and any exception is caught and dropped.
    ''' </summary>
    Private Sub InsertComponentAnchor(ByVal document As BelveNex.PrintPreview.S1PrintDocument, ByVal project As VBProject, ByVal component As VBComponent)
        Try
            Dim moduleName As String = CStr(PrintHelpers.FormatComponentName(project, component))
            Dim node As BelveNex.Controls.TreeNode = Nothing
            Dim request As PrintHelpers.PrintRequest = Nothing
            Dim emptyRender As RenderEmpty = Nothing
            Dim anchor As C1.C1Preview.C1Anchor = Nothing

            node = FindNodeByName(_leftTreeview.RootNode, moduleName)
            If node Is Nothing Then
                ' no node found
                Exit Sub
            End If

            request = CType(node.Tag, PrintHelpers.PrintRequest)

            If (request.Anchor Is Nothing) Then
                emptyRender = New RenderEmpty
                anchor = New C1.C1Preview.C1Anchor(moduleName)

                emptyRender.Anchors.Add(anchor)

                ' Index 0 puts this anchor ahead of every existing body child, including anchors
                ' that earlier components inserted.
                document.Body.Children.Insert(0, emptyRender)

                request = CType(node.Tag, PrintHelpers.PrintRequest)
                request.Anchor = anchor

                ' The request is stored back into the Tag so that the node keeps the new Anchor.
                node.Tag = request

            End If

            Exit Sub
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when both the component node and the member node exist and the member had
    ''' no anchor yet. The new anchor is named with the formatted member name.
    ''' </summary>
    Private Function TryAddAnchor(ByVal document As BelveNex.PrintPreview.S1PrintDocument, ByVal project As VBProject, ByVal component As VBComponent, ByVal info As ProcedureInfo, ByVal target As C1.C1Preview.RenderObject) As Boolean
        Dim anchor As C1.C1Preview.C1Anchor = Nothing
        Dim node As BelveNex.Controls.TreeNode
        Dim nodeName As String = ""
        Dim added As Boolean = False

        nodeName = CStr(PrintHelpers.FormatComponentName(project, component))

        node = FindNodeByName(_leftTreeview.RootNode, nodeName)
        If Not node Is Nothing Then

            Dim request As PrintHelpers.PrintRequest = CType(node.Tag, PrintHelpers.PrintRequest)

            nodeName = CStr(PrintHelpers.FormatMemberName(project, component, info.Name, info.Kind))

            node = FindNodeByName(_leftTreeview.RootNode, nodeName)
            If Not node Is Nothing Then

                request = CType(node.Tag, PrintHelpers.PrintRequest)

                If (request.Anchor Is Nothing) Then

                    anchor = New C1.C1Preview.C1Anchor(nodeName)

                    target.Anchors.Add(anchor)

                    request.Anchor = anchor
                    request.RenderObject = target

                    node.Tag = request
                    added = True

                    'check if new first page has to be recalculated
                    InsertComponentAnchor(document, project, component)

                End If

            Else
                ' This runs when the component is in the tree but the member is not. The table
                ' entry is a format string that takes the node name.
                Debug.WriteLine(String.Format(EmbeddedStringTable.GetString(6033), nodeName))
            End If

        End If

        Return added
    End Function

    ''' <summary>
    ''' Converts the error code to an ErrorKind for SetPrintOptions, then writes kind back through
    ''' the ByRef argument so that the event raiser sees it.
    ''' </summary>
    Private Sub set_Tag(ByRef code As PrintHelpers.ErrorCode) Handles m_CheckRegistration.RegistrationError
        Dim kind As PrintHelpers.ErrorKind = CType(code, PrintHelpers.ErrorKind)
        SetPrintOptions(kind)
        code = CType(kind, PrintHelpers.ErrorCode)
    End Sub

#End Region

End Class
End Namespace
