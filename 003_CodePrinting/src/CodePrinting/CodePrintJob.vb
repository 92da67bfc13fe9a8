' Holds the state of one code-printing job and gathers its input from a VBA project:
' GetComponentsOfType lists a project's components, and GetProcedureList splits one component's
' code module into a declarations section followed by one entry per procedure section. The two
' RenderText overloads append source lines to the shared _sourceRenderer and hand back the
' resulting render object. Dispose releases the print document and both renderers, after which
' RenderTarget and RenderText have no renderer to use. Option Compare Text makes every string
' comparison here case-insensitive, including the Select Case token matching in ParseNestedValues.
Option Compare Text

Imports BelveNexTools.Interop.VBAExtensibility
Imports BelveNex.PrintPreview

Namespace CodePrinting
Friend Partial Class CodePrintJob
	Implements IDisposable

    Private Const CodeProcessorClassName As String = "clsCodeProcessor"

    Private _pageTitle As String
    Private _pageOffset As Long
    Private _pendingItems As New Collection
    Private _renderArea As S1RenderArea
    Private _totalLength As Long
    Private _pageCount As Integer
    Private _previewControl As S1PrintPreviewControl
    Private _currentStyle As C1.C1Preview.Style
    Private _renderDictionary As C1.C1Preview.Dictionary
    Private _exportOptions As PrintHelpers.IndentKind

    Private WithEvents m_fPreview As Global.VBAcodePrint.winPrintPreview

    Private _isLoaded As Boolean
    Private _selectedItem As Object
    Private _isBusy As Boolean
    Private _isCancelled As Boolean
    Private _componentList As New System.Windows.Controls.ListView
    Private _currentLine As Long
    Private _codeLines As New ArrayList
    Private _sortedSettings As New SortedList
    Private _indentLevel As Integer
    Private _componentRenderer As New PageIndex
    Private _isDirty As Boolean
    Private _exportPath As String
    Private _licenseStatus As PrintHelpers.ErrorKind
    Private _helpText As String = ""
    Private _footerText As String
    Private _documentTitle As String = ""
    Private _zoomFactor As Double
    Private _renderArea2 As S1RenderArea
    Private _footerRenderArea As S1RenderArea
    Private _bodyRenderArea As S1RenderArea
    Private _emptyRenderArea As S1RenderArea
    Private _sourceRenderer As S1RenderSourceCode
    Private _lineRenderer As SourceCodeRenderer
    Private _emptyRender As C1.C1Preview.RenderEmpty

    Private WithEvents m_S1MultiDocument As S1MultiDocument

    Private WithEvents m_frmPreview As Global.VBAcodePrint.winPrintPreview

    Private _printDocument As S1PrintDocument
    Private _secondDocument As S1PrintDocument
    Private _thirdDocument As S1PrintDocument
    Private _isPrinting As Boolean
    Private _stopwatch As New Stopwatch

    Private _leftTreeview As BelveNex.Controls.wpfTreeview

    Private _rightTreeview As BelveNex.Controls.wpfTreeview

    Private _queuedItems As New Collection

    Private WithEvents m_winGenerateProgress As Global.VBAcodePrint.GenerateProgressWindow

    Private _isLicenseChecked As Boolean
    Private _isDisposed As Boolean

    Private WithEvents m_winSolutionExplorer As VBAcodePrint.SolutionExplorerWindow

