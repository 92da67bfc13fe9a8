' Collects S1PrintDocument objects into a C1MultiDocument so they can be previewed and printed as
' one job, and answers printer and paper-size queries through System.Drawing.Printing. Both
' AddDocument overloads can first pad a document with BlankEvenPage, then put it into the base
' Items collection and force a garbage collection. Only the insert overload copies Landscape from
' the incoming document, and only the append overload copies its line-number render object. The
' other properties just store values, except that Printer falls back to the system default until a
' name is set.
Imports C1.C1Preview
Imports C1.C1Report
Imports System.Math
Imports VB = Microsoft.VisualBasic

Namespace BelveNex.PrintPreview
Public Class S1MultiDocument
    Inherits C1MultiDocument

    Dim m_Reserved As Boolean
    ''' <summary>
    ''' Holds the line-number object of the most recently appended document that had one, unless
    ''' roLineNumber is set directly.
    ''' </summary>
    Dim mc_LineNumber As C1.C1Preview.RenderObject
    Dim m_Landscape As Boolean
    Dim m_SilentPreview As Boolean
    Dim m_ProductVersion As String
    Dim m_ShowProgress As Boolean
    Dim m_Printer As String

    Sub New()
        MyBase.New()

        Me.DoEvents = True
        Me.Landscape = False
        m_ShowProgress = False
    End Sub

    Public Property roLineNumber() As C1.C1Preview.RenderObject
        Get
            Return mc_LineNumber
        End Get
        Set(ByVal Value As C1.C1Preview.RenderObject)
            mc_LineNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Always appends two empty render objects, whatever the document's current page count; the
    ''' first carries the resolve script, and the preview engine decides what it does.
    ''' </summary>
    Private Sub BlankEvenPage(ByVal doc As BelveNex.PrintPreview.S1PrintDocument)
        Dim t As C1.C1Preview.RenderEmpty
        t = New C1.C1Preview.RenderEmpty
        t.ObjectResolvedScript = "Void Orig"
        doc.Body.Children.Add(t)
        doc.Body.Children.Add(New C1.C1Preview.RenderEmpty)
    End Sub

    ''' <summary>
    ''' Applies the same padding to a document without adding it to this collection.
    ''' </summary>
    Public Sub MakeEvenPages(ByVal doc As BelveNex.PrintPreview.S1PrintDocument)
        BlankEvenPage(doc)
    End Sub

    Public Sub AddDocument(ByVal doc As BelveNex.PrintPreview.S1PrintDocument, ByVal EnsureEvenPages As Boolean)
        If EnsureEvenPages = True Then
            BlankEvenPage(doc)
        End If

        ' A later document without a line-number object leaves the earlier one in place.
        If Not doc.roLineNumber Is Nothing Then
            roLineNumber = doc.roLineNumber
        End If

        ' The padding is added before this point, so it is already part of the document when it
        ' joins Items.
        MyBase.Items.Add(doc)

        ' This clears only the local parameter, because Items still holds the document, so the
        ' collection cannot reclaim it; WaitForPendingFinalizers blocks until queued finalizers
        ' finish.
        doc = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub

    Public Sub AddDocument(ByVal doc As BelveNex.PrintPreview.S1PrintDocument, ByVal Index As Integer, ByVal EnsureEvenPages As Boolean)
        ' Replaces any Landscape value set earlier, so the last inserted document decides the
        ' orientation.
        m_Landscape = doc.Landscape

        If EnsureEvenPages = True Then
            BlankEvenPage(doc)
        End If

        MyBase.Items.Insert(Index, doc)
        doc = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub

    Public ReadOnly Property Ready() As Boolean
        Get
            ' True only when the base BusyState is exactly Ready.
            Return MyBase.BusyState = BusyStateEnum.Ready
        End Get
    End Property
    Public Property Landscape() As Boolean
        Get
            Return m_Landscape
        End Get
        Set(ByVal Value As Boolean)
            m_Landscape = Value
        End Set
    End Property

    Public Property Reserved() As Boolean
        Get
            Return m_Reserved
        End Get
        Set(ByVal value As Boolean)
            m_Reserved = value
        End Set
    End Property

    <System.ComponentModel.Description("Get the list of installed printers.")> Public Function InstalledPrinters() As Collection

        Dim ipc As New Collection
        Dim i As Integer
        Dim ips As String

        For i = 0 To System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count - 1
            ips = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Item(i)
            ' Each printer name is both the item and its key, so a repeated name would make
            ' Collection.Add raise an error.
            ipc.Add(ips, ips,,)
        Next

        Return ipc

    End Function

    <System.ComponentModel.Description("Get the list of papersizes supported by the installed current printer.")> Public Function PaperSizes(ByVal PrinterName As String) As Collection

        Dim psc As New Collection
        Dim pd As New Printing.PrintDocument

        With pd.PrinterSettings
            .PrinterName = PrinterName

            ' If the name is not a valid printer, an empty collection is returned.
            If .IsValid Then
                For Each ips As System.Drawing.Printing.PaperSize In .PaperSizes
                    ' Keeps only sizes whose Kind is a defined PaperKind member, which drops
                    ' driver-specific custom sizes.
                    If System.Enum.IsDefined((ips.Kind).GetType, ips.Kind) Then
                        ' Sizes are keyed by RawKind, so for duplicate kinds only the first size
                        ' is kept.
                        If psc.Contains(CStr(ips.RawKind)) = False Then
                            psc.Add(ips, CStr(ips.RawKind),,)
                        End If
                    End If
                Next
            End If
        End With


        pd.Dispose()
        pd = Nothing

        Return psc

    End Function

    <System.ComponentModel.Description("Get/set the name of the current printer.")> Public Property Printer() As String
        Get
            ' Until a name is set, a new PrinterSettings reports the system default printer.
            If m_Printer Is Nothing Then
                Dim ps As New System.Drawing.Printing.PrinterSettings
                Return ps.PrinterName
            End If
            Return m_Printer
        End Get

        Set(ByVal Value As String)
            ' The name is not checked against the installed printers, and setting Nothing returns
            ' to the default printer.
            m_Printer = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds the same name-keyed list as InstalledPrinters on each read.
    ''' </summary>
    <System.ComponentModel.Description("Returns a list of installed printers.")> Public ReadOnly Property Printers() As Collection
        Get
            Dim ipc As New Collection
            Dim i As Integer
            Dim ips As String

            For i = 0 To System.Drawing.Printing.PrinterSettings.InstalledPrinters.Count - 1
                ips = System.Drawing.Printing.PrinterSettings.InstalledPrinters.Item(i)
                ipc.Add(ips, ips,,)
            Next

            Return ipc
        End Get
    End Property

    Public Property ProductVersion() As String
        Get
            Return m_ProductVersion
        End Get
        Set(ByVal Value As String)
            m_ProductVersion = Value
        End Set
    End Property

    Public Property ShowProgress() As Boolean
        Get
            Return m_ShowProgress
        End Get
        Set(ByVal Value As Boolean)
            m_ShowProgress = Value
        End Set
    End Property

End Class
End Namespace
