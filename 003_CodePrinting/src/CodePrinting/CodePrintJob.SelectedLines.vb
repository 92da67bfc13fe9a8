' Turns checked items of a progress tree, or the lines selected in the active VBA code pane, into
' print-preview documents that are added to a shared multi-document. RenderCheckedNode walks the
' tree recursively and acts on the request kind. It hands the node, its project or its component
' to other routines, expands folder nodes, and builds a document itself only for requests that
' name a procedure. PrintSelectedLines builds one document from the editor selection. Both paths
' create _printDocument when it is Nothing and attach a fresh source renderer. They load
' _codeLines into _lineRenderer before any line is rendered, then finalise, call AddWatermark and
' AddReservedHeader, add the document and reset _printDocument to Nothing.
Imports C1.C1Preview
Imports C1.Util.Win
Imports BelveNex.PrintPreview
Imports BelveNexTools.Interop.VBAExtensibility
Imports System.IO.Packaging

Namespace CodePrinting

 Partial Friend Class CodePrintJob

  'Process the contents of the chosen Project and display it
  Private Sub RenderCheckedNode( _
  ByVal poTreeNode As BelveNex.Controls.TreeNode)

   ' Stays empty, so exceptions reported from this method carry no procedure name.
   Dim sThisProcedureName As String = ""

   ' The node's Tag must hold a PrintRequest; the cast runs before the Try, so a failure here is
   ' not covered by the reporting below.
   Dim oPrintRequest As PrintHelpers.PrintRequest = CType(poTreeNode.Tag, PrintHelpers.PrintRequest)

   Try
    PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(5315), "")

    ' These are fresh on each call, and each case that uses them sets its own starting values
    ' before passing them on.
    Dim iComponentsProcessed As Integer = 0
    Dim iNoOfComponentsPerProject As Integer = 0
    Dim iNoOfComponentsProcessed As Integer = 0
    Dim iTotalNoOfComponents As Integer = 0

    'Only draw items at current level if not drawn
    If poTreeNode.IsRendered = False Then

     'Decide whether to draw children
     If poTreeNode.CheckState = BelveNex.Controls.TreeNode.CheckBoxState.Indeterminate Then

      ' The guard tests the root of trwProgress, not this node; when this node has no children the
      ' loop simply runs zero times.
      If m_winSolutionExplorer.trwProgress.RootNode.hasChildren Then
       For Each oChildItem As BelveNex.Controls.TreeNode In poTreeNode.Children

        'Exit if cancel button hit
        If PrintHelpers.IsPrintingActive = True Then

         ' A True IsPrintingActive stops the walk before any further child; the same flag also
         ' ends the folder loop and the selected-lines loop.
         Exit For

        Else

         ' Inside this branch the parent is always Indeterminate, so only the child's IsRendered
         ' flag decides; the child's own check state is tested in the recursive call.
         If (poTreeNode.CheckState = BelveNex.Controls.TreeNode.CheckBoxState.Indeterminate _
         Or poTreeNode.CheckState = BelveNex.Controls.TreeNode.CheckBoxState.Checked) _
         And oChildItem.IsRendered = False Then

          RenderCheckedNode(oChildItem)

         End If

        End If

       Next

      End If

     Else

      ' Unchecked nodes fall through, so nothing is printed for them or their children.
      If poTreeNode.CheckState = BelveNex.Controls.TreeNode.CheckBoxState.Checked Then

       ' Every kind makes the progress display visible before delegating; only LevelFour renders a
       ' document inside this method.
       Select Case oPrintRequest.Kind

        Case PrintHelpers.ItemLevel.LevelOne

         With m_winSolutionExplorer
          .ProjectProgressVisibility = System.Windows.Visibility.Visible
          .ComponentProgressVisibility = System.Windows.Visibility.Visible
          .ChangeProgressStatus()
          .ChangeComponentProgressStatus()
         End With

         ProcessTreeNodes(poTreeNode)

        Case PrintHelpers.ItemLevel.LevelTwo

         Dim poVBProject As VBProject
         poVBProject = oPrintRequest.Project

         iComponentsProcessed = 1
         iNoOfComponentsPerProject = 0

         With m_winSolutionExplorer
          .ProjectProgressVisibility = System.Windows.Visibility.Visible
          .ComponentProgressVisibility = System.Windows.Visibility.Visible
          .ChangeProgressStatus()
          .ChangeComponentProgressStatus()
         End With

         PopulateProjectTree(poVBProject, _
         iComponentsProcessed, iNoOfComponentsPerProject)

        Case PrintHelpers.ItemLevel.LevelFive

         With m_winSolutionExplorer
          .ProjectProgressVisibility = System.Windows.Visibility.Visible
          .ComponentProgressVisibility = System.Windows.Visibility.Visible
          .ChangeProgressStatus()
          .ChangeComponentProgressStatus()
         End With

         ' Folder nodes render nothing themselves; each child goes back through RenderCheckedNode,
         ' so only checked or partly checked children produce output, and cancellation is tested
         ' after each child.
         Dim nodeList As List(Of BelveNex.Controls.TreeNode) = m_winSolutionExplorer.GetFolderChildNodes(poTreeNode)
         For Each poNode As BelveNex.Controls.TreeNode In nodeList
          RenderCheckedNode(poNode)
          If PrintHelpers.IsPrintingActive = True Then Exit For
         Next

        Case PrintHelpers.ItemLevel.LevelThree

         Dim oVBComponent As VBComponent = oPrintRequest.Component
         Dim oVBProject As VBProject = oPrintRequest.Project

         ' PreviewComponentCode receives the component and project from the request with counters
         ' 0, 0, 1 and 0.
         iNoOfComponentsProcessed = 0
         iTotalNoOfComponents = 0
         iComponentsProcessed = 1
         iNoOfComponentsPerProject = 0

         With m_winSolutionExplorer
          .ComponentProgressVisibility = System.Windows.Visibility.Visible
          .ChangeProgressStatus()
          .ChangeComponentProgressStatus()
         End With

         PreviewComponentCode(oVBProject, oVBComponent, _
         iComponentsProcessed, iNoOfComponentsPerProject, _
         iNoOfComponentsProcessed, iTotalNoOfComponents)

        Case PrintHelpers.ItemLevel.LevelFour

         'Ensure that module progress is displayed
         m_winSolutionExplorer.ChangeProgressStatus()

         ' Assigned between the two progress refreshes, so the component refresh that follows runs
         ' with this node set.
         m_winSolutionExplorer.NodeToShowProgress = poTreeNode

         m_winSolutionExplorer.ChangeComponentProgressStatus()

         Dim oVBComponent As VBComponent = oPrintRequest.Component
         Dim oVBProject As VBProject = oPrintRequest.Project

         With m_winSolutionExplorer
          .ComponentProgressVisibility = System.Windows.Visibility.Visible
          .ChangeProgressStatus()
          .ChangeComponentProgressStatus()
         End With

         ' A document is created only when none is pending, and page setup is applied only to a
         ' new one.
         If _printDocument Is Nothing Then

          _printDocument = New S1PrintDocument(PrintHelpers.Config.FontManager, False)

          ApplyPageSetup(_printDocument)

         End If

         ' A new renderer is always built over the current document, so renderer settings never
         ' carry over from an earlier job.
         _sourceRenderer = New S1RenderSourceCode(_printDocument)

         'Force property to false, since none of the methods used to set
         'properties reset this value
         _sourceRenderer.ProcessingMarkupLanguage = False

         _sourceRenderer.Trace = PrintHelpers.Config.TraceEnabled

         ' The renderer must exist first because it is passed into the preview setup; header and
         ' footer are then applied before any line is rendered.
         InitializePreview(_printDocument, _previewControl, _renderArea2, _sourceRenderer)

         ' Header and footer text come from PrintHelpers' active project and component, not from
         ' the request's project and component.
         ApplyPageHeaderFooter( _
         PrintHelpers.BuildProjectSummary(PrintHelpers.ActiveProject, PrintHelpers.ActiveComponent), _
         PrintHelpers.BuildDocumentInfo(PrintHelpers.ActiveProject, PrintHelpers.ActiveComponent), _
         0, False, True)

         _sourceRenderer.IndentSize = PrintHelpers.Config.Indent.IndentSpacing

         ValidateRegistration()

         ApplyFontStyle(BelveNex.PrintPreview.enFonts.PrintPreviewText_12_Bold)

         ' The line renderer reads the procedure list from Lines, so it must be set before any line
         ' is printed.
         _codeLines = GetProcedureList(oVBComponent, "")

         _lineRenderer.Lines = _codeLines

         PrintComponent(oVBProject, oVBComponent, oPrintRequest.Procedure)

         ' Completes the source lines before the page-level watermark and reserved header are
         ' attached.
         _sourceRenderer.FinaliseSourceCodeLines()

         AddWatermark(_printDocument)

         AddReservedHeader(_printDocument)

         ' Add Document to MultiDoccument
         m_S1MultiDocument.AddDocument(_printDocument, PrintHelpers.Config.PageSetup.Options.NewPagePerDocument)

         ' Clearing the field makes the next job build a new document; whether it starts on a new
         ' page was set by the NewPagePerDocument option passed above.
         _printDocument = Nothing

       End Select

      End If

     End If

    End If

   Catch oException As Exception
    ' Each recursion level has its own handler, so a failure under one child is reported there and
    ' its siblings are still visited.
    PrintHelpers.ReportException(oException, sThisProcedureName)
   Finally
    PrintHelpers.Log.ClearContext()
   End Try

  End Sub

  ''' <summary>
  ''' Reads both the selection and the line text from whichever code pane is active in the editor,
  ''' while poVBComponent only supplies the procedure list.
  ''' </summary>
  Private Sub PrintSelectedLines(ByVal poVBProject As VBProject, _
  ByVal poVBComponent As VBComponent)

   Dim sThisProcedureName As String = ""

   Dim lStartLine As Long
   Dim lStartColumn As Long
   Dim lEndLine As Long
   Dim lEndColumn As Long
   Dim sCodeLine As String
   Dim bContinue As Boolean
   ' Starts False and is passed to the line renderer for every selected line.
   Dim bLineState As Boolean = False

   Try
    PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(5352), "")

    Dim poCodePane As CodePane
    Dim poCodeModule As CodeModule
    poCodePane = PrintHelpers.VbeInstance.ActiveCodePane
    poCodeModule = poCodePane.CodeModule

    Dim lLine As Long
    Dim lNextLine As Long
    Dim sJoinedLine As String

    poCodePane.GetSelection( _
    lStartLine, lStartColumn, lEndLine, lEndColumn)

    ' A selection that starts and ends on the same line, including a bare cursor position, shows a
    ' warning and prints nothing.
    If lStartLine = lEndLine Then

     PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(5383), _
     EmbeddedStringTable.GetString(5392), MsgBoxStyle.Exclamation)

    Else

     ' As in the single-procedure path, a pending document is reused and page setup applies only
     ' to a new one.
     If _printDocument Is Nothing Then

      _printDocument = New S1PrintDocument(PrintHelpers.Config.FontManager, False)

      ApplyPageSetup(_printDocument)

     End If

     _sourceRenderer = New S1RenderSourceCode(_printDocument)

     'Force property to false, since none of the methods used to set
     'properties reset this value
     _sourceRenderer.ProcessingMarkupLanguage = False

     _sourceRenderer.Trace = PrintHelpers.Config.TraceEnabled

     InitializePreview(_printDocument, _previewControl, _renderArea2, _sourceRenderer)

     ApplyPageHeaderFooter( _
     PrintHelpers.BuildProjectSummary(PrintHelpers.ActiveProject, PrintHelpers.ActiveComponent), _
     PrintHelpers.BuildDocumentInfo(PrintHelpers.ActiveProject, PrintHelpers.ActiveComponent), _
     0, False, True)

     _sourceRenderer.IndentSize = PrintHelpers.Config.Indent.IndentSpacing

     ' Errors from here on are reported inside, so the cursor reset after the outer Finally still
     ' runs.
     Try

      ValidateRegistration()

      ApplyFontStyle(BelveNex.PrintPreview.enFonts.PrintPreviewText_12_Bold)

      _codeLines = GetProcedureList(poVBComponent, "")

      _lineRenderer.Lines = _codeLines

      System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

      _currentLine = 1

      PrintHelpers.PrintCopies = 1

      'Process each selected line in the code module
      For lLine = lStartLine To lEndLine

       ' Each selected line is rendered from its own raw text, so a continued statement still
       ' prints line by line; the join below only decides the last-statement flag.
       sCodeLine = poCodeModule.Lines(CInt(lLine), 1)

       bContinue = True

       sJoinedLine = ""

       ' Joins trimmed lines from lLine onward while the joined text still ends with the marker
       ' from string 5036, removing one trailing character each time. The loop stops at the first
       ' line that does not end with the marker, leaving lNextLine on that line. If every line up
       ' to lEndLine continues, the loop runs to completion and lNextLine ends at lEndLine + 1;
       ' either way the statement that reaches lEndLine is flagged as the last one.
       For lNextLine = lLine To lEndLine

        sJoinedLine &= Trim(poCodeModule.Lines(CInt(lNextLine), 1))

        If Not PrintHelpers.EndsWithText(sJoinedLine, EmbeddedStringTable.GetString(5036)) Then
         Exit For
        End If

        sJoinedLine = Left(sJoinedLine, Len(sJoinedLine) - 1)

       Next

       bContinue = PrintHelpers.EndsWithText(sJoinedLine, EmbeddedStringTable.GetString(5036))

       _lineRenderer.ProcessLine(CInt(lLine), sCodeLine, "", bLineState, _
       True, False, False, False, False, _exportOptions, True, lNextLine >= lEndLine)

       ' Cancellation is checked after each line, so the partial document is still finalised and
       ' added below.
       If PrintHelpers.IsPrintingActive Then
        Exit For
       End If

      Next

      _sourceRenderer.FinaliseSourceCodeLines()

      AddWatermark(_printDocument)

      AddReservedHeader(_printDocument)

      ' Add Document to MultiDoccument
      m_S1MultiDocument.AddDocument(_printDocument, False)

      ' The AddDocument call above passes False rather than the NewPagePerDocument option;
      ' clearing the field makes the next job start a new document.
      _printDocument = Nothing

     Catch oException As Exception
      PrintHelpers.ReportException(oException, sThisProcedureName)
     End Try

    End If

   Finally
    PrintHelpers.Log.ClearContext()
   End Try

   System.Windows.Input.Mouse.OverrideCursor = Nothing

  End Sub

  ''' <summary>
  ''' Adds a bordered six-row table as the page overlay of documents whose Reserved flag is set;
  ''' other documents are left unchanged, and any error is ignored so this never stops a print.
  ''' </summary>
  Private Sub AddReservedHeader(ByVal poPrintDocument_ As S1PrintDocument)

   Dim oRenderAreaOverlay As New C1.C1Preview.RenderArea

   PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(5457), "")

   Try

    With poPrintDocument_

     If .Reserved = True Then

      With CType(poPrintDocument_, C1PrintDocument)

       Dim oTable As New RenderTable
       ' Created as children of the document style, so each inherits from it and overrides only
       ' background, font and colour.
       Dim oStyleCopyrightTitle As Style = .Style.Children.Add()
       Dim oStyleCopyrightDate As Style = .Style.Children.Add()
       Dim oStyleCopyrightText As Style = .Style.Children.Add()

       With oStyleCopyrightTitle
        .BackColor = Color.WhiteSmoke
        .Font = New Font(EmbeddedStringTable.GetString(5508), 28)
        .TextColor = Color.Red
       End With

       With oStyleCopyrightDate
        .BackColor = Color.WhiteSmoke
        .Font = New Font(EmbeddedStringTable.GetString(5521), 10)
        .TextColor = Color.Red
       End With

       With oStyleCopyrightText
        .BackColor = Color.WhiteSmoke
        .Font = New Font(EmbeddedStringTable.GetString(5521), 8)
        .TextColor = Color.DarkSlateGray
       End With

       ' Position and widths are unit strings from the string table; rows 0 to 5 are filled in
       ' order, and rows 3 and 5 share the same text.
       With oTable
        .Y = EmbeddedStringTable.GetString(5532)
        .Width = EmbeddedStringTable.GetString(5571)
        .Cells(0, 0).RenderObject = New RenderText(EmbeddedStringTable.GetString(5580), oStyleCopyrightTitle)
        .Cells(1, 0).RenderObject = New RenderText(EmbeddedStringTable.GetString(5617), oStyleCopyrightText)
        .Cells(2, 0).RenderObject = New RenderText(EmbeddedStringTable.GetString(5698), oStyleCopyrightText)
        .Cells(3, 0).RenderObject = New RenderText(EmbeddedStringTable.GetString(5807), oStyleCopyrightText)
        ' Row 4 is the only one passed through ReverseString and the only one using the date
        ' style.
        .Cells(4, 0).RenderObject = New RenderText(PrintHelpers.ReverseString(EmbeddedStringTable.GetString(5812)), oStyleCopyrightDate)
        .Cells(5, 0).RenderObject = New RenderText(EmbeddedStringTable.GetString(5807), oStyleCopyrightText)
        .Cols(0).Width = EmbeddedStringTable.GetString(5857)
        .Style.FlowAlign = FlowAlignEnum.Far
        .Style.Padding.All = 0
        .Style.Spacing.All = 0
        .Style.TextAlignHorz = AlignHorzEnum.Center
        .Style.Borders.All = New C1.C1Preview.LineDef(New Unit(1, UnitTypeEnum.Point), Color.DarkGray)
       End With

       oRenderAreaOverlay.Children.Add(oTable)
       ' Replaces any overlay already on the layout; the overlay is drawn on the pages rather than
       ' flowing with the text.
       .PageLayout.Overlay = oRenderAreaOverlay

      End With

     End If

    End With

   Catch oException As Exception
    'Do nothing
   End Try

  End Sub

  ''' <summary>
  ''' Sets an image from the configured file as the document's page watermark. It skips this when
  ''' watermarks are off, the filename is blank or whitespace, or the cover sheet is being printed.
  ''' </summary>
  Private Sub AddWatermark(ByVal poS1PrintDocument As S1PrintDocument)

   Dim sThisProcedureName As String = ""

   Try
    PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(5864), "")

    ' Trim makes a whitespace-only filename count as blank; And evaluates both sides even when
    ' watermarks are off.
    If PrintHelpers.Config.Watermark.OutputWatermark _
    And Trim(PrintHelpers.Config.Watermark.WatermarkFilename) <> "" Then

     If Not (PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_COVERSHEET) Then

      With poS1PrintDocument

       Dim poRenderAreaWatermark As New C1.C1Preview.RenderArea
       Dim poRenderImageWatermark As New C1.C1Preview.RenderImage

       poRenderAreaWatermark.Width = EmbeddedStringTable.GetString(5895)
       poRenderAreaWatermark.Height = EmbeddedStringTable.GetString(5895)

       ' The image is registered under one fixed name only when absent, so repeated calls on the
       ' same document add it once and the RenderImage refers to it by name.
       If .Dictionary.IndexOfName(EmbeddedStringTable.GetString(5904)) < 0 Then .AddImage(EmbeddedStringTable.GetString(5904), PrintHelpers.Config.Watermark.WatermarkFilename)

       With poRenderImageWatermark
        .ImageName = EmbeddedStringTable.GetString(5904)
        .Style.FlowAlign = FlowAlignEnum.Far
        .Y = EmbeddedStringTable.GetString(5923)
        .X = EmbeddedStringTable.GetString(5980)
       End With

       poRenderAreaWatermark.Children.Add(poRenderImageWatermark)

       ' Replaces any watermark already set on the layout.
       .PageLayout.Watermark = poRenderAreaWatermark

      End With

     End If

    End If

   Catch oException As Exception
    ' Errors are reported, not rethrown, so callers go on to add the reserved header and the
    ' document.
    PrintHelpers.ReportException(oException, sThisProcedureName)
   End Try

  End Sub

 End Class

End Namespace
