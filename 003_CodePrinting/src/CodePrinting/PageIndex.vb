' Collects index entries and their jump anchors while content is rendered, then builds a printable
' index area from them. AddOccurrence is called per rendered object and entry text. It creates the
' entry on first sight, adds an anchor to the object, and adds an occurrence linking to that
' anchor. BuildRenderArea, called after rendering, styles an index and adds only entries that have
' occurrences. ClearEntries and RemoveEntry prune the collected set in between.
Imports BelveNex.PrintPreview
Imports C1.C1Preview

Namespace CodePrinting
''' <summary>
''' Hilfsklasse zur Erstellung von Indexeinträgen
''' </summary>
Friend Class PageIndex
    Private m_sIndexTitle As String
    Private Const HEADER_IndexLabelStyleName As String = "Trebuchet MS"
    ''' <summary>
    ''' Keyed by exact entry text with the default comparer, so texts differing only in case become
    ''' separate index entries.
    ''' </summary>
    Private m_indexEntries As Dictionary(Of String, C1.C1Preview.IndexEntry)

    Public Sub New()
        m_sIndexTitle = EmbeddedStringTable.GetString(8456)
        m_indexEntries = New Dictionary(Of String, C1.C1Preview.IndexEntry)
    End Sub

    Friend Sub AddOccurrence(sEntry As String, rOWC As RenderObject)
        Dim anchor As C1.C1Preview.C1Anchor

        ' When index output is switched off in the configuration, nothing is recorded, so
        ' BuildRenderArea later produces an empty index.
        If Not PrintHelpers.Config.IndexSettings.OutputIndex Then
            Exit Sub
        Else
            anchor = Nothing
            If Not m_indexEntries.ContainsKey(sEntry) Then
                m_indexEntries.Add(sEntry, New C1.C1Preview.IndexEntry(sEntry))
            End If
            ' The anchor name combines the render object's hash code and the entry text, so each
            ' object gets its own jump target for that entry. The occurrence refers to the anchor
            ' by that name.
            anchor = New C1.C1Preview.C1Anchor(String.Format(EmbeddedStringTable.GetString(8394), rOWC.GetHashCode, sEntry))
            rOWC.Anchors.Add(anchor)
            m_indexEntries(sEntry).Occurrences.Add(New IndexEntryOccurrence(New C1.C1Preview.C1LinkTargetAnchor(anchor.Name)))
        End If
    End Sub

    Friend Sub ClearEntries()
        m_indexEntries.Clear()
    End Sub

    Friend Sub RemoveEntry(sIndexEntry As String)

        ' Dictionary.Remove returns False for an unknown key instead of throwing.
        m_indexEntries.Remove(sIndexEntry)
    End Sub

    Friend Function BuildRenderArea(rRD As S1PrintDocument) As S1RenderArea

        Dim strModule As String = ""
        Dim rIndex As C1.C1Preview.RenderIndex = New C1.C1Preview.RenderIndex
        Dim rIndexRenderArea As S1RenderArea = New S1RenderArea(rRD)
        Dim ie As C1.C1Preview.IndexEntry

        Try

            PrintHelpers.Log.SetContext(m_sIndexTitle, EmbeddedStringTable.GetString(3345), "")

            rIndexRenderArea.SetPageHeaderFooter(EmbeddedStringTable.GetString(8409), PrintHelpers.BuildDocumentInfo(PrintHelpers.ActiveProject, PrintHelpers.ActiveComponent), 3, False, True)

            PrintHelpers.IsLogEnabled = True

            PrintHelpers.ProcessPendingEvents()

            'Indexeinträge erstellen;
            With rIndex
                .HeadingStyle.FontName = EmbeddedStringTable.GetString(8424)
                .HeadingStyle.FontSize = 12.0F
                .HeadingStyle.FontBold = True
                If PrintHelpers.Config.FontManager.ColorMode = True Then
                    ' Select Case on the constant 1 always takes Case 1, so colour mode always
                    ' gives a dark blue heading.
                    Select Case 1
                        Case 1
                            .HeadingStyle.TextColor = Drawing.Color.DarkBlue
                    End Select
                Else
                    .HeadingStyle.TextColor = Drawing.Color.Black
                End If
                .HeadingStyle.Padding.Top = CType(EmbeddedStringTable.GetString(8449), C1.C1Preview.Unit)
                .EntryStyles(0).FontName = EmbeddedStringTable.GetString(8424)
                .EntryStyles(0).FontSize = 8.0F
                .EntryStyles(0).TextColor = Drawing.Color.Black
                .RunIn = True
                .PageNumbersAtRight = True
                .FillChar = " "c
            End With

            ' The index is attached before its entries are added; entries added below go into the
            ' same object, so they still appear in the area.
            rIndexRenderArea.Children.Add(rIndex)

            For Each ie In m_indexEntries.Values
                ' Entries without any occurrence are left out of the printed index.
                If ie.HasOccurrences Then
                    rIndex.Entries.Add(ie)
                End If
            Next ie

        Catch ex As Exception
            ' On failure the exception is reported and the area is still returned, possibly
            ' without its styling or entries.
            PrintHelpers.ReportException(ex, strModule)
        End Try

        Return rIndexRenderArea

    End Function


End Class
End Namespace
