' Keeps a lookup table of keyword rules loaded from an XML file and answers whether a given word
' is one of them. IsInstruction normalises the word and loads the table on first use through
' LoadKeywords. On a hit it remembers the matching KeywordEntry, and the read-only properties then
' report that remembered entry's fields. LoadKeywords turns each selected XML node into a
' KeywordEntry keyed by its lowered text and skips any node whose attributes are missing or
' malformed. Dispose empties the table.
Option Strict On

Imports System.Xml
Imports System.IO

Namespace CodePrinting
Friend Class KeywordIndex
    Implements IDisposable

    Private Const C_KEYWORDS As String = "Keywords"
    ''' <summary>
    ''' Maps lowered keyword text to its KeywordEntry; it is filled only by LoadKeywords and emptied
    ''' only by ReleaseResources.
    ''' </summary>
    Private m_ht As Hashtable
    ''' <summary>
    ''' Last entry found by IsInstruction; a failed lookup leaves it unchanged, so the properties
    ''' keep reporting the previous hit.
    ''' </summary>
    Private m_keyword As KeywordEntry
    Private disposed As Boolean = False

    Friend Sub New()
        MyBase.New()
        m_ht = New Hashtable

    End Sub

    ''' <summary>
    ''' These properties read the last selected rule. Until IsInstruction has succeeded once,
    ''' m_keyword is Nothing and reading any of them throws.
    ''' </summary>
    Friend ReadOnly Property IsProcedural As Boolean
        Get
            Return m_keyword.IsBold
        End Get
    End Property

    Friend ReadOnly Property IsClass As Boolean
        Get
            Return m_keyword.IsItalic
        End Get
    End Property

    Friend ReadOnly Property IsForm As Boolean
        Get
            Return m_keyword.IsUnderline
        End Get
    End Property

    Friend ReadOnly Property HasWildcard As Boolean
        Get
            Return m_keyword.HasWildcard
        End Get
    End Property

    ''' <summary>
    ''' The Integer position is widened to Long here and in EndLineNo.
    ''' </summary>
    Friend ReadOnly Property StartLineNo As Long
        Get
            Return m_keyword.StartPosition
        End Get
    End Property

    Friend ReadOnly Property EndLineNo As Long
        Get
            Return m_keyword.EndPosition
        End Get
    End Property

    ''' <summary>
    ''' Writes a heading and then one line per pair of the given table, numbered from 1. It lists
    ''' ht_p, not this object's own table, and Hashtable enumeration order is unspecified.
    ''' </summary>
    Friend Sub PrintKeywords(ByVal ht_p As Hashtable)
        Dim de As IDictionaryEnumerator
        Dim inx As Integer
        de = ht_p.GetEnumerator()
        inx = 0
        Console.WriteLine(EmbeddedStringTable.GetString(8473))

        While de.MoveNext()
            inx += 1
            Console.WriteLine(EmbeddedStringTable.GetString(8518), inx, de.Key, de.Value)

        End While
        Console.WriteLine()
    End Sub

    Friend ReadOnly Property IsStrikeout As Boolean
        Get
            Return m_keyword.IsStrikeout
        End Get
    End Property

    Friend Function IsInstruction(ByVal keyProg As String) As Boolean
        Dim z As String
        Dim blOK As Boolean = True
        ' Trims and lowers with the same culture LoadKeywords uses for keys, so "  Do " and "do"
        ' hit the same entry.
        z = Trim(keyProg).ToLower(PrintHelpers.Culture)

        ' The table is loaded lazily. If loading finds no file or stores no entries, the table
        ' stays empty and the next call tries to load again.
        If m_ht.Count = 0 Then
            LoadKeywords()
        End If
        If m_ht.ContainsKey(z) Then
            m_keyword = DirectCast(m_ht(z), KeywordEntry)
            blOK = True
        Else
            blOK = False
        End If
        Return blOK
    End Function

    ''' <summary>
    ''' Returns True once the file was read, even if every node was skipped. Returns False when the
    ''' file is absent or when loading fails with a SystemException such as an XmlException or
    ''' IOException.
    ''' </summary>
    Friend Function LoadKeywords() As Boolean

        'alle Schlüsselwörter lesen
        Dim strModul = ""
        Dim xvAll As XmlDocument
        Dim l As XmlNodeList
        Dim nodOne As XmlNode
        Dim strProiXMLFileName As String
        Dim keyword As KeywordEntry
        Dim tag As String
        Dim x As String, y As String, kx As String, ky As String
        Dim linx As String, vbaxrw As String, krw As String
        Dim ls() As String
        Dim aktiv As String

        xvAll = New XmlDocument

        Try

            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(8549), EmbeddedStringTable.GetString(8566), "")
            strProiXMLFileName = PrintHelpers.CreateTocPath()

            If File.Exists(strProiXMLFileName) Then
                ' With no resolver, external resources referenced by the document are not fetched
                ' during Load.
                xvAll.XmlResolver = Nothing
                xvAll.Load(strProiXMLFileName)
                l = xvAll.SelectNodes(EmbeddedStringTable.GetString(8607))

                ' Each node is handled in its own Try, so a bad node only drops that node. A
                ' missing attribute throws NullReferenceException below, and that exception is
                ' swallowed.
                For Each nodOne In l
                    Try
                        keyword = New KeywordEntry

                        ' Lower-cased with the lookup culture so that keys match IsInstruction.
                        ' A marker substring is removed before trimming.
                        tag = nodOne.Attributes(EmbeddedStringTable.GetString(8626)).Value.ToLower(PrintHelpers.Culture)

                        tag = tag.Replace(EmbeddedStringTable.GetString(8635), "").Trim
                        linx = Trim(nodOne.Attributes(EmbeddedStringTable.GetString(8638)).Value)
                        vbaxrw = Trim(nodOne.Attributes(EmbeddedStringTable.GetString(8651)).Value)
                        aktiv = Trim(nodOne.Attributes(EmbeddedStringTable.GetString(8666)).Value)
                        'In zwei Variablen die beiden Werte schreiben, die
                        'durch Komma getrennt sind
                        ls = linx.Split(","c)
                        ' The position attribute must hold exactly two comma-separated numbers.
                        ' For example, "10, 20" gives StartPosition 10 and EndPosition 20, while
                        ' "10" or "10,20,30" is rejected.
                        If ls.Length <> 2 Then
                            ' The entry is skipped.
                        Else
                            x = Trim(ls(0))
                            y = Trim(ls(1))
                            If Not IsNumeric(x) Then
                                ' The entry is skipped.
                            ElseIf Not IsNumeric(y) Then
                                ' The entry is skipped.
                            Else
                                With keyword
                                    .Keyword = tag
                                    ' IsNumeric accepts values such as "2.5", which CInt rounds to
                                    ' even (2). A value outside Integer range throws
                                    ' OverflowException, and the inner Catch then skips the node.
                                    .StartPosition = CInt(x)
                                    .EndPosition = CInt(y)
                                    .HasWildcard = InStr(tag, EmbeddedStringTable.GetString(269)) > 0
                                End With
                                ' The style attribute must split into exactly three numeric parts.
                                ' The entry object filled above is stored only once this check
                                ' also passes.
                                ls = vbaxrw.Split(","c)
                                If ls.Length <> 3 Then
                                    ' The entry is skipped.
                                Else
                                    kx = Trim(ls(0))
                                    ky = Trim(ls(1))
                                    krw = Trim(ls(2))
                                    If Not IsNumeric(kx) Then
                                        ' The entry is skipped.
                                    ElseIf Not IsNumeric(ky) Then
                                        ' The entry is skipped.
                                    ElseIf Not IsNumeric(krw) Then
                                        ' The entry is skipped.
                                    Else

                                        With keyword
                                            .Keyword = tag
                                            .StartPosition = CInt(x)
                                            .EndPosition = CInt(y)
                                            .HasWildcard = InStr(tag, EmbeddedStringTable.GetString(269)) > 0
                                            ' Each flag is set only when its part equals the fixed
                                            ' flag string exactly; any other number leaves it
                                            ' False. Strikeout comes from the separate fourth
                                            ' attribute, which the numeric checks do not cover.
                                            .IsBold = (kx = EmbeddedStringTable.GetString(6624))
                                            .IsItalic = (ky = EmbeddedStringTable.GetString(6624))
                                            .IsUnderline = (krw = EmbeddedStringTable.GetString(6624))
                                            .IsStrikeout = (aktiv = EmbeddedStringTable.GetString(6624))
                                        End With

                                        ' Hashtable.Add throws ArgumentException on a duplicate
                                        ' key, and the inner Catch swallows it, so the first node
                                        ' with a given tag wins. Calling LoadKeywords again on a
                                        ' filled table adds no tag that is already present.
                                        m_ht.Add(tag, keyword)
                                    End If
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        ' The entry is skipped.
                    End Try
                Next
                Return True

            Else
                ' The missing path is shown in a message box. Nothing is added to the table, so
                ' IsInstruction will retry the load and show the box again on its next call.
                MsgBox(String.Format(EmbeddedStringTable.GetString(8711), strProiXMLFileName))
                Return False
            End If

        Catch ex As SystemException
            ' Errors from building the path, reading or parsing the file, or selecting nodes land
            ' here, before any entry is added. The module name passed to the reporter is empty.
            PrintHelpers.ReportException(ex, strModul)
            Return False
        End Try

    End Function


    ' dispose-Methode unterstützen
    Protected Overridable Sub ReleaseResources(ByVal disposing As Boolean)
        ' Guarded by the disposed flag so that repeated calls clear the table only once; the flag
        ' is set even when disposing is False.
        If Not Me.disposed Then
            If disposing Then
                'Alle Resourcen (managed objects) freigeben
                m_ht.Clear()
            End If
        End If
        Me.disposed = True
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        ReleaseResources(True)

        ' Tells the runtime not to finalize this object, since its resources were already
        ' released.
        GC.SuppressFinalize(Me)
    End Sub

End Class
End Namespace
