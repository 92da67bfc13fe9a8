' Manages the tree of VBA components for a code-print job, the preview and progress windows, and
' the registration check. Recursive tree helpers reset, mark or search nodes whose Tag holds a
' PrintRequest, and ExpandComponentNode fills a component's node only when it is needed. Handlers
' on the multi-page document open a progress window when generation starts, update it during
' pagination and close it at the end; they share _pageOffset and the PrintHelpers cancel flags.
' ValidateRegistration reads the stored registration values and calls GetLicenseStatus, which runs
' RegisterLicense before checking blocked patterns and the assembly version. The resulting
' IsDebugMode flag decides whether ShowOptionsDialog opens its window.
Imports BelveNex.PrintPreview
Imports BelveNexTools.Interop.VBAExtensibility

Namespace CodePrinting
    Partial Friend Class CodePrintJob
        Implements IDisposable

        'Member variables
        '--------------------------------------------------

        'Licence checker

        'BelveNex library objects

        Private Sub ClearNodeStateTree(ByVal node As BelveNex.Controls.TreeNode)
            'Rescue state in case of unforseen error
            Dim strFn As String = ""
            ' Each node's Tag is expected to hold a PrintRequest; if the cast fails, the exception
            ' is caught below and this node's children are not visited.
            Dim objUserState As PrintHelpers.PrintRequest

            Try
                ' The log context is set again on every recursive call, so it names this routine
                ' for the whole walk.
                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(2900), "")

                'Restore user state
                objUserState = CType(node.Tag, PrintHelpers.PrintRequest)

                ' Clearing Item and Queried makes the node look unqueried, so a later expand loads
                ' its data again instead of reusing the old result.
                objUserState.Item = Nothing
                objUserState.Queried = False 'Reset query
                ' The request is written back to Tag so the reset holds even if PrintRequest is a
                ' value type, because CType would then return a copy.
                node.Tag = objUserState

                'Prepare for another expand for this node
                '-------------------------------------------------
                For Each l_ChildNode As BelveNex.Controls.TreeNode In node.Children
                    ' Depth-first recursion resets every descendant; an exception in a child is
                    ' caught inside that child's own call, so its siblings are still visited.
                    ClearNodeStateTree(l_ChildNode)
                Next

            Catch ex As Exception
                ' The error is logged and swallowed rather than rethrown, so callers never see a
                ' failure from the reset.
                PrintHelpers.ReportException(ex, strFn)

            End Try
        End Sub
        Private Sub ApplyPageHeaderFooter(ByVal strPageHeaderCenter As String, ByVal strPageHeaderLeft As String, ByVal lPageHeaderHeight As Integer, ByVal bPageHeaderLine As Boolean, ByVal bPrintOnFirstPage As Boolean)
            ' Forwards the header settings unchanged to the print document, which applies them to
            ' the pages it produces.
            _printDocument.SetPageHeaderFooter(strPageHeaderCenter, strPageHeaderLeft, lPageHeaderHeight, bPageHeaderLine, bPrintOnFirstPage)
        End Sub
        ''' <summary>
        ''' Get the preview style for the font of a tree view item
        ''' </summary>
        ''' <param name="l_enFont">Font's name of item in tree view</param>
        ''' <remarks></remarks>
        Private Sub ApplyFontStyle(ByVal l_enFont As enFonts)
            ' The style looked up for this font replaces the previous one in _currentStyle, so the
            ' most recent call decides the style in use.
            _currentStyle = _printDocument.getStyle(l_enFont)
        End Sub
        ''' <summary>
        ''' Expand treenode item of a VBA component
        ''' </summary>
        ''' <param name="l_Project">VBProject of the component</param>
        ''' <param name="l_Component">VBComponent of VBA (module, form, document)</param>
        ''' <returns>Return expanded or not</returns>
        ''' <remarks></remarks>
        Private Function ExpandComponentNode(ByVal l_Project As VBProject, ByVal l_Component As VBComponent) As Boolean

            ' strFn stays empty and is passed to ReportException as the function name.
            Dim strFn As String = ""
            'Default return value (not expanded)
            Dim l_blnExpanded As Boolean = False

            Try
                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(2935), "")

                '-------------------------------------------------
                'Expand node
                '-------------------------------------------------

                'Find node for target VBA file
                Dim l_TreeNode As BelveNex.Controls.TreeNode
                ' The node is located by the formatted component name under the right tree's root.
                ' If no node is found, l_TreeNode is Nothing, the next line throws, and the
                ' function returns False.
                l_TreeNode = m_winSolutionExplorer.FindNodeByName(_rightTreeview.RootNode, CStr(PrintHelpers.FormatComponentName(l_Project, l_Component)))

                'If this branch has children, expand
                If l_TreeNode.hasChildren = True Then
                    ' Population happens only once per node; if the node is already populated, the
                    ' result stays False even though it has children.
                    If Not l_TreeNode.isPopulated Then

                        'Remove dummy node
                        If (l_TreeNode.FirstChildNode.IsDummy) Then
                            ' An unpopulated node carries a placeholder first child so that it
                            ' shows an expander; it is removed before the real children are added.
                            l_TreeNode.Children.RemoveAt(0)
                        End If

                        'Not populated: populate (recursive)
                        l_blnExpanded = True 'Flag
                        ' The flag is set before PopulateNode runs, so True is returned even if
                        ' population throws after this point.
                        m_winSolutionExplorer.PopulateNode(l_TreeNode)

                    End If

                End If

            Catch ex As Exception
                PrintHelpers.ReportException(ex, strFn)

            End Try
            ' Returns True only when this call populated the node, and False when there was
            ' nothing to do or an error occurred.
            Return l_blnExpanded
        End Function
        ''' <summary>
        ''' Does the same reset as ClearNodeStateTree, but without logging or a Try block, so any
        ''' cast or access error reaches the caller.
        ''' </summary>
        Private Sub ClearNodeState(ByVal node As BelveNex.Controls.TreeNode)
            Dim objUserState As PrintHelpers.PrintRequest

            'Restore user state
            objUserState = CType(node.Tag, PrintHelpers.PrintRequest)

            ' Clearing Item and Queried lets the next expand query this node again.
            objUserState.Item = Nothing
            objUserState.Queried = False 'Reset query
            ' Writing the request back keeps the change even if PrintRequest is a value type.
            node.Tag = objUserState

            'Prepare for another expand for this node
            '-------------------------------------------------
            For Each l_ChildNode As BelveNex.Controls.TreeNode In node.Children
                ' Recurses into every child, so the whole subtree below the node is reset.
                ClearNodeState(l_ChildNode)
            Next
        End Sub
        ''' <summary>
        ''' Set IsRendered is true to display green icon in the treeview
        ''' </summary>
        ''' <param name="node">One node of treeview</param>
        ''' <remarks></remarks>
        Private Sub RenderNodeTree(ByVal node As BelveNex.Controls.TreeNode)
            'Rescue state in case of unforseen error
            Dim strFn As String = ""

            ' Errors are reported and not rethrown, so one failing node ends the marking of its
            ' own subtree only.
            Try
                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(3012), "")

                If node IsNot Nothing Then
                    ' IsRendered is set on the node and then on each descendant through the
                    ' recursion below.
                    node.IsRendered = True ' Set IsRendered = True Green
                End If

                ' This check covers Children but not node; a Nothing node therefore throws here
                ' and lands in the Catch block.
                If node.Children IsNot Nothing Then
                    For Each l_ChildNode As BelveNex.Controls.TreeNode In node.Children
                        RenderNodeTree(l_ChildNode)
                    Next
                End If

            Catch ex As Exception
                PrintHelpers.ReportException(ex, strFn)

            End Try
        End Sub
        ''' <summary>
        ''' Show the options dialog when the preview is ready
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ShowOptionsDialog() Handles m_fPreview.Ready
            ' The cancel flag is set before the check, so it is True after every Ready event,
            ' whether or not the window is shown.
            PrintHelpers.IsCancelled = True
            ' The window opens only when a project is active and IsDebugMode, which
            ' ValidateRegistration sets, is False.
            If Not PrintHelpers.ActiveProject Is Nothing Then
                If Not PrintHelpers.IsDebugMode Then
                    Dim l_Options As New VBAcodePrint.AboutWindow
                    ' ShowDialog is modal, so this handler returns only after the user closes the
                    ' window.
                    l_Options.ShowDialog()
                    l_Options = Nothing
                End If
            End If

        End Sub
        ''' <summary>
        ''' Runs when document generation ends and undoes StartProgressWindow: it closes the window
        ''' and resets the page counter for the next run.
        ''' </summary>
        Private Sub OnProgressClosed(sender As Object, e As EventArgs) Handles m_S1MultiDocument.DocumentEnded

            m_winGenerateProgress.Close()
            PrintHelpers.IsCancelled = True
            PrintHelpers.IsCancelled = True

            ' The counter is reset here so the next run begins again at an update, because 0 Mod
            ' 1000 is 0.
            _pageOffset = 0

        End Sub

        ''' <summary>
        ''' Runs before generation starts, so the window and _pageTitle already exist when
        ''' LongOperation events arrive.
        ''' </summary>
        Private Sub StartProgressWindow(sender As Object, e As EventArgs) Handles m_S1MultiDocument.DocumentStarting

            m_winGenerateProgress = New VBAcodePrint.GenerateProgressWindow
            _pageOffset = 0

            ' _pageTitle is used later as a format string, where {0} receives the completion
            ' value.
            _pageTitle = PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(3057))
            m_winGenerateProgress.Show()

        End Sub
        ''' <summary>
        ''' Runs repeatedly while the document is being generated; calls made during other busy
        ''' states are ignored.
        ''' </summary>
        Private Sub OnLongOperationProgress(sender As Object, e As C1.C1Preview.LongOperationEventArgs) Handles m_S1MultiDocument.LongOperation

            'This event is called during pagination to show and update the progress/cancel window

            If (m_S1MultiDocument.BusyState = C1.C1Preview.BusyStateEnum.Generating) Then
                If Not (m_winGenerateProgress Is Nothing) Then
                    ' The cancel flag is cleared on each progress event, so it stays False while
                    ' generation is running.
                    PrintHelpers.IsCancelled = False

                    'Update label every 1000 pages, each time would just flicker and be overkill
                    If (_pageOffset Mod 1000 = 0) Then 'every 1000 pages
                        If PrintHelpers.Labels IsNot Nothing Then
                            ' e.Complete is used both as the text argument and as the bar value,
                            ' converted to Single through Decimal.
                            m_winGenerateProgress.ProgressValue(String.Format(_pageTitle, e.Complete), Convert.ToSingle(CDec(e.Complete)))
                        End If
                    End If
                    _pageOffset = _pageOffset + 1

                    'Handle cancel request
                    If (m_winGenerateProgress.Cancelled = True) Then
                        ' Setting Cancel on the document asks the generator to stop; DocumentEnded
                        ' then closes the window.
                        m_S1MultiDocument.Cancel = True
                        PrintHelpers.IsPrintingActive = True
                    End If

                End If
            End If

        End Sub
        ''' <summary>
        ''' Sets the shared flag whenever the explorer raises Cancelled, whatever the value of
        ''' wasCancelled.
        ''' </summary>
        Private Sub SetCancelRequested(ByVal wasCancelled As Boolean) Handles m_winSolutionExplorer.Cancelled
            PrintHelpers.IsPrintingActive = True
        End Sub
        ''' <summary>
        ''' Despite its name, this handler runs when the preview is unloaded and clears the _isDirty
        ''' flag.
        ''' </summary>
        Private Sub OnTreeItemSelected(sender As Object, e As System.Windows.RoutedEventArgs) Handles m_fPreview.Unloaded
            _isDirty = False
        End Sub
        'Find treeNode for VBA node
        Friend Function FindNodeByComponent(ByVal node As BelveNex.Controls.TreeNode, ByVal component As VBComponent) As BelveNex.Controls.TreeNode
            Dim l_NodeData As PrintHelpers.PrintRequest

            l_NodeData = CType(node.Tag, PrintHelpers.PrintRequest)

            'Find
            If l_NodeData.Component Is component Then
                Return node
            Else
                For Each l_Child As BelveNex.Controls.TreeNode In node.Children
                    Dim l_Result As BelveNex.Controls.TreeNode
                    l_Result = FindNodeByComponent(l_Child, component)
                    If Not l_Result Is Nothing Then
                        Return l_Result
                    End If
                Next
                ' Reached only after every child subtree has returned Nothing.
                Return Nothing
            End If

        End Function
        ''' <summary>
        ''' Works like FindNodeByComponent, but matches the PrintRequest Key against the given text
        ''' and returns the first match in pre-order.
        ''' </summary>
        Private Function FindNodeByName(ByVal node As BelveNex.Controls.TreeNode, ByVal strTextBox_Value As String) As BelveNex.Controls.TreeNode
            Dim l_NodeData As PrintHelpers.PrintRequest

            l_NodeData = CType(node.Tag, PrintHelpers.PrintRequest)

            'Find
            If l_NodeData.Key = strTextBox_Value Then
                Return node
            Else
                For Each l_Child As BelveNex.Controls.TreeNode In node.Children
                    Dim l_Result As BelveNex.Controls.TreeNode
                    l_Result = FindNodeByName(l_Child, strTextBox_Value)
                    If Not l_Result Is Nothing Then
                        Return l_Result
                    End If
                Next
                Return Nothing
            End If

        End Function
        Private Sub RegisterLicense(ByVal UserEnteredRegistrationNo As String, ByVal ProductRelease As String)
            ' Checking ProductRelease's info
            Dim l_Validator As New LicenseValidator
            ' Because the handler below is declared with Handles m_CheckRegistration, assigning
            ' the field connects SetDocumentTitle for the length of the CheckRegInfo call.
            m_CheckRegistration = New LicenseChecker
            'For Checking REG & REL & receiving REL value
            m_CheckRegistration.CheckRegInfo(UserEnteredRegistrationNo, ProductRelease)
            ' Setting the field to Nothing disconnects its event handler and releases the checker
            ' after one check.
            m_CheckRegistration = Nothing

        End Sub
        ''' <summary>
        ''' Sets PrintHelpers.IsDebugMode from the stored registration. It starts as False and
        ''' becomes True only through one of the two licence cases below.
        ''' </summary>
        Private Sub ValidateRegistration()
            'Rescue state in case of unforseen error
            Dim strFn As String = ""
            Dim strUserRegistration As String = ""
            Dim strUserProductRelease As String = ""
            ' The three values are trimmed, so a value made only of spaces counts as empty in the
            ' checks below.
            Dim strAmendString As String
            Dim storedAmendVersion As PrintHelpers.ErrorKind

            Try
                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(2192), EmbeddedStringTable.GetString(3066), "")

                'Get the registration items from the settings
                strUserRegistration = Trim(PrintHelpers.Config.Registration._authorText)
                strUserProductRelease = Trim(PrintHelpers.Config.Registration._titleText)
                strAmendString = Trim(PrintHelpers.Config.Registration._versionText)

                'Default (not registered)
                PrintHelpers.IsDebugMode = False

                PrintHelpers.Log.LogMessage(String.Format(EmbeddedStringTable.GetString(3083), PrintHelpers.IsDebugMode))

                ' If no product release is stored, no check runs and IsDebugMode stays False.
                If Not strUserProductRelease = "" Then

                    Select Case GetLicenseStatus(strUserRegistration, strUserProductRelease)
                        ' This status sets the flag at once, with no further key check.
                        Case PrintHelpers.ErrorKind.ErrorSix006
                            PrintHelpers.IsDebugMode = True

                        Case PrintHelpers.ErrorKind.ErrorSix007
                            ' For this status an empty amendment string leaves the flag False; a
                            ' non-empty one must also pass CheckRegistrationKey.
                            If strAmendString = "" Then
                            Else
                                If (CheckRegistrationKey(strUserRegistration, Trim(strAmendString), storedAmendVersion)) Then
                                    PrintHelpers.IsDebugMode = True
                                End If
                            End If

                        Case Else
                            PrintHelpers.IsDebugMode = False
                    End Select
                End If

            Catch ex As Exception
                PrintHelpers.ReportException(ex, strFn)

            End Try

        End Sub
        ''' <summary>
        ''' Check the registration number against blocked keys and the application's version
        ''' </summary>
        ''' <param name="REG">Registration number</param>
        ''' <param name="PRE">Product release</param>
        ''' <returns>Licence status, or Nothing if the registration does not match</returns>
        ''' <remarks></remarks>
        Private Function GetLicenseStatus(ByVal REG As String, ByVal PRE As String) As PrintHelpers.ErrorKind

            ' The status and help text are reset before RegisterLicense runs, so values from an
            ' earlier call are not reused.
            _licenseStatus = PrintHelpers.ErrorKind.ErrorUnknown
            _helpText = ""

            RegisterLicense(REG, PRE)
            Dim l_blnFound As Boolean = False
            Dim l_intcounter As Integer
            Dim i As Integer

            ' The key bytes and patterns come from PrintHelpers; each pattern is decrypted below
            ' before it is compared.
            Dim l_KeyBytes As Byte() = PrintHelpers.KeyBytes
            Dim strAKeys As String() = PrintHelpers.GetSearchPatterns()

            Dim tmpKey As Char()

            Dim strKeyChars() As Char = REG.ToCharArray()

            ' Each decrypted pattern is compared with REG character by character, but only when
            ' both have the same length.
            For l_intcounter = 0 To strAKeys.Length - 1
                tmpKey = StringCipher.Decrypt(strAKeys(l_intcounter), l_KeyBytes, PrintHelpers.SectionTitle, PrintHelpers.DefaultExtension).ToCharArray()
                If tmpKey.Length = REG.Length Then 'is of correct length look for sub-string
                    l_blnFound = True
                    For i = 0 To tmpKey.Length - 1
                        If Not strKeyChars(i) = tmpKey(i) Then
                            ' One differing character clears the flag, yet later patterns of the
                            ' same length reset it to True, so l_blnFound reflects the last
                            ' pattern of matching length.
                            l_blnFound = False
                        Else
                        End If
                    Next
                End If
            Next

            ' Checking Version
            If l_blnFound Then
                ' For an enum return type, Nothing is the enum's zero value, which is also the
                ' result for every mismatch below.
                Return Nothing ' Blocked registration
            ElseIf _helpText Is Nothing Then
                Return Nothing ' Register not match
            Else
                ' The help text must split on dashes into exactly five parts, and the third part
                ' must be four hexadecimal digits.
                Dim REGArray() As String = _helpText.Split(New Char() {"-"c})
                If Not (REGArray.Length = 5) Then
                    Return Nothing ' Register not match
                Else
                    Dim strVersion As String = REGArray(2)
                    If Not (strVersion.Length = 4) Then
                        Return Nothing ' Register not match
                    Else
                        ' The four digits give two-digit major and minor numbers; for example,
                        ' 010A gives major 1 (hex 01) and minor 10 (hex 0A).
                        Dim intMajorVersion As Integer = Int32.Parse(strVersion.Substring(0, 2), System.Globalization.NumberStyles.HexNumber)
                        Dim intMinorVersion As Integer = Int32.Parse(strVersion.Substring(2), System.Globalization.NumberStyles.HexNumber)
                        Dim x As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
                        ' The stored status is returned only when both numbers equal the executing
                        ' assembly's major and minor version.
                        If (intMajorVersion = x.Version.Major And intMinorVersion = x.Version.Minor) Then
                            Return _licenseStatus
                        Else
                            Return Nothing ' May be incorrect application's version
                        End If
                    End If
                End If
            End If

        End Function
        Private Function CheckRegistrationKey(ByVal REG As String, ByVal AmendString As String, ByRef enStatus As PrintHelpers.ErrorKind) As Boolean
            Dim l_Validator As New LicenseValidator
            Dim l_dtExpiry As DateTime
            Dim l_shtDays As Short

            ' The amendment string is tried with two different embedded values; because Or is used
            ' instead of OrElse, both calls always run, and one success is enough.
            If l_Validator.TryReadLicense(AmendString, EmbeddedStringTable.GetString(3110), REG, 6004, l_dtExpiry, l_shtDays) Or l_Validator.TryReadLicense(AmendString, EmbeddedStringTable.GetString(3207), REG, 6004, l_dtExpiry, l_shtDays) Then
                enStatus = PrintHelpers.ErrorKind.ErrorSix007
            Else
                enStatus = PrintHelpers.ErrorKind.ErrorUnknown
            End If
            ' Returns True exactly when the status was set to ErrorSix007 above; the same value is
            ' also handed back through enStatus.
            Return Not (enStatus = PrintHelpers.ErrorKind.ErrorUnknown)
        End Function
        ''' <summary>
        ''' Runs only while RegisterLicense holds a checker in m_CheckRegistration, and stores the
        ''' title that the checker passes.
        ''' </summary>
        Private Sub SetDocumentTitle(ByRef strTitle As String) Handles m_CheckRegistration.RegisteredUserRequested
            _documentTitle = strTitle
        End Sub

    End Class
End Namespace
