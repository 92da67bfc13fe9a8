' Builds print-preview documents for VBA code components. PreviewComponentCode creates a new
' S1PrintDocument for each component and renders each ProcedureInfo from GetProcedureList through
' PrintComponent. It then passes that document to m_S1MultiDocument, optionally followed by a
' separate index document. PreviewDeclarations renders only the declaration lines of the active
' code pane's module, reusing _printDocument if one is still pending. PreviewCustomSelection
' copies checked solution nodes into the progress tree and renders from its root. The methods
' share _printDocument, _sourceRenderer, _renderArea2, _codeLines and PrintHelpers state;
' InitializePreview wires each new document and renderer before content is added, and
' FinaliseSourceCodeLines runs before the document is handed on.
Imports BelveNexTools.Interop.VBAExtensibility
Imports BelveNex.Controls
Imports BelveNex.PrintPreview

Namespace CodePrinting
Partial Friend Class CodePrintJob

    ''' <summary>
    ''' Renders one component into its own document; it returns early, building nothing, when the
    ''' project or component is Nothing, the code module is missing or empty, or the component has
    ''' no node in the left treeview.
    ''' </summary>
    Private Sub PreviewComponentCode(ByVal active_vbproject As VBProject, ByVal active_vbcomponent As VBComponent, ByVal lineNumberLeftMargin As Integer, ByVal standardIndentSize As Integer, ByVal commentIndentSize As Integer, ByVal codeLineMaxLength As Integer)
        ' Reassigned as the method advances, so the Catch reports the latest stage label that was
        ' reached.
        Dim l_str_Lib_Name As String = ""

        Try

            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(4615), "")

            Dim lLngProjectID As Integer = 1
            Dim lSelectedNode As BelveNex.Controls.TreeNode
            Dim lObjSolution As PrintHelpers.PrintRequest
            Dim sSelectedComponent As String
            Dim lCodeItem As ProcedureInfo

            l_str_Lib_Name = EmbeddedStringTable.GetString(4646)
            PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_SOURCE_CODE
            sSelectedComponent = CStr(PrintHelpers.FormatComponentName(active_vbproject, active_vbcomponent))
            ' lSelectedNode comes from the progress tree and is passed to every UpdateProgress
            ' call below.
            lSelectedNode = m_winSolutionExplorer.FindNodeByName(m_winSolutionExplorer.trwProgress.RootNode, sSelectedComponent)

            lObjSolution = CType(lSelectedNode.Tag, PrintHelpers.PrintRequest)

            ' The project is stored in shared PrintHelpers state first and then checked there; on
            ' Nothing the user sees a warning and no document is started.
            PrintHelpers.ActiveProject = active_vbproject
            If PrintHelpers.ActiveProject Is Nothing Then
                Dim l_msg_res As MsgBoxResult = PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(4697), EmbeddedStringTable.GetString(4706), MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            'the vb component 
            PrintHelpers.ActiveComponent = active_vbcomponent
            If PrintHelpers.ActiveComponent Is Nothing Then
                Dim l_msg_res As MsgBoxResult = PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(4836), EmbeddedStringTable.GetString(4845), MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            'ok first check that the module in question is not empty

            If active_vbcomponent.CodeModule Is Nothing Then
                Exit Sub
            End If

            If active_vbcomponent.CodeModule.CountOfLines = 0 Then
                'just exit
                Exit Sub
            End If

            Dim lSolutionNode As BelveNex.Controls.TreeNode

            ' Only when this left-tree node exists does any rendering happen; otherwise the method
            ' ends silently.
            lSolutionNode = m_winSolutionExplorer.FindNodeByName(_leftTreeview.RootNode, CStr(PrintHelpers.FormatComponentName(active_vbproject, active_vbcomponent)))

            If lSolutionNode IsNot Nothing Then
                ' When ExpandComponentNode returns True, the component's nodes in the right and
                ' left trees go to CloneNode. The left node is then searched again so the With
                ' block acts on the node present after expansion.
                If ExpandComponentNode(active_vbproject, PrintHelpers.ActiveComponent) Then
                    Dim lTargetNode As BelveNex.Controls.TreeNode = m_winSolutionExplorer.FindNodeByName(_rightTreeview.RootNode, sSelectedComponent)
                    Dim lSourceNode As BelveNex.Controls.TreeNode = m_winSolutionExplorer.FindNodeByName(_leftTreeview.RootNode, sSelectedComponent)
                    m_winSolutionExplorer.trwProgress.CloneNode(lTargetNode, lSourceNode, True)

                    lSolutionNode = m_winSolutionExplorer.FindNodeByName(_leftTreeview.RootNode, CStr(PrintHelpers.FormatComponentName(active_vbproject, active_vbcomponent)))
                End If

                With lSolutionNode
                    .IsSelected = True
                    .SetIsChecked(New Nullable(Of Boolean)(True), False, False)
                    .ExpandParents()
                End With

                ' _codeLines is emptied here and replaced by GetProcedureList further down.
                _codeLines.Clear()

                ValidateRegistration()

                PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(4975))
                l_str_Lib_Name = EmbeddedStringTable.GetString(5006)
                ' A new document is built for each component. The field is cleared once the
                ' document is handed on, or by the Catch when an exception skips that step, so
                ' PreviewDeclarations starts a new document.
                _printDocument = New S1PrintDocument(PrintHelpers.Config.FontManager, False)
                ApplyPageSetup(_printDocument)

                _sourceRenderer = New S1RenderSourceCode(_printDocument)
                _sourceRenderer.ProcessingMarkupLanguage = False
                _sourceRenderer.Trace = PrintHelpers.Config.TraceEnabled

                InitializePreview(_printDocument, _previewControl, _renderArea2, _sourceRenderer)

                ApplyPageHeaderFooter(PrintHelpers.BuildProjectSummary(active_vbproject, active_vbcomponent), PrintHelpers.BuildDocumentInfo(active_vbproject, active_vbcomponent), 0, False, True)

                ' When line numbers restart per component or per procedure, PrintCopies is forced
                ' to 1.
                If PrintHelpers.Config.LineNumberOptions.ResetMode = PrintHelpers.LineKind.StartOfComponent OrElse PrintHelpers.Config.LineNumberOptions.ResetMode = PrintHelpers.LineKind.StartOfProcedure Then
                    PrintHelpers.PrintCopies = 1
                End If

                'indent size
                _sourceRenderer.IndentSize = PrintHelpers.Config.Indent.IndentSpacing

                Dim ln As Integer = active_vbcomponent.CodeModule.CountOfLines

                ' With the index placed at the end of each component, earlier entries are cleared
                ' so the index built below lists only this component.
                If PrintHelpers.Config.IndexSettings.OutputIndex And PrintHelpers.Config.IndexSettings.Placement = PrintHelpers.FlowKind.EndOfComponent Then
                    _componentRenderer.ClearEntries()
                End If

                ' An empty second argument is passed; each returned ProcedureInfo is rendered in
                ' list order by the loop below.
                _codeLines = GetProcedureList(active_vbcomponent, "")

                PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_SOURCE_CODE
                _exportOptions = PrintHelpers.IndentKind.IndentNone

                ValidateRegistration()

                ' The anchor and the designer image are added before any procedure, so they come
                ' first in the document body.
                InsertComponentAnchor(_printDocument, active_vbproject, active_vbcomponent)
                AddDesignerImage(active_vbcomponent)

                If _codeLines.Count > 0 Then
                    lLngProjectID = 1
                    _lineRenderer.Lines = _codeLines
                    lLngProjectID = 1

                    With m_winSolutionExplorer
                        .ProjectName = active_vbproject.Name
                        .ComponentName = active_vbcomponent.Name
                        ApplyFontStyle(enFonts.SourceCode)
                    End With

                    ' lLngProjectID counts finished procedures; with 4 procedures, progress is
                    ' reported as 1, 2, 3 and 4 of 4. When IsPrintingActive is True after a
                    ' procedure, the loop stops before reporting that item.
                    For Each lCodeItem In _codeLines
                        PrintComponent(active_vbproject, active_vbcomponent, lCodeItem)
                        If PrintHelpers.IsPrintingActive Then
                            Exit For
                        End If
                        m_winSolutionExplorer.UpdateProgress(active_vbcomponent.Name, lLngProjectID, _codeLines.Count, lSelectedNode)
                        lLngProjectID += 1
                    Next
                End If

                ' The order matters: the renderer is finalised, watermark and reserved header are
                ' added, and only then is the document passed to AddDocument.
                _sourceRenderer.FinaliseSourceCodeLines()

                AddWatermark(_printDocument)
                AddReservedHeader(_printDocument)

                ' Progress is set to Count of Count even when the loop stopped early.
                m_winSolutionExplorer.UpdateProgress(active_vbcomponent.Name, _codeLines.Count, _codeLines.Count, lSelectedNode)

                ' NewPagePerComponent from the page setup is passed as the second AddDocument
                ' argument; the index document below passes False.
                m_S1MultiDocument.AddDocument(_printDocument, PrintHelpers.Config.PageSetup.Options.NewPagePerComponent)
                _printDocument = Nothing

                ' The index document is built only when the loop was not stopped by
                ' IsPrintingActive.
                If Not PrintHelpers.IsPrintingActive Then
                    If PrintHelpers.Config.IndexSettings.OutputIndex And PrintHelpers.Config.IndexSettings.Placement = PrintHelpers.FlowKind.EndOfComponent Then
                        ' The index gets its own document with the same page setup; its body holds
                        ' the render area built from the entries _componentRenderer collected for
                        ' this component.
                        Dim lIndexDocument As New S1PrintDocument(PrintHelpers.Config.FontManager, False)
                        ApplyPageSetup(lIndexDocument)
                        lIndexDocument.Body.Children.Add(_componentRenderer.BuildRenderArea(lIndexDocument))
                        m_winSolutionExplorer.SetStatusText(PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(5027)))
                        m_S1MultiDocument.AddDocument(lIndexDocument, False)
                    End If
                End If
            End If

        Catch ex As Exception
            ' Clearing the field here keeps a half-built document from being reused by
            ' PreviewDeclarations.
            PrintHelpers.ReportException(ex, l_str_Lib_Name)
            _printDocument = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Renders declaration lines only, reading them from the VBE's active code pane module rather
    ''' than from active_vbcomponent; _codeLines still comes from active_vbcomponent.
    ''' </summary>
    Private Sub PreviewDeclarations(ByVal active_vbproject As VBProject, ByVal active_vbcomponent As VBComponent)
        Dim ln As Long
        Dim l_str_line As String
        Dim l_bol_is_CodeLine As Boolean
        Dim l_obj_S1CodeModule As CodeModule
        Dim l_obj_S1CodePane As CodePane
        Dim l_bol_Raise_IfWhileForNextEtc_or_SelectCase_Error As Boolean
        Dim l_lng_lineNumber As Long
        Dim lContinuationLine As Long
        Dim l_str_sourceCodeName As String = ""

        'the code module
        l_obj_S1CodePane = PrintHelpers.VbeInstance.ActiveCodePane
        l_obj_S1CodeModule = l_obj_S1CodePane.CodeModule

        ' A document left pending by an earlier step is reused; a new one, with page setup
        ' applied, is created only when none is pending.
        If _printDocument Is Nothing Then
            _printDocument = New S1PrintDocument(PrintHelpers.Config.FontManager, False)

            ApplyPageSetup(_printDocument)

        End If

        ' A fresh render area and source renderer are made on every call and wired to the document
        ' by InitializePreview before any line is processed.
        _renderArea2 = New S1RenderArea(_printDocument)

        _sourceRenderer = New S1RenderSourceCode(_printDocument)
        _sourceRenderer.ProcessingMarkupLanguage = False
        _sourceRenderer.Trace = PrintHelpers.Config.TraceEnabled
        InitializePreview(_printDocument, _previewControl, _renderArea2, _sourceRenderer)

        ' Header and footer text come from PrintHelpers.ActiveProject and ActiveComponent, not
        ' from the parameters.
        ApplyPageHeaderFooter(PrintHelpers.BuildProjectSummary(PrintHelpers.ActiveProject, PrintHelpers.ActiveComponent), PrintHelpers.BuildDocumentInfo(PrintHelpers.ActiveProject, PrintHelpers.ActiveComponent), 0, False, True)

        'indent size
        _sourceRenderer.IndentSize = PrintHelpers.Config.Indent.IndentSpacing

        Try
            ValidateRegistration()
            ApplyFontStyle(enFonts.SourceCode)

            _codeLines = GetProcedureList(active_vbcomponent, "")
            _lineRenderer.Lines = _codeLines

            ' The wait cursor is reset after the Try block, so it clears on both success and
            ' exception.
            System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

            ' Line tracking restarts at 1 and PrintCopies is forced to 1 for the declarations
            ' section.
            _currentLine = 1
            PrintHelpers.PrintCopies = 1

            Dim lJoinedLine As String

            ' Each declaration line is read singly by its 1-based number; 12 declaration lines
            ' give numbers 1 to 12.
            For l_lng_lineNumber = 1 To l_obj_S1CodeModule.CountOfDeclarationLines
                l_str_line = l_obj_S1CodeModule.Lines(CInt(l_lng_lineNumber), 1)
                l_bol_is_CodeLine = True

                lJoinedLine = ""
                For lContinuationLine = l_lng_lineNumber To ln
                    lJoinedLine &= Trim(l_obj_S1CodeModule.Lines(CInt(lContinuationLine), 1))
                    If Not PrintHelpers.EndsWithText(lJoinedLine, EmbeddedStringTable.GetString(5036)) Then
                        Exit For
                    End If
                    lJoinedLine = Left(lJoinedLine, Len(lJoinedLine) - 1)
                Next

                l_bol_is_CodeLine = PrintHelpers.EndsWithText(lJoinedLine, EmbeddedStringTable.GetString(5036))

                ' ProcessLine receives the raw single line l_str_line and the module line number;
                ' the remaining flags are fixed for every declaration line.
                _lineRenderer.ProcessLine(CInt(l_lng_lineNumber), l_str_line, "", l_bol_Raise_IfWhileForNextEtc_or_SelectCase_Error, True, False, False, False, False, _exportOptions, True, False)

                If PrintHelpers.IsPrintingActive Then
                    Exit For
                End If
            Next

            _sourceRenderer.FinaliseSourceCodeLines()

            AddWatermark(_printDocument)
            AddReservedHeader(_printDocument)

            ' Added with False as the second argument, unlike PreviewComponentCode, which passes
            ' NewPagePerComponent.
            m_S1MultiDocument.AddDocument(_printDocument, False)
            _printDocument = Nothing

        Catch ex As Exception
            PrintHelpers.ReportException(ex, l_str_sourceCodeName)
        End Try

        System.Windows.Input.Mouse.OverrideCursor = Nothing

    End Sub

    ''' <summary>
    ''' Renders a user-chosen mix of nodes: checked nodes from trwSolution are copied into the
    ''' progress tree, which is then rendered from its root.
    ''' </summary>
    Private Sub PreviewCustomSelection(ByVal treeview As wpfTreeview)
        Dim l_str_Lib_Name As String = ""

        Try
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(5041), "")

            ' The processing mode is set before rendering so that the calls below run in
            ' CustomSelection mode.
            PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CustomSelection

            m_winSolutionExplorer.CopyCheckedNodes(m_winSolutionExplorer.trwSolution)
            m_winSolutionExplorer.RefreshProgress()

            Dim lRootNode As BelveNex.Controls.TreeNode = m_winSolutionExplorer.trwProgress.RootNode
            ' RenderCheckedNode runs on the root before RenderNodeTree walks the tree from that
            ' same root.
            RenderCheckedNode(lRootNode)
            RenderNodeTree(lRootNode)

        Catch ex As Exception
            PrintHelpers.ReportException(ex, l_str_Lib_Name)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a form's designer image to _printDocument, so it needs a live document; in
    ''' PreviewComponentCode it runs after the anchor and before the procedures.
    ''' </summary>
    Private Sub AddDesignerImage(ByVal active_vbcomponent As VBComponent)
        Dim lImageFolder As String = ""

        ' Only components of type vbext_ct_MSForm, with the designer-image option on, get an
        ' image.
        If active_vbcomponent.Type = vbext_ComponentType.vbext_ct_MSForm Then
            If PrintHelpers.Config.DesignerImage.Enabled Then
                Dim lComponentName As String = active_vbcomponent.Name

                ' A blank or whitespace-only folder setting leaves lImageFolder at its initial
                ' value; otherwise the trimmed folder is joined with the component name.
                If Trim(PrintHelpers.Config.DesignerImage.ImageFolder) <> "" Then
                    lImageFolder = Trim(PrintHelpers.Config.DesignerImage.ImageFolder)
                End If

                Dim lImagePath As String = System.IO.Path.Combine(lImageFolder, lComponentName)

                ' Three extensions are tried in order and the first existing file wins; if none
                ' exists, the path keeps no extension and is used only if a file with exactly that
                ' name exists.
                If PrintHelpers.FileExists(lImagePath & EmbeddedStringTable.GetString(5084)) Then
                    lImagePath &= EmbeddedStringTable.GetString(5084)
                ElseIf PrintHelpers.FileExists(lImagePath & EmbeddedStringTable.GetString(5093)) Then
                    lImagePath &= EmbeddedStringTable.GetString(5093)
                ElseIf PrintHelpers.FileExists(lImagePath & EmbeddedStringTable.GetString(5102)) Then
                    lImagePath &= EmbeddedStringTable.GetString(5102)
                End If

                If PrintHelpers.FileExists(lImagePath) Then
                    With _renderArea2
                        Dim lImageArea As New C1.C1Preview.RenderArea()
                        Dim lImage As New C1.C1Preview.RenderImage()

                        lImage.Image = System.Drawing.Image.FromFile(lImagePath)

                        ' ContentComment centres the image, ContentCode aligns it near and
                        ' ContentText aligns it far; any other value keeps the area's default
                        ' alignment.
                        If PrintHelpers.Config.DesignerImage.Alignment = PrintHelpers.ContentKind.ContentComment Then
                            lImageArea.Style.FlowAlignChildren = C1.C1Preview.FlowAlignEnum.Center
                        ElseIf PrintHelpers.Config.DesignerImage.Alignment = PrintHelpers.ContentKind.ContentCode Then
                            lImageArea.Style.FlowAlignChildren = C1.C1Preview.FlowAlignEnum.Near
                        ElseIf PrintHelpers.Config.DesignerImage.Alignment = PrintHelpers.ContentKind.ContentText Then
                            lImageArea.Style.FlowAlignChildren = C1.C1Preview.FlowAlignEnum.Far
                        End If

                        lImageArea.Children.Add(lImage)
                        ' The image area goes straight into the document body, not into
                        ' _renderArea2.
                        _printDocument.Body.Children.Add(lImageArea)
                    End With
                End If
            End If
        End If
    End Sub

End Class
End Namespace
