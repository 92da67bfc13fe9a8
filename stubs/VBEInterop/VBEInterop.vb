' Stand-in for the VBA editor's object model (BelveNexTools.Interop.*): the editor is a host program
' that can't be had here. Plain classes with the members that the add-in calls: a code module holds
' its text and answers the procedure queries from it; command bars hold real controls, and a button
' raises Click when the host calls Execute. See README ("Stand-ins").
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions

Namespace BelveNexTools.Interop.Extensibility

    Public Enum ext_ConnectMode
        ext_cm_AfterStartup = 0
        ext_cm_Startup = 1
        ext_cm_External = 2
        ext_cm_CommandLine = 3
    End Enum

    Public Enum ext_DisconnectMode
        ext_dm_HostShutdown = 0
        ext_dm_UserClosed = 1
    End Enum

    Public Interface IDTExtensibility2
        Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As ext_ConnectMode, ByVal AddInInst As Object, ByRef custom As Array)
        Sub OnDisconnection(ByVal RemoveMode As ext_DisconnectMode, ByRef custom As Array)
        Sub OnAddInsUpdate(ByRef custom As Array)
        Sub OnStartupComplete(ByRef custom As Array)
        Sub OnBeginShutdown(ByRef custom As Array)
    End Interface

End Namespace

Namespace BelveNexTools.Interop.Office

    Public Enum MsoBarPosition
        msoBarLeft = 0
        msoBarTop = 1
        msoBarRight = 2
        msoBarBottom = 3
        msoBarFloating = 4
    End Enum

    Public Enum MsoControlType
        msoControlButton = 1
        msoControlComboBox = 4
        msoControlPopup = 10
    End Enum

    Public Class CommandBarControl
        Friend m_Owner As CommandBarControls
        Public Property Caption As String = ""
        Public Property BeginGroup As Boolean
        Public Property Enabled As Boolean = True
        Public Property Visible As Boolean = True
        Public Property Tag As String = ""

        ''' <summary>Removes the control from the bar or menu that holds it.</summary>
        Public Sub Delete(Optional ByVal Temporary As Object = Nothing)
            If m_Owner IsNot Nothing Then m_Owner.m_Items.Remove(Me)
            m_Owner = Nothing
        End Sub
    End Class

    Public Delegate Sub _CommandBarButtonEvents_ClickEventHandler(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)
    Public Delegate Sub _CommandBarComboBoxEvents_ChangeEventHandler(ByVal Ctrl As CommandBarComboBox)

    Public Class CommandBarButton
        Inherits CommandBarControl
        Public Property FaceId As Integer
        Public Property TooltipText As String = ""
        Public Property DescriptionText As String = ""
        Public Property Parameter As String = ""
        Public Event Click As _CommandBarButtonEvents_ClickEventHandler

        ''' <summary>The host's click: raises Click when the button is enabled; True when no handler cancelled it.</summary>
        Public Function Execute() As Boolean
            Dim cancel As Boolean = False
            If Enabled Then RaiseEvent Click(Me, cancel)
            Return Not cancel
        End Function
    End Class

    Public Class CommandBarComboBox
        Inherits CommandBarControl
        Private ReadOnly m_List As New List(Of String)
        Public Property DropDownWidth As Integer
        Public Property Width As Integer
        Public Property ListIndex As Integer
        ''' <summary>
        ''' Nothing in this stub raises Change, unlike Office, where the combo box raises it when
        ''' the user picks or types an entry, so handlers attached to it never run here.
        ''' </summary>
        Public Event Change As _CommandBarComboBoxEvents_ChangeEventHandler

        ''' <summary>Adds an item, at the 1-based index when one is given.</summary>
        Public Sub AddItem(ByVal Text As String, Optional ByVal Index As Object = Nothing)
            If Index Is Nothing Then m_List.Add(Text) Else m_List.Insert(Math.Min(CInt(Index) - 1, m_List.Count), Text)
        End Sub

        Public Sub Clear()
            m_List.Clear()
            ListIndex = 0
        End Sub
    End Class

    Public Class CommandBarPopup
        Inherits CommandBarControl
        Public ReadOnly Property Controls As New CommandBarControls
    End Class

    Public Class CommandBarControls
        Implements IEnumerable(Of CommandBarControl)
        Friend ReadOnly m_Items As New List(Of CommandBarControl)

        ''' <summary>Adds a button (1), combo box (4) or popup (10), at the 1-based Before position when given.</summary>
        Public Function Add(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarControl
            Dim control As CommandBarControl
            ' Id and Temporary are ignored here, and any type other than 4 or 10, such as an edit
            ' box (2), gives a plain button. Office instead adds the built-in control for a given
            ' Id and makes a control of the requested type.
            Select Case If(Type Is Nothing, MsoControlType.msoControlButton, CType(CInt(Type), MsoControlType))
                Case MsoControlType.msoControlComboBox : control = New CommandBarComboBox
                Case MsoControlType.msoControlPopup : control = New CommandBarPopup
                Case Else : control = New CommandBarButton With {.Parameter = If(Parameter Is Nothing, "", CStr(Parameter))}
            End Select
            control.m_Owner = Me
            If Before Is Nothing Then m_Items.Add(control) Else m_Items.Insert(Math.Min(CInt(Before) - 1, m_Items.Count), control)
            Return control
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        ''' <summary>A control by its 1-based position, by its caption (ampersands ignored), or the control itself.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBarControl
            Get
                If TypeOf Index Is CommandBarControl AndAlso m_Items.Contains(CType(Index, CommandBarControl)) Then Return CType(Index, CommandBarControl)
                If TypeOf Index Is String Then
                    Dim found As CommandBarControl = m_Items.FirstOrDefault(Function(c) String.Equals(c.Caption.Replace("&", ""), CStr(Index).Replace("&", ""), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New ArgumentException("No control named " & CStr(Index))
                    Return found
                End If
                Return m_Items(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of CommandBarControl) Implements IEnumerable(Of CommandBarControl).GetEnumerator
            Return m_Items.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class CommandBar
        Friend m_Owner As CommandBars
        Public Property Name As String
        Public Property Position As MsoBarPosition
        Public Property Left As Integer
        Public Property Top As Integer
        Public Property RowIndex As Integer
        Public Property Visible As Boolean
        Public ReadOnly Property Controls As New CommandBarControls

        Public Sub Delete()
            If m_Owner IsNot Nothing Then m_Owner.m_Bars.Remove(Me)
            m_Owner = Nothing
        End Sub
    End Class

    Public Class CommandBars
        Implements IEnumerable(Of CommandBar)
        Friend ReadOnly m_Bars As New List(Of CommandBar)

        Public Function Add(Optional ByVal Name As Object = Nothing, Optional ByVal Position As Object = Nothing, Optional ByVal MenuBar As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBar
            ' MenuBar and Temporary are ignored, and a second bar with a name already in use is
            ' simply added. Office raises an error when a bar of that name exists.
            Dim bar As New CommandBar With {.Name = If(Name Is Nothing, "Custom " & (m_Bars.Count + 1), CStr(Name)), .m_Owner = Me}
            If Position IsNot Nothing Then bar.Position = CType(CInt(Position), MsoBarPosition)
            m_Bars.Add(bar)
            Return bar
        End Function

        ''' <summary>A bar by its name or 1-based position.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
            Get
                If TypeOf Index Is String Then
                    Dim found As CommandBar = m_Bars.FirstOrDefault(Function(b) String.Equals(b.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New ArgumentException("No command bar named " & CStr(Index))
                    Return found
                End If
                Return m_Bars(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return m_Bars.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of CommandBar) Implements IEnumerable(Of CommandBar).GetEnumerator
            Return m_Bars.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace BelveNexTools.Interop.VBAExtensibility

    Public Enum vbext_ComponentType
        vbext_ct_StdModule = 1
        vbext_ct_ClassModule = 2
        vbext_ct_MSForm = 3
        vbext_ct_ActiveXDesigner = 11
        vbext_ct_Document = 100
    End Enum

    Public Enum vbext_ProcKind
        vbext_pk_Proc = 0
        vbext_pk_Let = 1
        vbext_pk_Set = 2
        vbext_pk_Get = 3
    End Enum

    Public Enum vbext_ProjectProtection
        vbext_pp_none = 0
        vbext_pp_locked = 1
    End Enum

    Public Class VBEWindow
        Public Property HWnd As Integer
    End Class

    Public Class CodePane
        Private m_StartLine, m_StartColumn, m_EndLine, m_EndColumn As Integer
        Public ReadOnly Property CodeModule As CodeModule

        Friend Sub New(ByVal codeModule As CodeModule)
            Me.CodeModule = codeModule
            SetSelection(1, 1, 1, 1)
        End Sub

        Public Sub SetSelection(ByVal StartLine As Integer, ByVal StartColumn As Integer, ByVal EndLine As Integer, ByVal EndColumn As Integer)
            m_StartLine = StartLine : m_StartColumn = StartColumn : m_EndLine = EndLine : m_EndColumn = EndColumn
        End Sub

        Public Sub GetSelection(ByRef StartLine As Integer, ByRef StartColumn As Integer, ByRef EndLine As Integer, ByRef EndColumn As Integer)
            StartLine = m_StartLine : StartColumn = m_StartColumn : EndLine = m_EndLine : EndColumn = m_EndColumn
        End Sub
    End Class

    ''' <summary>A module's text; procedures are found by their Sub, Function and Property lines.</summary>
    Public Class CodeModule
        Private Shared ReadOnly ProcLine As New Regex("^\s*((Public|Private|Friend)\s+)?(Static\s+)?(Sub|Function|Property\s+(Get|Let|Set))\s+(\w+)", RegexOptions.IgnoreCase)
        Private Shared ReadOnly EndLine As New Regex("^\s*End\s+(Sub|Function|Property)\b", RegexOptions.IgnoreCase)
        Private ReadOnly m_Lines As New List(Of String)
        Private ReadOnly m_Procs As New List(Of Proc)

        Private Class Proc
            Public Name As String
            Public Kind As vbext_ProcKind
            Public StartLine, BodyLine, EndLine As Integer
        End Class

        Public Sub New(ByVal name As String)
            Me.Name = name
            CodePane = New CodePane(Me)
        End Sub

        Public Property Name As String
        Public ReadOnly Property CodePane As CodePane

        Public ReadOnly Property CountOfLines As Integer
            Get
                Return m_Lines.Count
            End Get
        End Property

        ''' <summary>The lines before the first procedure's comments and blank lines.</summary>
        Public ReadOnly Property CountOfDeclarationLines As Integer
            Get
                Return If(m_Procs.Count = 0, m_Lines.Count, m_Procs(0).StartLine - 1)
            End Get
        End Property

        Public Sub AddFromString(ByVal text As String)
            ' Appends the text after the module's last line. The VBA editor's AddFromString
            ' inserts it before the first procedure when the module has one, so in a module with
            ' procedures the text lands lower here than in the editor.
            m_Lines.AddRange(text.Replace(vbCrLf, vbLf).TrimEnd(ControlChars.Lf).Split(ControlChars.Lf))
            Parse()
        End Sub

        Private Sub Parse()
            m_Procs.Clear()
            Dim lastCode As Integer = 0
            Dim current As Proc = Nothing
            For i As Integer = 1 To m_Lines.Count
                Dim text As String = m_Lines(i - 1)
                Dim m As Match = ProcLine.Match(text)
                If current Is Nothing AndAlso m.Success Then
                    Dim kind As vbext_ProcKind = vbext_ProcKind.vbext_pk_Proc
                    Select Case m.Groups(5).Value.ToLowerInvariant()
                        Case "get" : kind = vbext_ProcKind.vbext_pk_Get
                        Case "let" : kind = vbext_ProcKind.vbext_pk_Let
                        Case "set" : kind = vbext_ProcKind.vbext_pk_Set
                    End Select
                    current = New Proc With {.Name = m.Groups(6).Value, .Kind = kind, .StartLine = lastCode + 1, .BodyLine = i}
                ElseIf current IsNot Nothing AndAlso EndLine.IsMatch(text) Then
                    current.EndLine = i
                    m_Procs.Add(current)
                    current = Nothing
                    lastCode = i
                ElseIf current Is Nothing AndAlso text.Trim().Length > 0 AndAlso Not text.Trim().StartsWith("'") Then
                    lastCode = i
                End If
            Next
        End Sub

        Private Function Find(ByVal procName As String, ByVal procKind As vbext_ProcKind) As Proc
            Dim p As Proc = m_Procs.FirstOrDefault(Function(x) String.Equals(x.Name, procName, StringComparison.OrdinalIgnoreCase) AndAlso x.Kind = procKind)
            If p Is Nothing Then Throw New ArgumentException("No procedure " & procName)
            Return p
        End Function

        Public ReadOnly Property Lines(ByVal StartLine As Integer, ByVal Count As Integer) As String
            Get
                Dim first As Integer = Math.Max(1, StartLine)
                Dim last As Integer = Math.Min(m_Lines.Count, StartLine + Count - 1)
                If last < first Then Return ""
                Return String.Join(vbCrLf, m_Lines.GetRange(first - 1, last - first + 1))
            End Get
        End Property

        ''' <summary>ProcOfLine under the accessor name that the editor's object model gives it (a
        ''' property with parameters), which the add-in finds by reflection.</summary>
        Public Function get_ProcOfLine(ByVal Line As Integer, ByRef ProcKind As vbext_ProcKind) As String
            Return ProcOfLine(Line, ProcKind)
        End Function

        ''' <summary>The procedure holding the line, or "" in the declarations.</summary>
        Public Function ProcOfLine(ByVal Line As Integer, ByRef ProcKind As vbext_ProcKind) As String
            For Each p As Proc In m_Procs
                If Line >= p.StartLine AndAlso Line <= p.EndLine Then
                    ProcKind = p.Kind
                    Return p.Name
                End If
            Next
            ProcKind = vbext_ProcKind.vbext_pk_Proc
            Return ""
        End Function

        Public Function ProcStartLine(ByVal ProcName As String, ByVal ProcKind As vbext_ProcKind) As Integer
            Return Find(ProcName, ProcKind).StartLine
        End Function

        Public Function ProcBodyLine(ByVal ProcName As String, ByVal ProcKind As vbext_ProcKind) As Integer
            Return Find(ProcName, ProcKind).BodyLine
        End Function

        Public Function ProcCountLines(ByVal ProcName As String, ByVal ProcKind As vbext_ProcKind) As Integer
            Dim p As Proc = Find(ProcName, ProcKind)
            Return p.EndLine - p.StartLine + 1
        End Function
    End Class

    Public Class [Property]
        Public Property Name As String
        Public Property Value As Object
    End Class

    Public Class Properties
        Inherits Collection(Of [Property])
    End Class

    Public Class VBComponent
        Public Sub New(ByVal name As String, ByVal type As vbext_ComponentType)
            Me.Type = type
            CodeModule = New CodeModule(name)
            Properties.Add(New [Property] With {.Name = "Name", .Value = name})
        End Sub

        Public Property Name As String
            Get
                Return CodeModule.Name
            End Get
            Set(ByVal value As String)
                CodeModule.Name = value
            End Set
        End Property

        Public ReadOnly Property Type As vbext_ComponentType
        Public ReadOnly Property CodeModule As CodeModule
        Public ReadOnly Property Properties As New Properties
    End Class

    Public Class VBComponents
        Implements IEnumerable(Of VBComponent)
        Private ReadOnly m_Items As New List(Of VBComponent)

        Public ReadOnly Property Count As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        ''' <summary>A component by its 1-based position or its name.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As VBComponent
            Get
                If TypeOf Index Is String Then Return m_Items.First(Function(c) String.Equals(c.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                Return m_Items(CInt(Index) - 1)
            End Get
        End Property

        Public Function Add(ByVal ComponentType As vbext_ComponentType) As VBComponent
            ' The number is the count of all components plus one, so a class added after one
            ' module is named Class2. The VBA editor numbers each prefix on its own and would name
            ' it Class1.
            Dim prefix As String = If(ComponentType = vbext_ComponentType.vbext_ct_ClassModule, "Class", If(ComponentType = vbext_ComponentType.vbext_ct_MSForm, "UserForm", "Module"))
            Dim component As New VBComponent(prefix & (m_Items.Count + 1), ComponentType)
            m_Items.Add(component)
            Return component
        End Function

        ''' <summary>Reads an exported .bas, .cls or .frm file: its name from Attribute VB_Name, its type from the extension.</summary>
        Public Function Import(ByVal FileName As String) As VBComponent
            Dim ext As String = IO.Path.GetExtension(FileName).ToLowerInvariant()
            Dim type As vbext_ComponentType = If(ext = ".cls", vbext_ComponentType.vbext_ct_ClassModule, If(ext = ".frm", vbext_ComponentType.vbext_ct_MSForm, vbext_ComponentType.vbext_ct_StdModule))
            Dim component As VBComponent = Add(type)
            component.Name = IO.Path.GetFileNameWithoutExtension(FileName)
            Dim code As New List(Of String)
            Dim header As Boolean = True
            For Each line As String In IO.File.ReadAllLines(FileName)
                Dim m As Match = Regex.Match(line, "^Attribute VB_Name = ""(.*)""")
                ' A VB_Name already used by another component is kept as it is, so two components
                ' can share a name and lookup by name returns the first. The VBA editor gives the
                ' imported one a new name with a number appended.
                If m.Success Then component.Name = m.Groups(1).Value
                ' The export header (VERSION, the class's BEGIN...END or the form's designer block
                ' Begin {GUID} Name...End, Attribute lines) is not part of the code.
                If header AndAlso Regex.IsMatch(line, "^(Attribute |VERSION |Begin\b|End\s*$|\s+\S|MultiUse)", RegexOptions.IgnoreCase) Then Continue For
                header = False
                code.Add(line)
            Next
            component.CodeModule.AddFromString(String.Join(vbCrLf, code))
            Return component
        End Function

        Public Function GetEnumerator() As IEnumerator(Of VBComponent) Implements IEnumerable(Of VBComponent).GetEnumerator
            Return m_Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Interface _VBProject
        Property Name As String
        Property Description As String
        ReadOnly Property FileName As String
        ReadOnly Property Protection As vbext_ProjectProtection
        ReadOnly Property VBComponents As VBComponents
    End Interface

    Public Interface VBProject
        Inherits _VBProject
    End Interface

    Public Class VBProjectClass
        Implements VBProject

        Public Sub New(ByVal name As String, ByVal fileName As String)
            Me.Name = name
            Me.FileName = fileName
        End Sub

        Public Property Name As String Implements _VBProject.Name
        Public Property Description As String = "" Implements _VBProject.Description
        Public ReadOnly Property FileName As String Implements _VBProject.FileName
        Public Property Protection As vbext_ProjectProtection Implements _VBProject.Protection
        Public ReadOnly Property VBComponents As New VBComponents Implements _VBProject.VBComponents
    End Class

    Public Class VBProjects
        Inherits Collection(Of VBProject)
    End Class

    ''' <summary>The editor: its projects, the active project, component and code pane, and its command bars.</summary>
    Public Class VBE
        ''' <summary>The editor's own bars: the standard toolbar, the menu bar with its Tools menu, and the code window's context menu.</summary>
        Public Sub New()
            ' Only these three bars exist, and the Tools popup has no items. The editor's own bars
            ' hold their built-in controls, so code that looks for a built-in control by caption
            ' finds none here.
            CommandBars.Add("Standard")
            CommandBars.Add("Menu Bar").Controls.Add(Office.MsoControlType.msoControlPopup).Caption = "&Tools"
            CommandBars.Add("Code Window")
        End Sub

        Public Property ActiveVBProject As VBProject
        Public Property SelectedVBComponent As VBComponent
        Public Property ActiveCodePane As CodePane
        Public ReadOnly Property VBProjects As New VBProjects
        Public ReadOnly Property MainWindow As New VBEWindow
        Public ReadOnly Property CommandBars As New Office.CommandBars
    End Class

End Namespace