#Region "Object Events"
    ''' <summary>
    ''' Two of this object's events are wired up below: CheckRegistration feeds _zoomFactor and
    ''' PassWord feeds _helpText.
    ''' </summary>
    Private WithEvents m_CheckRegistration As LicenseChecker


    ''' <summary>
    ''' The Short argument widens to the Double field; the ByRef parameter is only read, never
    ''' written back.
    ''' </summary>
    Private Sub SetZoomFactor(ByRef c_iZoomFactor As Short) Handles m_CheckRegistration.CheckRegistration
        _zoomFactor = c_iZoomFactor
    End Sub

    Private Sub SetHelpText(ByRef c_sHelpText As String) Handles m_CheckRegistration.PassWord
        _helpText = c_sHelpText
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so _licenseStatus changes only when this is called directly.
    ''' </summary>
    Private Sub SetPrintOptions(ByRef c_enStatus As PrintHelpers.ErrorKind)
        _licenseStatus = c_enStatus
    End Sub

#End Region

    ''' <summary>
    ''' Follows the standard dispose pattern; suppressing finalization is allowed because all
    ''' cleanup happens in Dispose(True).
    ''' </summary>
    Friend Sub Dispose()
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The explicit interface member forwards to the Friend Dispose, so both entry points share one
    ''' cleanup path.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        Me.Dispose()
    End Sub

    'added to support IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The _isDisposed guard makes repeated calls no-ops; the flag is set even when disposing
        ' is False.
        If Not _isDisposed Then
            If disposing Then

                ' Only _printDocument, _lineRenderer and _sourceRenderer get a Dispose call; the
                ' render areas are merely released by setting them to Nothing.
                If Not (_printDocument Is Nothing) Then
                    _printDocument.Dispose()
                    _printDocument = Nothing
                End If

                If Not (_emptyRenderArea Is Nothing) Then
                    _emptyRenderArea = Nothing
                End If

                If Not (_renderArea Is Nothing) Then
                    _renderArea = Nothing
                End If

                If Not (_lineRenderer Is Nothing) Then
                    _lineRenderer.Dispose()
                    _lineRenderer = Nothing
                End If

                If Not (_renderArea2 Is Nothing) Then
                    _renderArea2 = Nothing
                End If

                If Not (_sourceRenderer Is Nothing) Then
                    _sourceRenderer.Dispose()
                    _sourceRenderer = Nothing
                End If
            End If
        End If
        _isDisposed = True
    End Sub


