' Shared helpers that each pass one call through to a framework or library member, covering string
' formatting and searching, WinForms property setters, printing and tree getters, C1 preview event
' removal and source-code renderer settings. The shared constructor runs the module bootstrap
' before any member here is used, and ResolveAssembly is shaped to serve as an
' AppDomain.AssemblyResolve handler. Type parameters constrained only to Class are turned into
' strings with CObj and DirectCast, so passing anything other than a String throws
' InvalidCastException at run time.
Imports System.Drawing.Printing
Imports System.Reflection
Imports System.Security.Policy
Imports System.Threading
Imports C1.C1Preview
Imports S1PrintPreviewControl

Namespace My

    Partial Friend Class MyApplication

        ''' <summary>
        ''' The runtime runs a shared constructor once, before the first access to any shared
        ''' member, so Bootstrap.Initialize has completed before any helper below, ResolveAssembly
        ''' included, can run.
        ''' </summary>
        Shared Sub New()
            Global.ModuleLoader.Bootstrap.Initialize()
        End Sub

        ''' <summary>
        ''' Matches the AssemblyResolve handler signature; a Nothing result passes through, telling
        ''' the runtime the assembly was not found, while a non-Assembly object fails the
        ''' DirectCast.
        ''' </summary>
        Friend Shared Function ResolveAssembly(sender As Object, args As ResolveEventArgs) As Assembly
            Return DirectCast(LoadEmbeddedResource(326368, 2, args, 193, "å"c, "49c90015-3af9-4311-846c-309f1f7c2faf"), Assembly)
        End Function

        Friend Shared Sub EnterLock(Of T0)(target As T0, key1 As Integer, key2 As Integer)
            Monitor.Enter(target)
        End Sub

        Friend Shared Function GetCurrentDomain(key1 As Integer, key2 As Short) As AppDomain
            Return AppDomain.CurrentDomain
        End Function

        ''' <summary>
        ''' Only two arguments reach String.Format, so a format item such as {2} raises
        ''' FormatException.
        ''' </summary>
        Friend Shared Function FormatText(Of T0, T1 As Class, T2)(formatString As T1, arg0 As T2, arg1 As T0, key1 As Integer, key2 As Integer) As String
            Return String.Format(DirectCast(CObj(formatString), String), arg0, arg1)
        End Function

        ''' <summary>
        ''' String.LastIndexOf(String) compares with the current culture and returns -1 when value
        ''' does not occur in text.
        ''' </summary>
        Friend Shared Function FindLastIndex(Of T0 As Class, T1 As Class)(text As T1, value As T0, key1 As Integer, key2 As Char) As Integer
            Return DirectCast(CObj(text), String).LastIndexOf(DirectCast(CObj(value), String))
        End Function

        ''' <summary>
        ''' DirectCast succeeds only when the Padding object implements IOffsets.
        ''' </summary>
        Friend Shared Function GetPadding(Of T0 As Style)(target As T0, key1 As Short, key2 As Integer) As IOffsets
            Return DirectCast(CObj(target.Padding), IOffsets)
        End Function

        Friend Shared Function GetEvidence(Of T0 As Assembly)(target As T0, key1 As Short, key2 As Short) As Evidence
            Return target.Evidence
        End Function

        Friend Shared Function StartsWithText(Of T0 As Class, T1 As Class)(text As T0, value As T1, comparison As StringComparison, key1 As Char, key2 As Integer) As Boolean
            Return DirectCast(CObj(text), String).StartsWith(DirectCast(CObj(value), String), comparison)
        End Function

        Friend Shared Sub RemoveLongOperationHandler(Of TDocument As C1MultiDocument)(document As TDocument, handler As LongOperationEventHandler, key1 As Short, key2 As Char)
            RemoveHandler document.LongOperation, handler
        End Sub

        ''' <summary>
        ''' The case is chosen from the two keys: with key1 "A"c (65) and key2 72, 72 Xor 65 = 9,
        ''' and 9 - 9 = 0, so AutoSize is set; with key2 75, 75 Xor 65 = 10, giving 1, so TabStop is
        ''' set; any other result changes nothing.
        ''' </summary>
        Friend Shared Sub SetLabelFlag(Of T0 As Label)(target As T0, value As Boolean, key1 As Char, key2 As Integer)
            Select Case (key2 Xor AscW(key1)) - 9
                Case 0
                    target.AutoSize = value
                Case 1
                    target.TabStop = value
            End Select
        End Sub

        Friend Shared Sub SetClientSize(Of T0 As Form)(target As T0, value As Size, key1 As Short, key2 As Integer)
            target.ClientSize = value
        End Sub

        Friend Shared Function GetIndentSize(Of T0 As S1RenderSourceCode)(renderer As T0, key1 As Char, key2 As Short) As Integer
            Return renderer.IndentSize
        End Function

        Friend Shared Sub SetPictureTabStop(Of T0 As PictureBox)(target As T0, value As Boolean, key1 As Char, key2 As Char)
            target.TabStop = value
        End Sub

        Friend Shared Function GetPaperWidth(Of T0 As PaperSize)(paper As T0, key1 As Short, key2 As Short) As Integer
            Return paper.Width
        End Function

        Friend Shared Sub DrawDividerLine(Of T0 As S1RenderSourceCode)(renderer As T0, lineColor As Color, lineWidth As Short, key1 As Short, key2 As Short)
            renderer.DrawDividerLine(lineColor, lineWidth)
        End Sub

        Friend Shared Sub SetConnectingLinesColor(Of T0 As S1RenderSourceCode)(renderer As T0, lineColor As Color, key1 As Integer, key2 As Short)
            renderer.ConnectingLinesColor = lineColor
        End Sub

        Friend Shared Sub SetButtonAutoSize(Of T0 As ButtonBase)(button As T0, value As Boolean, key1 As Char, key2 As Integer)
            button.AutoSize = value
        End Sub

        Friend Shared Sub SetColorMode(Of T0 As clsFonts)(fonts As T0, value As Boolean, key1 As Short, key2 As Short)
            fonts.ColorMode = value
        End Sub

        Friend Shared Sub RemoveAllFonts(Of T0 As clsFonts)(fonts As T0, key1 As Integer, key2 As Char)
            fonts.RemoveAll()
        End Sub

        Friend Shared Function GetNodeCount(Of T0 As TreeNodeCollection)(nodes As T0, key1 As Char, key2 As Short) As Integer
            Return nodes.Count
        End Function

        ''' <summary>
        ''' PrintLine is the Visual Basic file I/O routine, so fileNumber must name a file already
        ''' opened for output; it writes the output items and then ends the line.
        ''' </summary>
        Friend Shared Sub PrintFileLine(fileNumber As Integer, output As Object(), key1 As Short, key2 As Short)
            PrintLine(fileNumber, output)
        End Sub

        ''' <summary>
        ''' The name is cast straight to String, so the same String-only rule applies here.
        ''' </summary>
        Friend Shared Sub SetImageName(Of T0 As RenderImage, T1 As Class)(image As T0, imageName As T1, key1 As Char, key2 As Char)
            image.ImageName = DirectCast(CObj(imageName), String)
        End Sub

        Friend Shared Function GetImageIndex(Of T0 As TreeNode)(node As T0, key1 As Integer, key2 As Integer) As Integer
            Return node.ImageIndex
        End Function

    End Class
End Namespace
