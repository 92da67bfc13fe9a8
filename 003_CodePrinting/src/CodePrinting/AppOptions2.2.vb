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

End Class
End Namespace
