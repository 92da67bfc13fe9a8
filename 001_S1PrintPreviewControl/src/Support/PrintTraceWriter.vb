' Writes timestamped trace lines to a text-file listener that a boolean switch gates, and supplies
' shared one-line helpers that forward to C1 preview, WinForms, settings and stream members. An
' instance builds its listener and switches in the constructor. Configure records a log file name
' and path that WriteTrace then puts in every line, and Dispose closes the listener. The shared
' constructor attaches a resource-resolve handler once per application domain before any member
' runs. Most shared helpers ignore their two trailing key arguments; those that set or read one of
' several properties pick the property from those keys.
Imports C1.C1Preview
Imports C1.Win.C1Preview
Imports System.Configuration
Imports System.Drawing.Printing
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.ApplicationServices

Namespace Support
    ''' <summary>
    ''' Owns one trace listener and its switches through the settings object; callers should Dispose
    ''' it so the listener is closed.
    ''' </summary>
    Friend NotInheritable Class PrintTraceWriter
        Implements IDisposable

        ''' <summary>
        ''' Holds the most recent message passed to Configure or WriteTrace, and is updated even
        ''' when tracing is switched off.
        ''' </summary>
        Private lastMessage As String
        ''' <summary>
        ''' Shared by all instances, so the resolve handler is attached at most once per application
        ''' domain.
        ''' </summary>
        Private Shared resolverRegistered As Boolean
        ''' <summary>
        ''' Groups the listener, the two switches, and the log file name and path that WriteTrace
        ''' reads.
        ''' </summary>
        Private settings As S1PrintPreviewControl.S1RenderArea.TraceSettings = New S1PrintPreviewControl.S1RenderArea.TraceSettings()

        ''' <summary>
        ''' The JIT is told neither to inline nor to optimize this constructor.
        ''' </summary>
        <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
        Friend Sub New()
            ' The listener writes to the file named by the joined path: a temp folder combined
            ' with a name built from the application's product name and a resolved string.
            settings.TraceListener = New TextWriterTraceListener(
                S1PrintPreviewControl.S1RenderDivider.JoinPaths(Of String, String)(
                    S1PrintPreviewControl.S1RenderArea.TempFolderPath(879, 786),
                    S1PrintPreviewControl.S1RenderDivider.JoinPaths(Of String, String)(
                        My.MyComputer.GetProductName(Of AssemblyInfo)(S1PrintPreviewControl.S1RenderArea.GetAssemblyInfo(Of ApplicationBase)(My.Application, 180, "Ñ"c), "ċ"c, 383),
                        My.MyApplication.ResolveString(GetType(S1PrintPreviewControl.S1PrintDocument.enSTYLES), 626137635, Nothing, 5),
                        502, "ǽ"c),
                    243, "ÿ"c))
            ' Both switches get their display name and description from ResolveString; WriteTrace
            ' consults only the boolean switch, and the level switch is stored but never read in
            ' this class.
            settings.BoolSwitch = New BooleanSwitch(My.MyApplication.ResolveString(GetType(SettingsKeys), 626137672, Nothing, 0), My.MyApplication.ResolveString(GetType(S1PrintPreviewControl.clsFonts), 626137666, Nothing, 2))
            settings.LevelSwitch = New TraceSwitch(My.MyApplication.ResolveString(GetType(S1PrintPreviewControl.S1PrintDocument), 626137488, Nothing, 5), My.MyApplication.ResolveString(GetType(S1PrintPreviewControl.S1PrintPreviewControl.LongOperationEventHandler), 626137487, Nothing, 5))
        End Sub

        ''' <summary>
        ''' Call this before WriteTrace so the file name and path appear in trace lines; with the
        ''' default empty message, an empty trace entry is still attempted.
        ''' </summary>
        Friend Sub Configure(ByVal fileName As String, ByVal path As String, Optional ByVal message As String = "")
            settings.LogFileName = fileName
            settings.LogPath = path
            lastMessage = message
            WriteTrace(message)
        End Sub

        ''' <summary>
        ''' The message is recorded first, so lastMessage changes even when the switch is off and
        ''' nothing is written.
        ''' </summary>
        Friend Sub WriteTrace(ByVal message As String)
            lastMessage = message
            If CharArithmetic.IsSwitchEnabled(Of BooleanSwitch)(settings.BoolSwitch, 359, "ĭ"c) Then
                ' One line is built from seven pieces in fixed order: timestamp, resolved text,
                ' file name, resolved text, path, resolved text, then the message; if Configure
                ' was never called, the file name and path are Nothing and Concat treats them as
                ' empty.
                settings.TraceListener.WriteLine(String.Concat(New String() {
                    My.MyComputer.FormatTimestamp(S1PrintPreviewControl.S1RenderGrid.GetTimestamp(545, 585), 142, "«"c),
                    My.MyApplication.ResolveString(GetType(S1PrintPreviewControl.S1RenderSourceCode), 626137783, message, 1),
                    settings.LogFileName,
                    My.MyApplication.ResolveString(GetType(My.MySettings), 626137553, Nothing, 7),
                    settings.LogPath,
                    My.MyApplication.ResolveString(GetType(CharArithmetic), 626137546, message, 2),
                    message}))
            End If
        End Sub

        ''' <summary>
        ''' Turning the boolean switch on or off takes effect on the next WriteTrace call.
        ''' </summary>
        Public Sub SetEnabled(ByVal value As Boolean)
            S1PrintPreviewControl.S1RenderSourceCode.SetSwitchEnabled(Of BooleanSwitch)(settings.BoolSwitch, value, 450, "Ǣ"c)
        End Sub

        ''' <summary>
        ''' With disposing False nothing is closed, but the field is still cleared; a second call
        ''' finds the listener Nothing and skips the close steps.
        ''' </summary>
        Protected Sub ReleaseListener(ByVal disposing As Boolean)
            If disposing Then
                If settings.TraceListener IsNot Nothing Then
                    ' The same listener is closed through two helpers, typed first as
                    ' TextWriterTraceListener and then as TraceListener.
                    S1PrintPreviewControl.S1RenderArea.CloseListener(Of TextWriterTraceListener)(settings.TraceListener, 985, 904)
                    S1PrintPreviewControl.S1RenderDivider.CloseListener(Of TraceListener)(settings.TraceListener, 255, 165)
                End If
            End If
            settings.TraceListener = Nothing
        End Sub

        ''' <summary>
        ''' Closes the listener through ReleaseListener before asking the runtime to skip
        ''' finalization for this instance.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ReleaseListener(True)
            My.MyComputer.SuppressFinalize(Of Object)(Me, "ί"c, 980)
        End Sub

        ''' <summary>
        ''' Runs once, before the first instance is created or any shared member is called, so the
        ''' handler is in place for every helper below.
        ''' </summary>
        Shared Sub New()
            RegisterResolver()
        End Sub

        ''' <summary>
        ''' Double-checked locking: the unlocked test skips the lock on later calls, and the second
        ''' test inside the lock stops two threads that both passed the first test from adding the
        ''' handler twice.
        ''' </summary>
        Friend Shared Sub RegisterResolver()
            If Not resolverRegistered Then
                SyncLock GetType(PrintTraceWriter)
                    If Not resolverRegistered Then
                        resolverRegistered = True
                        ' Attaches to ResourceResolve, which the runtime raises when a manifest
                        ' resource can't be found in an assembly.
                        AddHandler AppDomain.CurrentDomain.ResourceResolve, AddressOf S1PrintPreviewControl.clsFonts.OnAssemblyResolve
                    End If
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' The two key arguments are not read; returns Stream.Read's count, which may be less than
        ''' count and is zero at end of stream.
        ''' </summary>
        Friend Shared Function ReadChunk(Of T0 As Stream)(ByVal stream As T0, ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal keyA As Char, ByVal keyB As Short) As Integer
            Return stream.Read(buffer, offset, count)
        End Function

        ''' <summary>
        ''' Returns a thread-synchronized wrapper around the given settings object; the keys are not
        ''' read.
        ''' </summary>
        Friend Shared Function SynchronizedSettings(Of T0 As SettingsBase)(ByVal settingsBase As T0, ByVal keyA As Integer, ByVal keyB As Short) As SettingsBase
            Return SettingsBase.Synchronized(settingsBase)
        End Function

        Friend Shared Function GetItems(Of T0 As C1MultiDocument)(ByVal document As T0, ByVal keyA As Short, ByVal keyB As Char) As C1MultiDocumentItemCollection
            Return document.Items
        End Function

        ''' <summary>
        ''' Appends the document to the multi-document's item collection and returns the new item.
        ''' </summary>
        Friend Shared Function AddDocument(Of T0 As C1MultiDocumentItemCollection, T1 As C1PrintDocument)(ByVal items As T0, ByVal document As T1, ByVal keyA As Char, ByVal keyB As Char) As C1MultiDocumentItem
            Return items.Add(document)
        End Function

        Friend Shared Sub ClearCollection(Of T0 As CollectionBase)(ByVal collection As T0, ByVal keyA As Char, ByVal keyB As Integer)
            collection.Clear()
        End Sub

        Friend Shared Function GetStyleFont(Of T0 As C1.C1Preview.Style)(ByVal style As T0, ByVal keyA As Short, ByVal keyB As Char) As Font
            Return style.Font
        End Function

        ''' <summary>
        ''' The property is chosen by (AscW(keyB) Xor keyA) - 70: if the Xor gives 72, the result 2
        ''' sets Width; any result outside 0 to 3 leaves the object unchanged.
        ''' </summary>
        Friend Shared Sub ApplyUnitValue(Of T0 As RenderObject)(ByVal renderObject As T0, ByVal value As Unit, ByVal keyA As Short, ByVal keyB As Char)
            Select Case (AscW(keyB) Xor keyA) - 70
                Case 0
                    renderObject.X = value
                Case 1
                    renderObject.Y = value
                Case 2
                    renderObject.Width = value
                Case 3
                    renderObject.Height = value
            End Select
        End Sub

        Friend Shared Sub AssignRenderObject(Of T0 As RenderObject, T1 As TableCell)(ByVal cell As T1, ByVal renderObject As T0, ByVal keyA As Char, ByVal keyB As Short)
            cell.RenderObject = renderObject
        End Sub

        Friend Shared Function GetFragment(Of T0 As RenderFragmentCollection)(ByVal fragments As T0, ByVal index As Integer, ByVal keyA As Short, ByVal keyB As Char) As RenderFragment
            Return fragments(index)
        End Function

        Friend Shared Function GetPolygonProps(Of T0 As RenderPolygon)(ByVal polygon As T0, ByVal keyA As Short, ByVal keyB As Char) As PolygonProps
            Return polygon.Line
        End Function

        ''' <summary>
        ''' The selector (keyB Xor keyA) - 4 sets the opening tag delimiter on 0 and the closing one
        ''' on 1; value must be a String or Nothing, otherwise DirectCast throws
        ''' InvalidCastException.
        ''' </summary>
        Friend Shared Sub SetTagDelimiter(Of T0 As C1PrintDocument, T1 As Class)(ByVal document As T0, ByVal value As T1, ByVal keyA As Integer, ByVal keyB As Integer)
            Select Case (keyB Xor keyA) - 4
                Case 0
                    document.TagOpenParen = DirectCast(CObj(value), String)
                Case 1
                    document.TagCloseParen = DirectCast(CObj(value), String)
            End Select
        End Sub

        Friend Shared Function GetPreviewPane(Of T0 As C1PrintPreviewControl)(ByVal control As T0, ByVal keyA As Integer, ByVal keyB As Char) As C1PreviewPane
            Return control.PreviewPane
        End Function

        Friend Shared Sub SetPagesFillColor(Of T0 As C1PreviewPane)(ByVal pane As T0, ByVal color As Color, ByVal keyA As Short, ByVal keyB As Char)
            pane.PagesFillColor = color
        End Sub

        ''' <summary>
        ''' (keyA Xor keyB) - 39 sets Color on 0 and Landscape on 1; any other result changes
        ''' nothing.
        ''' </summary>
        Friend Shared Sub ApplyPageSettings(Of T0 As C1PageSettings)(ByVal pageSettings As T0, ByVal value As Boolean, ByVal keyA As Integer, ByVal keyB As Short)
            Select Case (keyA Xor keyB) - 39
                Case 0
                    pageSettings.Color = value
                Case 1
                    pageSettings.Landscape = value
            End Select
        End Sub

        ''' <summary>
        ''' Returns the size CalcSize computes for the given width and height; the keys are not
        ''' read.
        ''' </summary>
        Friend Shared Function CalcRenderSize(Of T0 As RenderObject)(ByVal renderObject As T0, ByVal width As Unit, ByVal height As Unit, ByVal keyA As Short, ByVal keyB As Char) As SizeD
            Return renderObject.CalcSize(width, height)
        End Function

        ''' <summary>
        ''' (keyB Xor AscW(keyA)) - 7 returns Style on 0 and CellStyle on 1; any other result
        ''' returns Nothing, so callers must check for it.
        ''' </summary>
        Friend Shared Function GetCellStyle(Of T0 As TableCell)(ByVal cell As T0, ByVal keyA As Char, ByVal keyB As Short) As C1.C1Preview.Style
            Select Case (keyB Xor AscW(keyA)) - 7
                Case 0
                    Return cell.Style
                Case 1
                    Return cell.CellStyle
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' text must be a String or Nothing, because the value is cast with DirectCast.
        ''' </summary>
        Friend Shared Sub SetRenderText(Of T0 As RenderText, T1 As Class)(ByVal renderText As T0, ByVal text As T1, ByVal keyA As Char, ByVal keyB As Integer)
            renderText.Text = DirectCast(CObj(text), String)
        End Sub

        ''' <summary>
        ''' Shows a modal message box and returns the button the user chose; the keys are not read.
        ''' </summary>
        Friend Shared Function ShowMessage(Of T0, T1)(ByVal prompt As T0, ByVal style As MsgBoxStyle, ByVal title As T1, ByVal keyA As Short, ByVal keyB As Char) As MsgBoxResult
            Return MsgBox(prompt, style, title)
        End Function

        Friend Shared Function ShowPrintDialog(Of T0 As C1MultiDocument, T1 As PrinterSettings)(ByVal document As T0, ByVal printerSettings As T1, ByVal pages() As Integer, ByVal flag As Boolean, ByVal keyA As Integer, ByVal keyB As Char) As Boolean
            Return document.PrintDialog(printerSettings, pages, flag)
        End Function

        ''' <summary>
        ''' Passes index and count straight to Insert on the vector collection.
        ''' </summary>
        Friend Shared Sub InsertTableVector(Of T0 As TableVectorCollection)(ByVal vectors As T0, ByVal index As Integer, ByVal count As Integer, ByVal keyA As Short, ByVal keyB As Char)
            vectors.Insert(index, count)
        End Sub

        ''' <summary>
        ''' Concat treats Nothing elements in parts as empty strings.
        ''' </summary>
        Friend Shared Function JoinStrings(ByVal parts() As String, ByVal keyA As Short, ByVal keyB As Short) As String
            Return String.Concat(parts)
        End Function

        ''' <summary>
        ''' Mind the argument order: the second parameter is tested against the first, as
        ''' targetType.IsAssignableFrom(sourceType).
        ''' </summary>
        Friend Shared Function IsAssignableFromType(Of T0 As Type, T1 As Type)(ByVal targetType As T1, ByVal sourceType As T0, ByVal keyA As Char, ByVal keyB As Short) As Boolean
            Return targetType.IsAssignableFrom(sourceType)
        End Function

        Friend Shared Sub SetVisible(Of T0 As ToolStripItem)(ByVal item As T0, ByVal visible As Boolean, ByVal keyA As Char, ByVal keyB As Char)
            item.Visible = visible
        End Sub

        Friend Shared Function GetDocument(Of T0 As RenderObject)(ByVal renderObject As T0, ByVal keyA As Char, ByVal keyB As Short) As C1PrintDocument
            Return renderObject.Document
        End Function

        ''' <summary>
        ''' (keyB Xor keyA) - 64 returns the horizontal DPI on 0 and the vertical DPI on 1; any
        ''' other result returns a fixed constant instead of a pane value.
        ''' </summary>
        Friend Shared Function GetDpi(Of T0 As C1PreviewPane)(ByVal pane As T0, ByVal keyA As Short, ByVal keyB As Short) As Single
            Select Case (keyB Xor keyA) - 64
                Case 0
                    Return pane.DpiX
                Case 1
                    Return pane.DpiY
                Case Else
                    Return 0.48616385F
            End Select
        End Function

        ''' <summary>
        ''' Uses the implicit widening conversion from Rectangle to RectangleF, which copies X, Y,
        ''' Width and Height as Single.
        ''' </summary>
        Friend Shared Function ToRectangleF(ByVal rect As Rectangle, ByVal keyA As Char, ByVal keyB As Char) As RectangleF
            Return rect
        End Function

        ''' <summary>
        ''' rect is passed ByRef but only read; (AscW(keyB) Xor AscW(keyA)) - 25 returns X on 0 and
        ''' Y on 1, and any other result returns a fixed constant.
        ''' </summary>
        Friend Shared Function GetRectCoordinate(ByRef rect As RectangleF, ByVal keyA As Char, ByVal keyB As Char) As Single
            Select Case (AscW(keyB) Xor AscW(keyA)) - 25
                Case 0
                    Return rect.X
                Case 1
                    Return rect.Y
                Case Else
                    Return 5.6410255F
            End Select
        End Function

        ''' <summary>
        ''' Mutable container that exposes one RenderObject through the Target field, which starts
        ''' as Nothing.
        ''' </summary>
        Friend NotInheritable Class RenderObjectHolder
            Friend Target As RenderObject

            Friend Sub New()
            End Sub
        End Class
    End Class
End Namespace
