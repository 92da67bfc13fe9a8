Imports System.Windows.Forms
Imports C1.C1Preview
Imports BelveNex.PrintPreview
Imports BelveNexTools.Interop.VBAExtensibility

Namespace CodePrinting
''' <summary>
''' Builds the cover sheet of the printout: it loads a configured text or RTF file into an
''' off-screen RichTextBox, fills its tags with date, time, project and environment values, and adds
''' the result to a render area that starts on its own page.
''' </summary>
Class ReportPrinter

    ''' <summary>
    ''' Used as the file context for the log.
    ''' </summary>
    Private msFILE_NAME As String = "CGetAndDeploy"
    Private Const msFONT_NAME As String = "Trebuchet MS"

    Public Sub New()

    End Sub

#Region "Functions for building the cover sheet of the printout"

    ''' <summary>
    ''' A plain String.Replace on the raw RTF markup replaces every occurrence, so a tag only
    ''' matches if it appears unbroken in the markup, and each call reloads the whole box content.
    ''' </summary>
    Private Sub sReplaceInRTF(ByRef rtfBox As RichTextBox, ByVal sTag As String, ByVal sValue As String)
        ' Backslashes and braces are RTF control characters, so a text value has them escaped.
        If sValue IsNot Nothing Then sValue = sValue.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}")
        ' This runs after escaping, so the fallback text is inserted unescaped.
        If sValue Is Nothing Then sValue = EmbeddedStringTable.GetString(7151)
        rtfBox.Rtf = rtfBox.Rtf.Replace(sTag, sValue)
    End Sub

    ''' <summary>
    ''' Replaces each token enclosed by the delimiter with the value of the environment variable of that name.
    ''' Tokens without such a variable stay as they are.
    ''' </summary>
    ''' <param name="rtfBox">Rich text box holding the cover sheet.</param>
    Friend Sub ExpandEnvironmentTokens(ByRef rtfBox As RichTextBox)
        ' Scans the displayed text for delimiter pairs; with delimiters at 4 and 9, the name is
        ' taken from 5 with length 9-4-1 = 4, and positions 4 to 9 (length 6) are replaced by the
        ' value.
        Dim iStart, iEnd As Integer
        Dim sVariableName As String = ""
        Dim sValue As String = ""
        Dim bSearch As Boolean = True
        iStart = 0
        While bSearch
            ' Find returns -1 when no further delimiter exists, which ends the loop through the
            ' Else branch.
            iStart = rtfBox.Find(EmbeddedStringTable.GetString(7218), iStart, RichTextBoxFinds.None)
            If Not (iStart < 0) Then
                ' The closing delimiter is searched from one past the opening one.
                iEnd = rtfBox.Find(EmbeddedStringTable.GetString(7218), iStart + 1, RichTextBoxFinds.None)
                If Not (iEnd > 0) Then
                    bSearch = False
                Else
                    ' Adjacent delimiters hold an empty name, so the scan just moves one position
                    ' on.
                    If iEnd > iStart + 1 Then
                        rtfBox.SelectionStart = iStart + 1
                        rtfBox.SelectionLength = iEnd - iStart - 1
                        sVariableName = rtfBox.SelectedText
                        rtfBox.SelectionStart = iStart
                        rtfBox.SelectionLength = iEnd - iStart + 1
                        sValue = Environ(sVariableName)
                        ' Environ gives an empty string for a variable that does not exist.
                        If sValue <> "" Then
                            ' iStart is not advanced, so the next search begins at the first
                            ' character of the inserted value and delimiters inside that value are
                            ' scanned too.
                            rtfBox.SelectedText = sValue
                        Else
                            ' Moving past the opening delimiter lets the closing delimiter of this
                            ' unknown token act as the opening delimiter of the next pair.
                            iStart = iStart + 1
                        End If
                    Else
                        iStart = iStart + 1
                    End If
                End If
            Else
                bSearch = False
            End If
        End While
    End Sub

    ''' <summary>
    ''' Adds the cover sheet to the report area. The cover sheet is read from the configured
    ''' text or RTF file and its tags are replaced with date, time and project information.
    ''' </summary>
    ''' <param name="oPrintDocument">Document whose page settings are used for the cover sheet.</param>
    ''' <param name="c1Report">Render area that receives the cover sheet.</param>
    Friend Sub BuildPrintLayout(ByVal oPrintDocument As S1PrintDocument, ByRef c1Report As S1RenderArea)
        Dim sFile As String = ""
        ' Following variables used to build the RTF for printing

        Dim oLayoutChangeNewPage As LayoutChangeNewPage
        Dim sReportText As String = ""
        ' Used only off-screen, as the RTF loader and for Find and selection in
        ' ExpandEnvironmentTokens.
        Dim rtfBox As New RichTextBox
        Dim oRenderRichText As RenderRichText = Nothing
        Try
            PrintHelpers.Log.SetContext(msFILE_NAME, EmbeddedStringTable.GetString(7221), "")
            PrintHelpers.IsLogEnabled = True
            ' -- coverpage print -----------------------------------------------------------------------
            Dim oPageLayout As New PageLayout
            oPageLayout.PageHeader = New RenderEmpty
            oPageLayout.PageFooter = New RenderEmpty
            ' Make sure that the body will start on a new page with this layout.
            oLayoutChangeNewPage = New LayoutChangeNewPage(oPageLayout)

            ' The layout change makes the render area begin on a new page with its own layout.
            c1Report.LayoutChangeBefore = oLayoutChangeNewPage


            oLayoutChangeNewPage.Nested = True
            ' The layout actually applied gets the print document's page settings and an empty
            ' header and footer.
            oLayoutChangeNewPage.PageLayout = New PageLayout()
            oLayoutChangeNewPage.PageLayout.PageSettings = oPrintDocument.PageLayout.PageSettings
            oLayoutChangeNewPage.PageLayout.PageFooter = New RenderEmpty
            oLayoutChangeNewPage.PageLayout.PageHeader = New RenderEmpty

            ' No extra break is added, since the layout change already starts a new page.
            c1Report.BreakBefore = BreakEnum.None

            ' print the cover sheet
            PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_COVERSHEET

            ' Trim turns a Nothing value into an empty string, so a missing value counts as blank;
            ' And evaluates both operands.
            If PrintHelpers.Config.Coversheet.Enabled And Trim(PrintHelpers.Config.Coversheet.Value) <> "" Then
                ' A value that starts with this table text skips the cover sheet entirely.
                If Not PrintHelpers.StartsWithText(PrintHelpers.Config.Coversheet.Value, EmbeddedStringTable.GetString(7254)) Then
                    Try

                        ' A missing or unreadable file throws here, and the inner handler shows
                        ' the path and exception text.
                        FileOpen(1, PrintHelpers.Config.Coversheet.Value, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                        sReportText = InputString(1, FileLen(PrintHelpers.Config.Coversheet.Value))

                        FileClose(1)
                        ' EndsWith is case-sensitive, so another extension only shows the message
                        ' and processing goes on with an empty box, adding an empty cover sheet.
                        If PrintHelpers.Config.Coversheet.Value.EndsWith(".txt") Then
                            rtfBox.LoadFile(PrintHelpers.Config.Coversheet.Value, RichTextBoxStreamType.PlainText)
                        ElseIf PrintHelpers.Config.Coversheet.Value.EndsWith(".rtf") Then
                            rtfBox.LoadFile(PrintHelpers.Config.Coversheet.Value, RichTextBoxStreamType.RichText)
                        Else
                            PrintHelpers.ShowMessage(String.Format(PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(7283)), PrintHelpers.Config.Coversheet.Value), "", MsgBoxStyle.Exclamation)
                        End If

                        ' Fill the letter text with the prepared data
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7292), FormatDateTime(Now, DateFormat.GeneralDate))
                        ' Each call reads Now again, so the date and time values can differ if the
                        ' clock moves on between calls.
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7321), FormatDateTime(Now, DateFormat.LongDate))
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7344), FormatDateTime(Now, DateFormat.ShortDate))
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7369), FormatDateTime(Now, DateFormat.LongTime))
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7392), FormatDateTime(Now, DateFormat.ShortTime))
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7417), Now.ToString)
                        ' This tag is removed by replacing it with an empty string.
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7432), "")
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7447), FormatDateTime(Now, DateFormat.GeneralDate))
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7474), FormatDateTime(Now, DateFormat.LongDate))
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7495), FormatDateTime(Now, DateFormat.ShortDate))
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7518), FormatDateTime(Now, DateFormat.LongTime))
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7539), FormatDateTime(Now, DateFormat.ShortTime))
                        ' A non-project ActiveProject throws InvalidCastException here, and a
                        ' Nothing one makes .Name throw; either way the inner handler reports it
                        ' and no cover sheet is added.
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7562), CType(PrintHelpers.ActiveProject, _VBProject).Name)
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7589), CType(PrintHelpers.ActiveProject, _VBProject).Name)
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7616), CType(PrintHelpers.ActiveProject, _VBProject).Name)
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7645), CType(PrintHelpers.ActiveProject, _VBProject).FileName)
                        ' Only the file name, without its directory, is inserted for this tag.
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7682), System.IO.Path.GetFileName(CType(PrintHelpers.ActiveProject, _VBProject).FileName))

                        ' Description of the product
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7731), CType(PrintHelpers.ActiveProject, _VBProject).Description)
                        sReplaceInRTF(rtfBox, EmbeddedStringTable.GetString(7772), CType(PrintHelpers.ActiveProject, _VBProject).Description)

                        ' Environment tokens are expanded after the fixed tags, so delimited names
                        ' inside inserted project values are expanded as well.
                        ExpandEnvironmentTokens(rtfBox)

                        ' The finished RTF markup, not the plain text, is handed to the renderer.
                        oRenderRichText = New RenderRichText(rtfBox.Rtf)
                        c1Report.Children.Add(oRenderRichText)

                        PrintHelpers.CurrentPrintSection = PrintHelpers.PrintSection.PRINTING_SOURCE_CODE
                    Catch ex As Exception
                        ' The exception does not propagate, so printing continues without the
                        ' cover sheet.
                        PrintHelpers.ShowMessage(String.Format(PrintHelpers.Labels.ReadText(EmbeddedStringTable.GetString(7815)), PrintHelpers.Config.Coversheet.Value, ex.ToString), "", MsgBoxStyle.Exclamation)
                    End Try

                End If


            End If

        Catch ex As Exception
            PrintHelpers.ReportException(ex, sFile)
        End Try
    End Sub
#End Region
End Class
End Namespace
