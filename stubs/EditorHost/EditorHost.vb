' The start: a short example that does the VBA editor's part and no more. It builds an editor
' stand-in with one project whose components are the VBA files given on the command line, creates
' the add-in by its ProgId, connects it, clicks the toolbar button named first on the command line
' (Print, Preview, Export, Options or Help), and disconnects it, printing what each step returned
' or threw.
Imports BelveNexTools.Interop.Extensibility
Imports BelveNexTools.Interop.Office
Imports BelveNexTools.Interop.VBAExtensibility

Module EditorHost

    Function Main(ByVal args() As String) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: EditorHost Print|Preview|Export|Options|Help [file.bas|file.cls ...]")
            Return 2
        End If
        Dim editor As New VBE
        Dim project As New VBProjectClass("VBAProject", IO.Path.GetFullPath("VBAProject.xlsm"))
        editor.VBProjects.Add(project)
        editor.ActiveVBProject = project
        For Each file As String In args.Skip(1)
            Console.WriteLine("component: " & project.VBComponents.Import(file).Name)
        Next
        If project.VBComponents.Count > 0 Then
            editor.SelectedVBComponent = project.VBComponents(1)
            editor.ActiveCodePane = editor.SelectedVBComponent.CodeModule.CodePane
        End If

        Dim addIn As IDTExtensibility2 = Nothing
        Dim custom As Array = New Object() {}
        Dim ok As Boolean =
            RunStep("load VBAcodePrint", Sub() Reflection.Assembly.Load("VBAcodePrint")) AndAlso
            RunStep("CreateObject(""VBAcodePrint.Connect"")", Sub() addIn = CType(CreateObject("VBAcodePrint.Connect"), IDTExtensibility2)) AndAlso
            RunStep("OnConnection(ext_cm_Startup)", Sub() addIn.OnConnection(editor, ext_ConnectMode.ext_cm_Startup, Nothing, custom)) AndAlso
            RunStep("click " & args(0), Sub() Console.WriteLine("  Execute returned " & FindButton(editor, args(0)).Execute())) AndAlso
            RunStep("OnDisconnection(ext_dm_HostShutdown)", Sub() addIn.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, custom))
        Return If(ok, 0, 1)
    End Function

    Private Function RunStep(ByVal name As String, ByVal action As Action) As Boolean
        Console.WriteLine(name & " ...")
        Try
            action()
            Console.WriteLine("  ok")
            Return True
        Catch ex As Exception
            Console.WriteLine("  threw " & ex.GetType().FullName & ": " & ex.Message)
            If ex.InnerException IsNot Nothing Then Console.WriteLine("  inner " & ex.InnerException.GetType().FullName & ": " & ex.InnerException.Message)
            Return False
        End Try
    End Function

    ''' <summary>The first button on the add-in's bars whose caption, tooltip or description holds the name.</summary>
    Private Function FindButton(ByVal editor As VBE, ByVal name As String) As CommandBarButton
        For Each bar As CommandBar In editor.CommandBars
            For Each control As CommandBarControl In bar.Controls
                Dim button As CommandBarButton = TryCast(control, CommandBarButton)
                If button IsNot Nothing AndAlso (button.Caption & " " & button.TooltipText & " " & button.DescriptionText).IndexOf(name, StringComparison.OrdinalIgnoreCase) >= 0 Then Return button
            Next
        Next
        Throw New ArgumentException("The add-in made no button named " & name)
    End Function

End Module
