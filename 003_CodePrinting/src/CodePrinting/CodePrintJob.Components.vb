Option Strict Off
Option Explicit On

Imports System.Text
Imports BelveNex.VBEditor.SyntaxColoring
Imports C1.C1Report
Imports BelveNex.VBEditor
Imports BelveNexTools.Interop
Imports BelveNexTools.Interop.VBAExtensibility
Imports BelveNex.Controls
Imports BelveNex.PrintPreview
Imports BelveNex.ColorPicker


Namespace CodePrinting
Partial Friend Class CodePrintJob


    ''' <summary>
    ''' Prints one member of a code module through _lineRenderer, line by line, while moving the
    ''' tree selection along so progress shows in the solution explorer. procInfo supplies the
    ''' start, body, end and count lines; kinds outside the two Case branches print nothing.
    ''' </summary>
    Private Sub PrintComponent(ByVal VBProj As VBProject, ByVal VBComp As VBComponent, ByVal procInfo As ProcedureInfo)

        Dim p_bError As Boolean
        Dim p_iProcBodyLine As Integer
        Dim p_bIsProcLine, p_bLastLine As Boolean
        Dim cm As CodeModule
        Dim p_iLastLine As Integer
        Dim iCounter As Long
        Dim l_sLine As String
        Dim p_lEndLine As Long
        Dim p_iProcCountLines As Integer
        Dim bAnchorSet As Boolean = False
        Dim p_lSTartLine As Integer = 0
        Dim p_Kind As PrintHelpers.SectionKind
        Dim p_lTempSelRowIndex As Integer = 0
        Dim l_sMemberName As String
        Dim p_iProcStartLine As Integer
        Dim l_sComponentName As String
        Dim strTmp As String
        Dim strTmp2 As String

        l_sComponentName = VBComp.Name

        ' With this line-number reset mode, the copy count is forced to one before any line is
        ' rendered.
        If PrintHelpers.Config.LineNumberOptions.ResetMode = PrintHelpers.LineKind.LineHeader Then PrintHelpers.PrintCopies = 1

        PrintHelpers.SelectedIndex = 1

        PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_SOURCE_CODE

        p_iProcBodyLine = CInt(procInfo.BodyLine)

        cm = VBComp.CodeModule

        p_iLastLine = CInt(procInfo.EndLine)

        p_iProcCountLines = CInt(procInfo.LineCount)

        ' The per-member line counter restarts at one, so counting never carries over from the
        ' previous member.
        _currentLine = 1

        p_Kind = procInfo.Kind

        l_sMemberName = procInfo.Name

        p_iProcStartLine = CInt(procInfo.StartLine)

        _exportOptions = PrintHelpers.IndentKind.IndentOne

        Dim p_sProcedureCode As String

        ' The member's formatted name is the key of its tree node, which GoToLineAndSelect uses to
        ' show progress for this member.
        Dim l_sProjectName As String = CStr(PrintHelpers.FormatMemberName(VBProj, VBComp, procInfo.Name, procInfo.Kind))

        Dim l_TreeNode As BelveNex.Controls.TreeNode = m_winSolutionExplorer.FindNodeByName(_leftTreeview.RootNode, l_sProjectName)

        ' SectionUnknown prints every line from StartLine to EndLine in one pass. The numeric
        ' kinds split the member into lines before the body line, the body line with its
        ' continuations, and the remaining lines.
        Select Case p_Kind
            Case PrintHelpers.SectionKind.SectionUnknown

                Dim l_iCounter As Integer = 1

                ' The anchor is attached before any line is rendered, so the member's tree node
                ' links to the place where its first line begins.
                If Not bAnchorSet Then bAnchorSet = TryAddAnchor(_printDocument, VBProj, VBComp, procInfo, _sourceRenderer.RenderAnchor())

                ' PrintHelpers.TotalPages is set to the current line number on each pass.
                For iCounter = p_iProcStartLine To p_iLastLine
                    PrintHelpers.TotalPages = CInt(iCounter)
                    l_sLine = cm.Lines(CInt(iCounter), 1)
                    p_sProcedureCode = ""
                    For p_lEndLine = iCounter To p_iProcStartLine + p_iProcCountLines - 1
                        p_sProcedureCode &= Trim(cm.Lines(CInt(p_lEndLine), 1))
                        strTmp = EmbeddedStringTable.GetString(5036)
                        If Not PrintHelpers.EndsWithText(p_sProcedureCode, strTmp) Then
                            Exit For
                        End If
                        p_sProcedureCode = Left(p_sProcedureCode, Len(p_sProcedureCode) - 1)
                    Next

                    ' ProcessLine gets both the raw physical line for output and the joined
                    ' statement text for the line that starts it.
                    _lineRenderer.ProcessLine(CInt(iCounter), l_sLine, p_sProcedureCode, p_bError, True, False, False, False, False, _exportOptions, True, False)

                    l_iCounter += 1
                    m_winSolutionExplorer.GoToLineAndSelect(procInfo.Name, CInt(iCounter), p_iLastLine, l_TreeNode)
                    _currentLine += 1
                Next


                Exit Sub


            ' Kinds with these numeric values take the three-phase path. Any value matching
            ' neither case falls through the Select and prints nothing.
            Case 0 To 3, 254, 255


                ' The row index before this member's first row is saved, so that when
                ' KeepCodeLinesTogether is set, the rows written for this member can be grouped.
                p_lTempSelRowIndex = _sourceRenderer.CurrentRowIndex

                ApplyFontStyle(BelveNex.PrintPreview.enFonts.TOKEN_C_C___USER_KEYWORDS)

                p_bLastLine = True

                ' The first phase stops one line before the body line, so the declaration itself
                ' is handled by the loop below.
                Dim p_lEndLine2 As Integer = p_iProcBodyLine - 1

                m_winSolutionExplorer.MemberName = procInfo.Name

                If Not bAnchorSet Then bAnchorSet = TryAddAnchor(_printDocument, VBProj, VBComp, procInfo, _sourceRenderer.RenderAnchor())

                For iCounter = p_iProcStartLine To p_lEndLine2
                    PrintHelpers.TotalPages = CInt(iCounter)
                    l_sLine = cm.Lines(CInt(iCounter), 1)
                    ' Here the line counter advances before ProcessLine; in the SectionUnknown
                    ' branch it advances after.
                    _currentLine += 1


                    p_sProcedureCode = ""
                    ' Joining is capped at the line before the body line, so text from this phase
                    ' never pulls in the declaration.
                    For p_lEndLine = iCounter To p_iProcBodyLine - 1
                        p_sProcedureCode &= cm.Lines(CInt(p_lEndLine), 1).Trim()
                        strTmp = EmbeddedStringTable.GetString(5036)
                        If Not PrintHelpers.EndsWithText(p_sProcedureCode, strTmp) Then
                            Exit For
                        End If
                        p_sProcedureCode = Left(p_sProcedureCode, Len(p_sProcedureCode) - 1)
                    Next

                    p_bIsProcLine = iCounter = p_iProcBodyLine
                    _lineRenderer.ProcessLine(CInt(iCounter), l_sLine, p_sProcedureCode, p_bError, True, False, False, False, False, _exportOptions, True, False)

                    strTmp = Trim(l_sLine)
                    strTmp2 = EmbeddedStringTable.GetString(5036)
                    p_bLastLine = PrintHelpers.EndsWithText(strTmp, strTmp2)
                    m_winSolutionExplorer.GoToLineAndSelect(procInfo.Name, CInt(iCounter), p_iProcStartLine + p_iProcCountLines - 1, l_TreeNode)


                    ' IsPrintingActive is set True by the cancel handlers, so this check is how a
                    ' cancel stops printing mid-member.
                    If PrintHelpers.IsPrintingActive Then
                        Exit For
                    End If
                Next


                If Not PrintHelpers.IsPrintingActive Then

                    Dim bPrintCode As Boolean = True

                    ' Starting p_bError as True makes the Do loop run at least once, for the body
                    ' line itself.
                    p_bError = True
                    iCounter = p_iProcBodyLine

                    p_bLastLine = True

                    ' Prints the body line and then each following line while the raw line just
                    ' printed ends with the string-table text. After the loop, iCounter points at
                    ' the first line past the declaration.
                    Do While p_bError

                        l_sLine = cm.Lines(CInt(iCounter), 1)

                        p_sProcedureCode = ""

                        ' The join limit here is computed from BodyLine plus LineCount, not from
                        ' StartLine as in the other joins.
                        For p_lEndLine = iCounter To p_iProcBodyLine + p_iProcCountLines - 1
                            p_sProcedureCode &= cm.Lines(CInt(p_lEndLine), 1).Trim()
                            strTmp2 = EmbeddedStringTable.GetString(5036)
                            If Not PrintHelpers.EndsWithText(p_sProcedureCode, strTmp2) Then
                                Exit For
                            End If
                            p_sProcedureCode = Left(p_sProcedureCode, Len(p_sProcedureCode) - 1)
                        Next


                        ' bPrintCode lets ParseNestedValues run only once, on the first pass, with
                        ' the declaration joined across its continuation lines. Later continuation
                        ' lines are not parsed again.
                        If bPrintCode Then
                            ParseNestedValues(PrintHelpers.SelectedIndex, p_sProcedureCode, _renderDictionary, l_sMemberName, cm.Name)
                            bPrintCode = False
                        End If

                        ' These declaration lines are passed an empty joined text, since the
                        ' declaration was already handed to ParseNestedValues.
                        _lineRenderer.ProcessLine(CInt(iCounter), l_sLine, "", p_bError, True, False, False, False, False, _exportOptions, True, False)

                        strTmp2 = EmbeddedStringTable.GetString(5036)
                        p_bError = PrintHelpers.EndsWithText(l_sLine, strTmp2)

                        strTmp2 = EmbeddedStringTable.GetString(5036)
                        p_bLastLine = PrintHelpers.EndsWithText(l_sLine, strTmp2)

                        iCounter += 1

                        If PrintHelpers.IsPrintingActive Then
                            Exit Do
                        End If
                    Loop

                    If Not PrintHelpers.IsPrintingActive Then
                        p_bLastLine = True


                        ' The loop resumes at iCounter as the Do loop left it, and prints the rest
                        ' of the member up to StartLine plus LineCount minus one.
                        For iCounter = iCounter To p_iProcStartLine + p_iProcCountLines - 1
                            PrintHelpers.TotalPages = CInt(iCounter)
                            l_sLine = cm.Lines(CInt(iCounter), 1)
                            p_sProcedureCode = ""
                            For p_lEndLine = iCounter To p_iProcStartLine + p_iProcCountLines - 1
                                p_sProcedureCode &= cm.Lines(CInt(p_lEndLine), 1).Trim()
                                strTmp2 = EmbeddedStringTable.GetString(5036)
                                If Not PrintHelpers.EndsWithText(p_sProcedureCode, strTmp2) Then
                                    Exit For
                                End If
                                p_sProcedureCode = Left(p_sProcedureCode, Len(p_sProcedureCode) - 1)
                            Next

                            p_bIsProcLine = iCounter = p_iProcBodyLine
                            _lineRenderer.ProcessLine(CInt(iCounter), l_sLine, p_sProcedureCode, p_bError, True, False, False, False, False, _exportOptions, True, False)

                            strTmp2 = EmbeddedStringTable.GetString(5036)
                            p_bLastLine = Not PrintHelpers.EndsWithText(l_sLine, strTmp2)


                            m_winSolutionExplorer.GoToLineAndSelect(procInfo.Name, CInt(iCounter), p_iProcStartLine + p_iProcCountLines - 1, l_TreeNode)


                            If PrintHelpers.IsPrintingActive Then
                                Exit For
                            End If
                        Next

                        ' The selection is moved to the member's last line, so the tree shows the
                        ' member as finished even when the loop stopped early on that line.
                        m_winSolutionExplorer.GoToLineAndSelect(procInfo.Name, p_iProcStartLine + p_iProcCountLines - 1, p_iProcStartLine + p_iProcCountLines - 1, l_TreeNode)

                        ' Before this line, CurrentRowIndex is one past the last row written, so
                        ' subtracting one gives the last row of this member.
                        p_lSTartLine = _sourceRenderer.CurrentRowIndex - 1

                        If PrintHelpers.Config.ProcedureSettings.KeepCodeLinesTogether Then
                            ' The rows from the index saved before the declaration through the
                            ' member's last row get SplitBehaviorEnum value 3 as one group.
                            _sourceRenderer.SetRowGroupPageSplitBehaviour(p_lTempSelRowIndex, p_lSTartLine, CType(3, C1.C1Preview.SplitBehaviorEnum))
                        End If

                    End If


                End If

        End Select


    End Sub

    ''' <summary>
    ''' Runs PopulateProjectTree for each project node under node. Each child's Tag must hold a
    ''' PrintRequest, or the cast throws. The child count and the child's zero-based position go
    ''' along as counters, and the loop stops once a cancel sets IsPrintingActive.
    ''' </summary>
    Friend Sub ProcessTreeNodes(ByVal node As BelveNex.Controls.TreeNode)

        Dim iAmount As Integer = node.Children.Count
        Dim iCount As Integer = 0

        For Each tn As BelveNex.Controls.TreeNode In node.Children

            If PrintHelpers.IsPrintingActive Then
                Exit For
            End If

            Dim _vbprojcomp As PrintHelpers.PrintRequest = CType(tn.Tag, PrintHelpers.PrintRequest)

            PopulateProjectTree(_vbprojcomp.Project, iAmount, iCount)
            iCount += 1

        Next

    End Sub


    ''' <summary>
    ''' Prints every component of the enabled types in one project. A first pass totals how many
    ''' will print, and a second pass prints them, so the progress calls can show position against
    ''' the total. A locked project is skipped with no message.
    ''' </summary>
    Private Sub PopulateProjectTree(ByVal p_VBProj As VBProject, ByVal p_ICounter As Integer, ByVal p_FCounter As Integer)

        Dim l As Long
        Dim l_VBComp As VBComponent
        Dim l_sListOfComponents() As String
        Dim l_lComponentList As New ArrayList
        Dim i_lComponent As ComponentInfo
        Dim iPrintCount As Integer
        Dim iCount As Integer
        Dim projTN As BelveNex.Controls.TreeNode
        Dim l_Comparer As ComponentNameComparer


        If Not PrintHelpers.IsProjectLocked(p_VBProj) Then
            If p_VBProj Is Nothing Then
                PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(5111), EmbeddedStringTable.GetString(4706), MsgBoxStyle.MsgBoxSetForeground)
            Else
                ' ActiveProject is set before any output, and ShowOptionsDialog later checks it.
                PrintHelpers.ActiveProject = p_VBProj
                If p_VBProj.VBComponents.Count = 0 Then
                    PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(5120), EmbeddedStringTable.GetString(5129), MsgBoxStyle.MsgBoxSetForeground)
                Else

                    ' The total starts at one, not zero. Two forms and three standard modules
                    ' enabled give an iPrintCount of six.
                    iPrintCount = 1
                    iCount = 0

                    ' The enabled types come from one settings string split on a string-table
                    ' separator. Each part must equal one of the string-table names below to be
                    ' printed.
                    l_sListOfComponents = Split(PrintHelpers.Config.ExportSettings.EnabledComponents, EmbeddedStringTable.GetString(5212))

                    ' The counting pass ignores unknown type names; only the printing pass reports
                    ' them.
                    For l = 0 To UBound(l_sListOfComponents)

                        Select Case l_sListOfComponents(CInt(l))
                            Case EmbeddedStringTable.GetString(5215)

                                l_lComponentList = GetComponentsOfType(p_VBProj, vbext_ComponentType.vbext_ct_MSForm)
                                iPrintCount += l_lComponentList.Count

                            Case EmbeddedStringTable.GetString(5226)

                                l_lComponentList = GetComponentsOfType(p_VBProj, vbext_ComponentType.vbext_ct_ClassModule)
                                iPrintCount += l_lComponentList.Count

                            Case EmbeddedStringTable.GetString(5253)

                                l_lComponentList = GetComponentsOfType(p_VBProj, vbext_ComponentType.vbext_ct_ActiveXDesigner)
                                iPrintCount += l_lComponentList.Count

                            Case EmbeddedStringTable.GetString(5272)

                                l_lComponentList = GetComponentsOfType(p_VBProj, vbext_ComponentType.vbext_ct_Document)
                                iPrintCount += l_lComponentList.Count

                            Case EmbeddedStringTable.GetString(5291)

                                l_lComponentList = GetComponentsOfType(p_VBProj, vbext_ComponentType.vbext_ct_StdModule)
                                iPrintCount += l_lComponentList.Count

                        End Select

                    Next


                    ' The printing pass fetches each type's components again rather than reusing
                    ' the first pass's lists.
                    For l = 0 To UBound(l_sListOfComponents)

                        Select Case l_sListOfComponents(CInt(l))
                            Case EmbeddedStringTable.GetString(5215)

                                l_lComponentList = GetComponentsOfType(p_VBProj, vbext_ComponentType.vbext_ct_MSForm)

                            Case EmbeddedStringTable.GetString(5226)

                                l_lComponentList = GetComponentsOfType(p_VBProj, vbext_ComponentType.vbext_ct_ClassModule)

                            Case EmbeddedStringTable.GetString(5253)

                                l_lComponentList = GetComponentsOfType(p_VBProj, vbext_ComponentType.vbext_ct_ActiveXDesigner)

                            Case EmbeddedStringTable.GetString(5272)

                                l_lComponentList = GetComponentsOfType(p_VBProj, vbext_ComponentType.vbext_ct_Document)

                            Case EmbeddedStringTable.GetString(5291)

                                l_lComponentList = GetComponentsOfType(p_VBProj, vbext_ComponentType.vbext_ct_StdModule)

                            Case Else

                                ' An unrecognised type name shows a critical message, and setting
                                ' the list to Nothing skips it without stopping the remaining
                                ' types.
                                PrintHelpers.ShowMessage(String.Format(PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(5306)), l_sListOfComponents(CInt(l))), "", MsgBoxStyle.Critical)

                                l_lComponentList = Nothing

                        End Select

                        If Not l_lComponentList Is Nothing Then

                            ' Without this setting, components stay in the order
                            ' GetComponentsOfType returns them.
                            If PrintHelpers.Config.ExportSettings.SortComponentsByName Then
                                l_Comparer = New ComponentNameComparer
                                l_lComponentList.Sort(l_Comparer)
                            End If

                            projTN = m_winSolutionExplorer.FindNodeByName(_leftTreeview.RootNode, CStr(PrintHelpers.FormatProjectLabel(p_VBProj)))

                            With m_winSolutionExplorer
                                ' The member and procedure node lists are reset for each type
                                ' group, before that group's components are printed.
                                .InitializeMemberNodeList()
                                .InitializeProcNodeList()
                            End With

                            For Each i_lComponent In l_lComponentList
                                l_VBComp = i_lComponent.Component

                                ' iPrintCount is passed twice, as the last two arguments, and
                                ' holds the total from the counting pass.
                                PreviewComponentCode(p_VBProj, l_VBComp, p_ICounter, p_FCounter, iPrintCount, iPrintCount)
                                ' iCount is not reset between type groups, so it gives a
                                ' component's position across the whole project, not within its
                                ' type.
                                m_winSolutionExplorer.GoToComponentAndSelect(p_VBProj.Name, iCount, iPrintCount, projTN)
                                iCount += 1

                                If PrintHelpers.IsPrintingActive Then
                                    Exit For
                                End If

                            Next

                            ' A final selection with the finished count updates the tree after the
                            ' last component of the group, or after a cancel.
                            m_winSolutionExplorer.GoToComponentAndSelect(p_VBProj.Name, iCount, iPrintCount, projTN)

                        End If

                    Next

                    If Not PrintHelpers.IsPrintingActive Then

                        ' The index is built only when it is enabled, its placement is FlowStop
                        ' and printing was not cancelled, and then only after every component has
                        ' been printed.
                        If PrintHelpers.Config.IndexSettings.OutputIndex And PrintHelpers.Config.IndexSettings.Placement = PrintHelpers.FlowKind.FlowStop Then

                            If PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentSelection Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentProcedure Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentComponent Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CurrentProject Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.CustomSelection Or PrintHelpers.Config.ProcedureSettings.ProcessingWhat = PrintHelpers.enProcessingWhat.AllProjects Then

                                ' The index goes into its own S1PrintDocument with the same page
                                ' setup, added to the multi-document after the code pages.
                                Dim m_d_S1PrintDocument1 As New S1PrintDocument(PrintHelpers.Config.FontManager, False)

                                ApplyPageSetup(m_d_S1PrintDocument1)


                                m_d_S1PrintDocument1.Body.Children.Add(_componentRenderer.BuildRenderArea(m_d_S1PrintDocument1))

                                Call m_S1MultiDocument.AddDocument(m_d_S1PrintDocument1, False)

                            End If
                        End If
                    End If

                End If
            End If
        End If

    End Sub

End Class
End Namespace
