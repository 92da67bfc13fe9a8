' Reads and writes printing options held by AppOptions2: divider-line settings for each indent
' kind, and a collection of custom fonts. ApplyFontSetting and SaveFontSetting build the same
' section name from the indent kind, so a value written by one is found by the other. The line
' color round-trips as either a color name or numeric components. LoadCustomFonts rebuilds the
' font collection in PrintHelpers.Config from nodes of PrintHelpers.SettingsDocument.
' SaveCustomFonts writes the color mode and, only in color mode, each font's settings. Each method
' sets a log context first and passes any exception to PrintHelpers.ReportException instead of
' rethrowing, so a failure ends the method quietly and leaves in place whatever it had already
' changed.
Namespace CodePrinting
Partial Friend Class AppOptions2

    ''' <summary>
    ''' Clears the read-only and hidden attributes of an existing file; a path that does not exist
    ''' is a no-op.
    ''' </summary>
    Public Sub ClearReadOnly(ByVal path As String)

        If IO.File.Exists(path) = True Then

            Dim f As New IO.FileInfo(path)


            ' Masking against one flag tests a single bit: for ReadOnly plus Archive (1 + 32 =
            ' 33), 33 And 1 is 1, and 33 And Not 1 leaves 32, so the other attributes survive.
            If (f.Attributes And IO.FileAttributes.ReadOnly) > 0 Then

                f.Attributes = f.Attributes And Not IO.FileAttributes.ReadOnly

            End If

            ' Hidden (bit value 2) is cleared the same way; each assignment to Attributes is
            ' applied to the file on disk at once.
            If (f.Attributes And IO.FileAttributes.Hidden) > 0 Then

                f.Attributes = f.Attributes And Not IO.FileAttributes.Hidden

            End If

        End If

    End Sub

    ''' <summary>
    ''' True only for an exact match with one of three table strings; LoadCustomFonts accepts only
    ''' two of these (17973 and 6624) for its boolean attributes.
    ''' </summary>
    Friend Function IsAffirmative(ByVal value As String) As Boolean

        If value = EmbeddedStringTable.GetString(17968) Or value = EmbeddedStringTable.GetString(6624) Or value = EmbeddedStringTable.GetString(17973) Then

            Return True

        Else

            Return False

        End If

    End Function

    ''' <summary>
    ''' Loads the divider-line options for one indent kind from the configuration into
    ''' PrintHelpers.Config.DividerLineOptions(kind).
    ''' </summary>
    Private Sub ApplyFontSetting(ByVal kind As PrintHelpers.IndentKind)

        Dim errorInfo As String = ""

        Try

            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(14151), EmbeddedStringTable.GetString(17982), "")

            Dim section As String = EmbeddedStringTable.GetString(18005)

            ' Only IndentOne gets a suffix; every other kind reads the base section, so
            ' SaveFontSetting must extend the name the same way.
            Select Case kind

                Case PrintHelpers.IndentKind.IndentOne

                    section &= EmbeddedStringTable.GetString(18038)

            End Select

            With PrintHelpers.Config.DividerLineOptions(kind)

                .Kind = CType(ReadConfigValue(section, EmbeddedStringTable.GetString(12989), PrintHelpers.HeaderKind.HeaderPage, 0, 4), PrintHelpers.HeaderKind)

            End With

            ' Border values live in a subsection named by appending a further suffix to whichever
            ' section was chosen above.
            section &= EmbeddedStringTable.GetString(18061)

            With PrintHelpers.Config.DividerLineOptions(kind).Border

                Dim colorText As String = CStr(ReadConfigValue(section, EmbeddedStringTable.GetString(15388), EmbeddedStringTable.GetString(15714), -1, -1))


                ' If the separator is present, the text holds numeric components; otherwise it is
                ' treated as a color name.
                If PrintHelpers.ContainsText(colorText, EmbeddedStringTable.GetString(1907)) = True Then

                    Dim parts As String() = Split(colorText, EmbeddedStringTable.GetString(1907))

                    ' Three parts are red, green and blue. A part that is not numeric or lies
                    ' outside 0 to 255 fails the Byte conversion and ends up in the Catch.
                    If UBound(parts) = 2 Then

                        Dim byRed As Byte = CType(parts(0), Byte)
                        Dim byGreen As Byte = CType(parts(1), Byte)
                        Dim byBlue As Byte = CType(parts(2), Byte)

                        .LineColor = System.Drawing.Color.FromArgb(byRed, byGreen, byBlue)

                    Else

                        ' Four parts, as SaveFontSetting writes them, start with alpha, which is
                        ' skipped. For example, alpha 255, red 10, green 20, blue 30 gives
                        ' FromArgb(10, 20, 30), which is always opaque.
                        Dim byRed As Byte = CType(parts(1), Byte)
                        Dim byGreen As Byte = CType(parts(2), Byte)
                        Dim byBlue As Byte = CType(parts(3), Byte)

                        .LineColor = System.Drawing.Color.FromArgb(byRed, byGreen, byBlue)

                    End If

                Else

                    .LineColor = System.Drawing.Color.FromName(colorText)

                End If

                ' The width is converted to Short; its default, table string 8962, is also the
                ' default for the id and flag attributes in LoadCustomFonts.
                .LineWidth = CType(ReadConfigValue(section, EmbeddedStringTable.GetString(15695), EmbeddedStringTable.GetString(8962), -1, -1), Short)

            End With

        Catch exc As Exception

            PrintHelpers.ReportException(exc, errorInfo)

        End Try


    End Sub

    ''' <summary>
    ''' Replaces the custom font collection with one entry per node selected from the settings
    ''' document.
    ''' </summary>
    Friend Sub LoadCustomFonts()

        Dim errorInfo As String = ""

        Try

            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(14151), EmbeddedStringTable.GetString(18072), "")

            Dim fontNodes As Xml.XmlNodeList = PrintHelpers.SettingsDocument.SelectNodes(EmbeddedStringTable.GetString(18091))

            ' Emptying the collection first keeps repeated loads from piling up entries; if a
            ' later node throws, the Catch stops the loop and only the fonts added before it
            ' remain.
            PrintHelpers.Config.FontManager.CustomFontItems.RemoveAll()

            For Each fontNode As Xml.XmlNode In fontNodes


                Dim key As String = GetAttributeOrDefault(fontNode, EmbeddedStringTable.GetString(8626), "")
                Dim idText As String = GetAttributeOrDefault(fontNode, EmbeddedStringTable.GetString(18128), EmbeddedStringTable.GetString(8962))
                Dim caption As String = GetAttributeOrDefault(fontNode, EmbeddedStringTable.GetString(18133), "")
                Dim nameText As String = GetAttributeOrDefault(fontNode, EmbeddedStringTable.GetString(18156), EmbeddedStringTable.GetString(18173))
                ' A missing size attribute defaults to 9.
                Dim sizeText As String = GetAttributeOrDefault(fontNode, EmbeddedStringTable.GetString(18196), CStr(9))
                Dim foreText As String = GetAttributeOrDefault(fontNode, EmbeddedStringTable.GetString(18213), EmbeddedStringTable.GetString(18234))

                Dim backText As String = GetAttributeOrDefault(fontNode, EmbeddedStringTable.GetString(18245), EmbeddedStringTable.GetString(18266))
                Dim boldText As String = GetAttributeOrDefault(fontNode, EmbeddedStringTable.GetString(18287), EmbeddedStringTable.GetString(8962))
                Dim italicText As String = GetAttributeOrDefault(fontNode, EmbeddedStringTable.GetString(18296), EmbeddedStringTable.GetString(8962))
                Dim underlineText As String = GetAttributeOrDefault(fontNode, EmbeddedStringTable.GetString(18309), EmbeddedStringTable.GetString(8962))
                Dim flagText As String = GetAttributeOrDefault(fontNode, EmbeddedStringTable.GetString(18328), EmbeddedStringTable.GetString(8962))


                ' Three specific keys get fixed captions from the table, overriding any caption
                ' attribute on the node.
                If key = EmbeddedStringTable.GetString(18349) Then

                    caption = EmbeddedStringTable.GetString(18446)

                ElseIf key = EmbeddedStringTable.GetString(18372) Then

                    caption = EmbeddedStringTable.GetString(18469)

                ElseIf key = EmbeddedStringTable.GetString(18411) Then

                    caption = EmbeddedStringTable.GetString(18508)

                End If

                ' The stored key is a fixed prefix followed by the original key, with each of
                ' several substrings replaced by one common string, so different source keys can
                ' map to the same stored key.
                key = EmbeddedStringTable.GetString(18543) & key.Replace(EmbeddedStringTable.GetString(18556), EmbeddedStringTable.GetString(18559)).Replace(EmbeddedStringTable.GetString(18562), EmbeddedStringTable.GetString(18559)).Replace(EmbeddedStringTable.GetString(269), EmbeddedStringTable.GetString(18559)).Replace(EmbeddedStringTable.GetString(266), EmbeddedStringTable.GetString(18559)).Replace(EmbeddedStringTable.GetString(2144), EmbeddedStringTable.GetString(18559)).Replace(EmbeddedStringTable.GetString(9743), EmbeddedStringTable.GetString(18559)).Replace(EmbeddedStringTable.GetString(8956), EmbeddedStringTable.GetString(18559)).Replace(EmbeddedStringTable.GetString(18565), EmbeddedStringTable.GetString(18559))


                ' The id and size go through Int32.Parse, so a non-numeric value throws; each
                ' boolean is true only when its text equals one of two table strings.
                PrintHelpers.Config.FontManager.CustomFontItems.Add(key, Int32.Parse(idText), caption, nameText, Int32.Parse(sizeText), foreText, backText, boldText = EmbeddedStringTable.GetString(17973) Or boldText = EmbeddedStringTable.GetString(6624), italicText = EmbeddedStringTable.GetString(17973) Or italicText = EmbeddedStringTable.GetString(6624), underlineText = EmbeddedStringTable.GetString(17973) Or underlineText = EmbeddedStringTable.GetString(6624), flagText = EmbeddedStringTable.GetString(17973) Or flagText = EmbeddedStringTable.GetString(6624), False, False)


            Next fontNode


        Catch exc As Exception

            PrintHelpers.ReportException(exc, errorInfo)

        End Try


    End Sub

    ''' <summary>
    ''' Writes the divider-line options for one indent kind, building section names exactly as
    ''' ApplyFontSetting does so that the values can be read back.
    ''' </summary>
    Private Sub SaveFontSetting(ByVal kind As PrintHelpers.IndentKind)

        Dim errorInfo As String = ""

        Try

            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(14151), EmbeddedStringTable.GetString(18568), "")

            Dim section As String = EmbeddedStringTable.GetString(18005)

            Select Case kind


                Case PrintHelpers.IndentKind.IndentOne

                    section &= EmbeddedStringTable.GetString(18038)

            End Select

            With PrintHelpers.Config.DividerLineOptions(kind)

                WriteSetting(section, EmbeddedStringTable.GetString(12989), .Kind)

            End With

            section &= EmbeddedStringTable.GetString(18061)

            With PrintHelpers.Config.DividerLineOptions(kind).Border

                ' The name part is cut from the color's text form. When it begins with table
                ' string 18606, the A, R, G and B components are joined with the separator that
                ' ApplyFontSetting splits on; otherwise the name is stored and later restored with
                ' Color.FromName.
                Dim colorText As String = .LineColor.ToString
                Dim trimmedText As String = PrintHelpers.TextAfter(colorText, EmbeddedStringTable.GetString(18591))
                Dim colorName As String = PrintHelpers.TextBefore(trimmedText, EmbeddedStringTable.GetString(1447))

                If colorName.StartsWith(EmbeddedStringTable.GetString(18606)) = True Then

                    WriteSetting(section, EmbeddedStringTable.GetString(15388), .LineColor.A.ToString & EmbeddedStringTable.GetString(1907) & .LineColor.R.ToString & EmbeddedStringTable.GetString(1907) & .LineColor.G.ToString & EmbeddedStringTable.GetString(1907) & .LineColor.B.ToString)
                Else

                    WriteSetting(section, EmbeddedStringTable.GetString(15388), colorName)

                End If

                WriteSetting(section, EmbeddedStringTable.GetString(15695), .LineWidth)

            End With

        Catch exc As Exception

            PrintHelpers.ReportException(exc, errorInfo)

        End Try


    End Sub

    ''' <summary>
    ''' Persists the font manager's color mode and, when colors are in use, each custom font under a
    ''' section built from its ID.
    ''' </summary>
    Private Sub SaveCustomFonts()

        Dim errorInfo As String = ""

        Try

            PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(14151), EmbeddedStringTable.GetString(18611), "")

            Dim section As String
            Dim fontItem As BelveNex.PrintPreview.clsFontItem
            Dim fontEnumerator As IDictionaryEnumerator

            With PrintHelpers.Config.FontManager

                section = EmbeddedStringTable.GetString(15795)
                WriteSetting(section, EmbeddedStringTable.GetString(15822), .ColorMode)

            End With

            ' Per-font sections are written only when ColorUsing equals ColorMode; otherwise only
            ' the mode setting is saved.
            If PrintHelpers.Config.FontManager.ColorUsing = BelveNex.PrintPreview.enColorUsing.ColorMode Then

                ' The collection is cast to DictionaryBase to walk its entries, and each Value is
                ' cast to clsFontItem; a failed cast goes to the Catch.
                fontEnumerator = CType(PrintHelpers.Config.FontManager.CustomFontItems, DictionaryBase).GetEnumerator()

                While fontEnumerator.MoveNext()

                    fontItem = CType(fontEnumerator.Value, BelveNex.PrintPreview.clsFontItem)

                    ' Sections are keyed by ID alone, so two items that share an ID write into the
                    ' same section.
                    section = EmbeddedStringTable.GetString(18630) & CStr(fontItem.ID) & EmbeddedStringTable.GetString(18679)


                    With fontItem


                        ' The key, the caption and the fourth flag that LoadCustomFonts reads are
                        ' not written here.
                        WriteSetting(section, EmbeddedStringTable.GetString(18156), .Name)
                        WriteSetting(section, EmbeddedStringTable.GetString(18196), .Size)
                        WriteSetting(section, EmbeddedStringTable.GetString(18213), .Foreground)
                        WriteSetting(section, EmbeddedStringTable.GetString(18245), .Background)
                        WriteSetting(section, EmbeddedStringTable.GetString(18287), .Bold)
                        WriteSetting(section, EmbeddedStringTable.GetString(18296), .Italic)
                        WriteSetting(section, EmbeddedStringTable.GetString(18309), .Underline)

                    End With


                End While

            End If

        Catch exc As Exception

            PrintHelpers.ReportException(exc, errorInfo)

        End Try


    End Sub

End Class
End Namespace