#Region "Code Processing Code"

    ''' <summary>
    ''' Returns one ProcedureInfo per section. The first entry is always the declarations block. A
    ''' module without code yields an empty list.
    ''' </summary>
    Friend Function GetProcedureList(ByVal oVBComponent As VBComponent, _
    Optional sModuleName As String = "") As ArrayList

        Dim intLine As Integer
        Dim lngDeclarationLine As Integer
        Dim lngDeclarationLineCount As Integer
        Dim oLine As ProcedureInfo
        Dim strLine As String

        '' Collection to hold formatted module code for Code Render
        Dim colModuleLines As New ArrayList

        Dim lngBodyLine As Integer
        Dim lngEndingLine As Integer
        Dim o_enSectionKind As PrintHelpers.SectionKind
        Dim lngProcLineCount As Integer
        Dim lngStartLine As Integer
        Dim strProcType As String = ""
        Dim strProcKey As String = ""

        colModuleLines.Clear()

        Dim ctlProcedures As CodeModuleReader
        Dim vbeCodeModule As CodeModule = oVBComponent.CodeModule

        oLine = New ProcedureInfo
        ' A module without code skips everything below, so the empty list is returned and the
        ' ProcedureInfo built above is never added.
        If PrintHelpers.HasCode(oVBComponent.CodeModule) Then

            lngDeclarationLineCount = vbeCodeModule.CountOfDeclarationLines + 1

            lngDeclarationLine = vbeCodeModule.CountOfDeclarationLines

            ctlProcedures = New CodeModuleReader(oVBComponent.CodeModule)

            Dim lngLastLine As Long

            With oLine
                ' Command 100 with Kind SectionUnknown marks this entry as the placeholder that a
                ' real procedure found at the same start line will replace.
                .Command = 100
                .BodyLine = 1
                .EndLine = lngDeclarationLine
                .StartLine = 1
                .LineCount = lngDeclarationLineCount
                .Name = "Declarations"
                .Kind = PrintHelpers.SectionKind.SectionUnknown
                .Key = EmbeddedStringTable.GetString(1667)
            End With

            colModuleLines.Add(oLine)

            intLine = lngDeclarationLineCount
            lngLastLine = vbeCodeModule.CountOfLines

            Do Until intLine > lngLastLine

                strLine = ""

                ' TryGetProcedureInfo fills the ByRef variables; strLine is reset before each call
                ' so a failed lookup does not carry an old name forward.
                If (ctlProcedures.TryGetProcedureInfo(oVBComponent.CodeModule, _
                            intLine, strLine, o_enSectionKind, _
                            strProcKey, strProcType, lngStartLine, _
                            lngEndingLine, lngBodyLine, lngProcLineCount)) Then

                    oLine = New ProcedureInfo

                    With oLine
                        .BodyLine = lngBodyLine
                        .EndLine = lngEndingLine
                        .Kind = o_enSectionKind
                        .Key = strProcKey
                        .LineCount = lngProcLineCount
                        .LineCount = lngProcLineCount
                        .Name = strLine
                        .Command = CInt(PrintHelpers.ParseCommand(strProcType))
                        .StartLine = lngStartLine
                    End With

                    If (PrintHelpers.ContainsStartLine(colModuleLines, CInt(oLine.StartLine))) Then
                        Dim oFoundLine As ProcedureInfo = PrintHelpers.FindByStartLine(colModuleLines, CInt(oLine.StartLine))
                        If (oFoundLine.Kind = PrintHelpers.SectionKind.SectionUnknown) Then
                            colModuleLines.Remove(oFoundLine)
                            colModuleLines.Add(oLine)
                        Else
                            colModuleLines.Clear()
                            With oLine
                                .Command = 100
                                .BodyLine = 1
                                .EndLine = oVBComponent.CodeModule.CountOfLines
                                .StartLine = 1
                                .LineCount = lngDeclarationLineCount
                                .Name = "Code"
                                .Kind = PrintHelpers.SectionKind.SectionUnknown
                                .Key = EmbeddedStringTable.GetString(1667)
                            End With
                            colModuleLines.Add(oLine)

                            Exit Do
                        End If
                    Else
                        colModuleLines.Add(oLine)
                    End If

                End If

                If (intLine >= lngEndingLine + 1) Then
                    intLine += 1
                Else
                    intLine = lngEndingLine + 1
                End If

            Loop

        End If

        vbeCodeModule = Nothing

        ' Sorting applies to every entry, the declarations entry included, so its position after
        ' the sort depends on ComponentSortComparer.
        If PrintHelpers.Config.ExportSettings.SortMembersByName Then
            Dim objSortComparer As New ComponentSortComparer(True)
            colModuleLines.Sort(objSortComparer)
        End If
        Return colModuleLines

    End Function

    ''' <summary>Return a list of project component information</summary>
    ''' <param name="vbProj">Visual Basic Project</param>
    ''' <param name="vbComponentType">Type of component to return; 0 returns all components</param>
    ''' <returns>A list of project component name, type and the VBComponent</returns>
    Private Function GetComponentsOfType(vbProj As VBProject, vbComponentType As vbext_ComponentType) As ArrayList

        Dim vbCodeModule As VBComponent
        Dim oColComponents As New ArrayList

        Dim c_objModuleInfo As ComponentInfo
        Dim bInclude As Boolean

        For Each vbCodeModule In vbProj.VBComponents

            ' Case 0 is tested first, so a zero filter includes every component whatever its Type.
            Select Case vbComponentType
                Case 0
                    bInclude = True
                Case vbCodeModule.Type
                    bInclude = True
                Case Else
                    bInclude = False
            End Select

            If bInclude Then
                c_objModuleInfo = New ComponentInfo

                With c_objModuleInfo
                    .ComponentName = vbCodeModule.Name
                    .ComponentType = vbCodeModule.Type
                    .Component = vbCodeModule
                    ' DisplayName is read late-bound; any failure leaves it empty, so components
                    ' without that property are still listed.
                    Try
                        .DisplayName = CStr(CallByName(vbCodeModule, EmbeddedStringTable.GetString(2124), CallType.Get))
                    Catch ex As Exception
                        .DisplayName = ""
                    End Try
                End With

                oColComponents.Add(c_objModuleInfo)
            End If

        Next

        Return oColComponents

    End Function

    ''' <summary>
    ''' Walks the text token by token with a depth counter. The opening token raises the depth and
    ''' is never kept. The closing token lowers it and stops at depth 0. A third token stops at
    ''' once. Other tokens are kept only while the depth is above 0. For opener, a, opener, b,
    ''' closer, closer the kept text is a, b, closer. A closer at depth 0 drives the depth to -1 and
    ''' the walk continues.
    ''' </summary>
    Private Sub ParseNestedValues(ByVal intIndex As Integer, ByVal sText As String, _
                    ByRef oDictionary As C1.C1Preview.Dictionary, _
                    ByVal sStartKey As String, ByVal sEndKey As String)

        Dim sToken As String
        Dim sResult As String = ""
        Dim sRemaining As String = sText
        Dim intDepth As Integer = 0

        Do
            sToken = PrintHelpers.ShiftFirstChar(sRemaining)

            Select Case sToken
                Case EmbeddedStringTable.GetString(2141)
                    Exit Do
                Case EmbeddedStringTable.GetString(2144)
                    intDepth -= 1
                    If intDepth = 0 Then
                        Exit Do
                    End If
                    sResult &= sToken
                Case EmbeddedStringTable.GetString(266)
                    intDepth += 1
                Case Else
                    If intDepth > 0 Then sResult &= sToken
            End Select
        Loop

        ' A count of -1 with CompareMethod.Text removes every occurrence of each substring,
        ' ignoring case.
        sResult = Replace(sResult, EmbeddedStringTable.GetString(2147), "", 1, -1, CompareMethod.Text)
        sResult = Replace(sResult, EmbeddedStringTable.GetString(2160), "", 1, -1, CompareMethod.Text)
        sResult = Replace(sResult, EmbeddedStringTable.GetString(2173), "", 1, -1, CompareMethod.Text)

    End Sub

#End Region

    ''' <summary>
    ''' Returns the line renderer directly; after Dispose this is Nothing.
    ''' </summary>
    Friend ReadOnly Property RenderTarget As SourceCodeRenderer
        Get
            Return _lineRenderer
        End Get
    End Property

    Private Function RenderText(ByVal sLine As String) As C1.C1Preview.RenderObject

        Dim sErrMsg As String = ""
        ' RenderEmpty is the fallback result whenever no text is appended or an exception occurs.
        Dim oRender As C1.C1Preview.RenderObject = New C1.C1Preview.RenderEmpty

        Try
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(2225), "")

            ' Text is appended with the job's current style, and only while printing is not
            ' active.
            Select Case PrintHelpers.IsPrintingActive
                Case False
                    oRender = _sourceRenderer.AppendText(sLine, _currentStyle)
            End Select
        Catch ex As Exception
            ' Exceptions are reported and swallowed, so callers always get a render object back.
            PrintHelpers.ReportException(ex, sErrMsg)
        End Try

        Return oRender

    End Function


    Private Function RenderText(ByVal sLine As String, ByVal s1Style As C1.C1Preview.Style) As C1.C1Preview.RenderObject

        Dim sErrMsg As String = ""
        Dim oRender As C1.C1Preview.RenderObject = New C1.C1Preview.RenderEmpty

        Try
            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(2225), "")

            ' An empty line returns straight from the argument-less AppendText, bypassing the
            ' IsPrintingActive check below, so blank lines are appended even while printing is
            ' active.
            Select Case sLine
                Case ""
                    Return _sourceRenderer.AppendText()
            End Select

            ' Non-empty lines use the caller's style instead of _currentStyle, under the same
            ' printing-active rule as the one-argument overload.
            If Not PrintHelpers.IsPrintingActive Then oRender = _sourceRenderer.AppendText(sLine, s1Style)
        Catch ex As Exception
            PrintHelpers.ReportException(ex, sErrMsg)
        End Try

        Return oRender

    End Function


End Class
End Namespace
