Namespace CodePrinting
Partial Friend Class AppOptions2

    Friend Sub ReloadIfChanged()
        'Check if template was modified.  If so, reload it.
        Dim settingsPath As String = PrintHelpers.CreateDetailsPath()
        Dim lastWrite = System.IO.File.GetLastWriteTime(settingsPath)

        ' Reload only if the file is over 20 seconds newer than Config's stored date, not this
        ' instance's date.
        If DateDiff(DateInterval.Second, PrintHelpers.Config.ExpiryDate, lastWrite) > 20 Then
            PrintHelpers.Log.WriteToFile(EmbeddedStringTable.GetString(14795))
            PrintHelpers.Config.LoadPrintSettings()
            PrintHelpers.Log.WriteToFile(EmbeddedStringTable.GetString(14922))
        End If
    End Sub

    ''' <summary>Draw the source-code table's grid lines.</summary>
    Friend ShowGrid As Boolean
    ''' <summary>The paper sizes the chosen printer offers, as the options window lists them.</summary>
    Friend AvailablePaperSizes As New Collection
    Friend Style As New WindowStyle

    Friend Class WindowStyle
        ''' <summary>The windows' background colour name; empty for the default.</summary>
        Friend WindowBackground As String = ""
    End Class

    ''' <summary>Tracing follows the diagnostic log's switch.</summary>
    Friend ReadOnly Property TraceEnabled As Boolean
        Get
            Return PrintHelpers.Log IsNot Nothing AndAlso PrintHelpers.Log.IsEnabled
        End Get
    End Property

End Class
End Namespace
