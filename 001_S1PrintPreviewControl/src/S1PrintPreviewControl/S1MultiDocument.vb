' Extends the C1 multi-document with printer queries, its own landscape and reserved flags, and a
' process-wide registry of weak references to every instance built. The constructor registers the
' new instance in the shared list. The AddDocument overloads append or insert S1PrintDocument
' items and then force a full garbage collection. Printer and paper-size queries read
' System.Drawing.Printing on each call, and only the chosen printer name is stored.
Imports C1.C1Preview
Imports System.ComponentModel
Namespace S1PrintPreviewControl
Public Class S1MultiDocument
    Inherits C1MultiDocument
    ''' <summary>
    ''' Shared by all instances and guarded by SyncLock; weak references let registered documents
    ''' still be collected.
    ''' </summary>
    Private Shared docList As New List(Of WeakReference)
    Private Shared Sub FillDocs(ByVal obj As Object)
        SyncLock docList
            ' Compacts only when the list is full, so the Add below would otherwise grow it. Live
            ' entries shift down in order and dead ones are dropped. Example: capacity 4 holding
            ' alive, dead, alive, dead keeps two entries, and capacity becomes 2 before the Add.
            If docList.Count = docList.Capacity Then
                Dim iNewTarget As Integer = 0
                For i As Integer = 0 To docList.Count - 1
                    If docList(i).IsAlive Then
                        If iNewTarget <> i Then
                            docList(iNewTarget) = docList(i)
                        End If
                        iNewTarget += 1
                    End If
                Next
                docList.RemoveRange(iNewTarget, docList.Count - iNewTarget)
                docList.Capacity = docList.Count
            End If
            docList.Add(New WeakReference(obj))
        End SyncLock
    End Sub
    Sub New()
        MyBase.New()
        FillDocs(Me)
        ' This sets the shadowing property, so only m_Landscape changes and the base Landscape is
        ' untouched.
        Me.Landscape = False
    End Sub
    Dim m_roLineNumber As C1.C1Preview.RenderObject
    Dim m_Landscape As Boolean
    Dim m_Reserved As Boolean
    Dim m_Printer As String
    Public Property roLineNumber() As C1.C1Preview.RenderObject
        Get
            Return m_roLineNumber
        End Get
        Set(ByVal value As C1.C1Preview.RenderObject)
            m_roLineNumber = value
        End Set
    End Property
    Public Overloads Sub AddDocument(ByVal doc As S1PrintDocument)
        ' Unlike the Index overload, appending leaves m_Landscape unchanged.
        Me.Items.Add(doc)
        doc = Nothing
        ' Clearing doc only drops the local copy of the reference; the collect and finalizer wait
        ' then run synchronously on the caller's thread.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
    Public Overloads Sub AddDocument(ByVal doc As S1PrintDocument, ByVal Index As Integer)
        ' The flag takes the inserted document's orientation, whatever position it goes to.
        m_Landscape = doc.Landscape
        Me.Items.Insert(Index, doc)
        doc = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub
    <Description("Returns true if c1Printer is ready for use.")> _
    Public ReadOnly Property Ready() As Boolean
        Get
            ' True only when the base reports Idle; any other busy state gives False.
            Return (Me.BusyState = C1.C1Preview.BusyStateEnum.Idle)
        End Get
    End Property
    Public Shadows Property Landscape() As Boolean
        Get
            Return m_Landscape
        End Get
        Set(ByVal value As Boolean)
            m_Landscape = value
        End Set
    End Property
    Public Shadows Property Reserved() As Boolean
        Get
            Return m_Reserved
        End Get
        Set(ByVal value As Boolean)
            m_Reserved = value
        End Set
    End Property
    <Description("Get the list of installed printers.")> _
    Public Function InstalledPrinters() As Collection
        Dim Ret As New Collection
        ' Each printer name is both item and key, so lookups by name work on the result.
        For Each Printer As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            Ret.Add(Printer, Printer)
        Next
        Return Ret
    End Function
    <Description("Get the list of papersizes supported by the installed current printer.")> _
    Public Function PaperSizes(ByVal PrinterName As String) As Collection
        Dim Ret As New Collection
        With New System.Drawing.Printing.PrintDocument
            With New System.Drawing.Printing.PrinterSettings
                .PrinterName = PrinterName
                ' An unknown or invalid printer name yields an empty collection.
                If .IsValid Then
                    For Each P As System.Drawing.Printing.PaperSize In .PaperSizes
                        ' Skips sizes whose Kind is not a named enum member, such as
                        ' driver-specific values.
                        If [Enum].IsDefined(P.Kind.GetType(), P.Kind) Then
                            ' The first size with a given name wins; later duplicates are ignored.
                            If Ret.Contains(P.PaperName) = False Then
                                Ret.Add(P, P.PaperName)
                            End If
                        End If
                    Next
                End If
            End With
            .Dispose()
        End With
        Return Ret
    End Function
    <Description("Get/set the name of the current printer.")> _
    Public Property Printer() As String
        Get
            ' Until a name is set, a fresh PrinterSettings reports the default printer.
            If m_Printer Is Nothing Then Return (New System.Drawing.Printing.PrinterSettings).PrinterName
            Return m_Printer
        End Get
        Set(ByVal value As String)
            m_Printer = value
        End Set
    End Property
    <Description("Returns a list of installed printers.")> _
    Public ReadOnly Property Printers() As Collection
        Get
            Dim Ret As New Collection
            For Each Printer As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
                Ret.Add(Printer, Printer)
            Next
            Return Ret
        End Get
    End Property
End Class
End Namespace
