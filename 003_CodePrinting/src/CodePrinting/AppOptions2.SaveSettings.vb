' Gathers the current print configuration and this class's toolbar state, and passes each value
' with a section and key to WriteSetting. It then saves PrintHelpers.SettingsDocument to a file.
' Each group of values is read from one branch of PrintHelpers.Config, or from Toolbar. One shared
' section variable is reassigned before each group, so every WriteSetting call files its value
' under the section most recently assigned. Both colours use the same two-way text encoding. The
' save runs only after every group has been written, and any exception ends the whole run and goes
' to PrintHelpers.ReportException.
#Region " Imports "

Imports System.IO
Imports System.Globalization

#End Region

Namespace CodePrinting
Partial Friend Class AppOptions2

    ''' <summary>
    ''' An empty file_path is replaced with a path from PrintHelpers.CreateDetailsPath just before
    ''' saving. The method returns nothing and rethrows nothing, so a caller cannot learn from the
    ''' call itself whether the file was written.
    ''' </summary>
    Friend Sub SaveSettingsToFile(ByVal settings_name As String, ByVal file_path As String)

        Dim name As String = ""

        Try

            Dim log_writer As Logger = PrintHelpers.Log
            ' The logger context is set before anything else, so the entry written just before the
            ' save is made under this context.
            log_writer.SetContext(EmbeddedStringTable.GetString(14151), EmbeddedStringTable.GetString(19059), "")

            ' From here on, section is reassigned before each group. A key string can therefore
            ' repeat across sections, and only the section keeps the values apart.
            Dim section As String = EmbeddedStringTable.GetString(15331)

            ' Alternate line colour
            With PrintHelpers.Config.AlternativeLineSettings
                Dim color_text As String
                ' The colour's ToString text is cut to the part after one marker string and before
                ' another. That trimmed text then decides how the colour is stored.
                color_text = PrintHelpers.TextBefore(PrintHelpers.TextAfter(.Color.ToString, EmbeddedStringTable.GetString(18591)), EmbeddedStringTable.GetString(1447))
                ' When the trimmed text starts with the marker, the four byte components are
                ' stored in A, R, G, B order, each 0 to 255. For example, A=255, R=240, G=240,
                ' B=255 is written as those four numbers joined by the separator string. Otherwise
                ' the trimmed text itself is stored.
                If color_text.StartsWith(EmbeddedStringTable.GetString(18606)) Then
                    WriteSetting(section, EmbeddedStringTable.GetString(15388), .Color.A.ToString & EmbeddedStringTable.GetString(1907) & .Color.R.ToString & EmbeddedStringTable.GetString(1907) & .Color.G.ToString & EmbeddedStringTable.GetString(1907) & .Color.B.ToString)
                Else
                    WriteSetting(section, EmbeddedStringTable.GetString(15388), color_text)
                End If
                ' AlphaBlend and the on/off flag sit in the same section as the colour, under
                ' separate keys.
                WriteSetting(section, EmbeddedStringTable.GetString(15428), .AlphaBlend)
                WriteSetting(section, EmbeddedStringTable.GetString(15449), .UseAlternativeLineColors)
            End With

            section = EmbeddedStringTable.GetString(15498)
            With PrintHelpers.Config.DesignerImage
                ' Alignment, folder and enabled flag for the designer image all go into a single
                ' section.
                WriteSetting(section, EmbeddedStringTable.GetString(15529), .Alignment)
                WriteSetting(section, EmbeddedStringTable.GetString(15548), .ImageFolder)
                WriteSetting(section, EmbeddedStringTable.GetString(15567), .Enabled)
            End With

            Dim pen_color_text As String
            Dim pen_color As Color
            Dim file_info As FileInfo

            With PrintHelpers.Config.ConnectingLines
                section = EmbeddedStringTable.GetString(15580)
                ' The same key string is used for the enabled-style flag here and in the
                ' coversheet, index, line number, table of contents and watermark sections.
                WriteSetting(section, EmbeddedStringTable.GetString(15567), .Enabled)

                section = EmbeddedStringTable.GetString(15638)
                ' Border width and colour go into a second section, separate from the section that
                ' holds the enabled flag just above.
                WriteSetting(section, EmbeddedStringTable.GetString(15695), .Border.LineWidth)

                pen_color = .Border.LineColor
                ' This uses the same trim-and-test encoding as the alternate line colour, applied
                ' to the border's line colour. The colour is copied into pen_color first so all
                ' four components come from one value.
                pen_color_text = PrintHelpers.TextBefore(PrintHelpers.TextAfter(pen_color.ToString, EmbeddedStringTable.GetString(18591)), EmbeddedStringTable.GetString(1447))
                If pen_color_text.StartsWith(EmbeddedStringTable.GetString(18606)) Then
                    WriteSetting(section, EmbeddedStringTable.GetString(15388), pen_color.A.ToString & EmbeddedStringTable.GetString(1907) & pen_color.R.ToString & EmbeddedStringTable.GetString(1907) & pen_color.G.ToString & EmbeddedStringTable.GetString(1907) & pen_color.B.ToString)
                Else
                    WriteSetting(section, EmbeddedStringTable.GetString(15388), pen_color_text)
                End If
            End With

            With PrintHelpers.Config.Coversheet
                section = EmbeddedStringTable.GetString(15741)
                WriteSetting(section, EmbeddedStringTable.GetString(15567), .Enabled)
                WriteSetting(section, EmbeddedStringTable.GetString(15778), .Value)
            End With

            ' Current culture
            section = EmbeddedStringTable.GetString(19082)
            ' The culture's Name is stored, for example "en-US" for US English; the invariant
            ' culture's Name is an empty string.
            WriteSetting(section, EmbeddedStringTable.GetString(8626), CultureInfo.CurrentCulture.Name)

            ' These values come from this class's own Toolbar rather than from
            ' PrintHelpers.Config.
            With Toolbar
                section = EmbeddedStringTable.GetString(15222)
                WriteSetting(section, EmbeddedStringTable.GetString(15273), .Position)
                WriteSetting(section, EmbeddedStringTable.GetString(15253), .RowIndex)
                WriteSetting(section, EmbeddedStringTable.GetString(15264), .Left)
                WriteSetting(section, EmbeddedStringTable.GetString(15290), .Top)
                WriteSetting(section, EmbeddedStringTable.GetString(15312), .WhatToPrint)
            End With

            ' Fonts
            SaveFontSetting(PrintHelpers.IndentKind.IndentOne)
            ' Each call handles one indent kind; fonts are not written directly in this method.
            SaveFontSetting(PrintHelpers.IndentKind.IndentThree)
            ' Custom fonts are saved after the indent-kind fonts, by their own routine.
            SaveCustomFonts()

            With PrintHelpers.Config.ProcedureSettings
                section = EmbeddedStringTable.GetString(14741)
                ' KeepCodeLinesTogether, IsDone and Counter are written into the same section.
                WriteSetting(section, EmbeddedStringTable.GetString(15841), .KeepCodeLinesTogether)
                WriteSetting(section, EmbeddedStringTable.GetString(15894), .IsDone)
                WriteSetting(section, EmbeddedStringTable.GetString(15929), .Counter)
            End With

            With PrintHelpers.Config.IndexSettings
                section = EmbeddedStringTable.GetString(16031)
                WriteSetting(section, EmbeddedStringTable.GetString(15567), .OutputIndex)
                WriteSetting(section, EmbeddedStringTable.GetString(16058), .Placement)
            End With

            With PrintHelpers.Config.Indent
                section = EmbeddedStringTable.GetString(15942)
                ' Whether to indent and how wide the spacing is are stored as two keys in one
                ' section.
                WriteSetting(section, EmbeddedStringTable.GetString(15977), .IndentCode)
                WriteSetting(section, EmbeddedStringTable.GetString(16010), .IndentSpacing)
            End With

            ' Header
            With PrintHelpers.Config.HeaderFooter.Header
                section = EmbeddedStringTable.GetString(16085)
                ' The header takes three sections (left, centre and right). Each holds the same
                ' two keys, one for _pathValue and one for _nameValue.
                WriteSetting(section, EmbeddedStringTable.GetString(12984), .Left._pathValue)
                WriteSetting(section, EmbeddedStringTable.GetString(12195), .Left._nameValue)

                section = EmbeddedStringTable.GetString(16216)
                WriteSetting(section, EmbeddedStringTable.GetString(12984), .Center._pathValue)
                WriteSetting(section, EmbeddedStringTable.GetString(12195), .Center._nameValue)

                section = EmbeddedStringTable.GetString(16350)
                WriteSetting(section, EmbeddedStringTable.GetString(12984), .Right._pathValue)
                WriteSetting(section, EmbeddedStringTable.GetString(12195), .Right._nameValue)
            End With

            ' Footer
            With PrintHelpers.Config.HeaderFooter.Footer
                ' The footer mirrors the header with three sections of its own and the same two
                ' key strings.
                section = EmbeddedStringTable.GetString(16478)
                WriteSetting(section, EmbeddedStringTable.GetString(12984), .Left._pathValue)
                WriteSetting(section, EmbeddedStringTable.GetString(12195), .Left._nameValue)

                section = EmbeddedStringTable.GetString(16612)
                WriteSetting(section, EmbeddedStringTable.GetString(12984), .Center._pathValue)
                WriteSetting(section, EmbeddedStringTable.GetString(12195), .Center._nameValue)

                section = EmbeddedStringTable.GetString(16740)
                WriteSetting(section, EmbeddedStringTable.GetString(12984), .Right._pathValue)
                WriteSetting(section, EmbeddedStringTable.GetString(12195), .Right._nameValue)
            End With

            With PrintHelpers.Config.LineNumberOptions
                section = EmbeddedStringTable.GetString(16852)
                ' Interval, the on/off flag, ResetMode and HasLineNumbers are kept together in one
                ' section.
                WriteSetting(section, EmbeddedStringTable.GetString(16891), .Interval)
                WriteSetting(section, EmbeddedStringTable.GetString(15567), .OutputLineNumbers)
                WriteSetting(section, EmbeddedStringTable.GetString(16908), .ResetMode)
                WriteSetting(section, EmbeddedStringTable.GetString(19148), .HasLineNumbers)
            End With

            ' Page setup
            With PrintHelpers.Config.PageSetup
                section = EmbeddedStringTable.GetString(16923)
                ' Copies, orientation and paper size go into one section, and the page options
                ' into the next.
                WriteSetting(section, EmbeddedStringTable.GetString(16990), .Copies)
                WriteSetting(section, EmbeddedStringTable.GetString(17013), .Orientation)
                WriteSetting(section, EmbeddedStringTable.GetString(16960), .PaperSize2)

                section = EmbeddedStringTable.GetString(17036)
                WriteSetting(section, EmbeddedStringTable.GetString(17105), .Options.NewPagePerComponent)
                WriteSetting(section, EmbeddedStringTable.GetString(17136), .Options.NewPagePerDocument)
                WriteSetting(section, EmbeddedStringTable.GetString(17171), .Options.IsGlobalPageNumbering)
                WriteSetting(section, EmbeddedStringTable.GetString(17222), .Options.FourthOption)
            End With

            ' Margins
            With PrintHelpers.Config.PageSetup.Margins
                section = EmbeddedStringTable.GetString(17261)
                ' The Left2 and Top2 margins use the same key strings as the toolbar's Left and
                ' Top. Only the margin section keeps them apart.
                WriteSetting(section, EmbeddedStringTable.GetString(17319), .Units)
                WriteSetting(section, EmbeddedStringTable.GetString(17350), .Bottom)
                WriteSetting(section, EmbeddedStringTable.GetString(15264), .Left2)
                WriteSetting(section, EmbeddedStringTable.GetString(17363), .Right)
                WriteSetting(section, EmbeddedStringTable.GetString(15290), .Top2)
            End With

            ' Zoom
            With PrintHelpers.Config.Preview
                section = EmbeddedStringTable.GetString(17374)
                ' The preview size, zoom mode, zoom factor and outline width are stored together.
                WriteSetting(section, EmbeddedStringTable.GetString(17405), .LastPreviewSize)
                WriteSetting(section, EmbeddedStringTable.GetString(17463), .ZoomMode)
                WriteSetting(section, EmbeddedStringTable.GetString(17480), .ZoomFactor)
                WriteSetting(section, EmbeddedStringTable.GetString(17501), .OutlineWidth)
            End With

            With PrintHelpers.Config.PrintSettings
                section = EmbeddedStringTable.GetString(17532)
                ' Only the printer name is stored for print settings.
                WriteSetting(section, EmbeddedStringTable.GetString(17563), .PrinterName)
            End With

            ' Project details
            With PrintHelpers.Config.Registration
                section = EmbeddedStringTable.GetString(15037)
                ' The registration fields are read directly from their underscored members.
                WriteSetting(section, EmbeddedStringTable.GetString(15111), ._titleText)
                WriteSetting(section, EmbeddedStringTable.GetString(15078), ._authorText)
                WriteSetting(section, EmbeddedStringTable.GetString(15159), ._dateText)
                WriteSetting(section, EmbeddedStringTable.GetString(15182), ._versionText)
            End With

            With PrintHelpers.Config.ExportSettings
                section = EmbeddedStringTable.GetString(17576)
                ' The component selection and the two sort flags share one section.
                WriteSetting(section, EmbeddedStringTable.GetString(17601), .EnabledComponents)
                WriteSetting(section, EmbeddedStringTable.GetString(17737), .SortComponentsByName)
                WriteSetting(section, EmbeddedStringTable.GetString(17774), .SortMembersByName)
            End With

            With PrintHelpers.Config.TableOfContents
                section = EmbeddedStringTable.GetString(17797)
                ' The table of contents flag uses the shared enabled-style key, and the three
                ' include and sort options use their own keys.
                WriteSetting(section, EmbeddedStringTable.GetString(15567), .OutputTOC)
                WriteSetting(section, EmbeddedStringTable.GetString(17820), .TOCIncludeMethods)
                WriteSetting(section, EmbeddedStringTable.GetString(17849), .TOCIncludeProperties)
                WriteSetting(section, EmbeddedStringTable.GetString(17884), .TOCSortMethodsAndProperties)
            End With

            With PrintHelpers.Config.Watermark
                section = EmbeddedStringTable.GetString(17933)
                WriteSetting(section, EmbeddedStringTable.GetString(15567), .OutputWatermark)
                ' The watermark file name is stored under the same key string as the coversheet's
                ' Value.
                WriteSetting(section, EmbeddedStringTable.GetString(15778), .WatermarkFilename)
            End With

            ' Write the settings document to disk
            If PrintHelpers.SettingsDocument IsNot Nothing Then
                ' Nothing is saved unless the document exists and has at least one child node. An
                ' existing file is left untouched in that case.
                If PrintHelpers.SettingsDocument.HasChildNodes Then
                    If file_path = "" Then
                        ' The default path is fetched only here, once every value has been
                        ' gathered.
                        file_path = PrintHelpers.CreateDetailsPath()
                    End If

                    ' The attribute changes apply only to an existing file, since a new file is
                    ' simply created by Save.
                    If File.Exists(file_path) Then
                        file_info = New FileInfo(file_path)
                        ' A bitwise And isolates the ReadOnly flag. Clearing it with And Not
                        ' leaves every other attribute as it was, so Save can overwrite the file.
                        If (file_info.Attributes And FileAttributes.ReadOnly) > 0 Then
                            file_info.Attributes = file_info.Attributes And Not FileAttributes.ReadOnly
                        End If
                        file_info = Nothing

                        ' A new FileInfo is created because FileInfo caches attributes. A fresh
                        ' object reads them again after the ReadOnly change.
                        file_info = New FileInfo(file_path)
                        If file_info.Attributes And FileAttributes.Hidden = FileAttributes.Hidden Then
                            file_info.Attributes = file_info.Attributes And Not FileAttributes.Hidden
                        End If

                        ' ClearReadOnly is also called on the path, after both attribute changes
                        ' and before the save.
                        ClearReadOnly(file_path)
                    End If

                    ' The path is logged before saving, so it appears in the log even when Save
                    ' then fails.
                    log_writer.WriteToFile(String.Format(EmbeddedStringTable.GetString(19199), file_path))
                    ' The whole document is written to file_path, replacing whatever the file
                    ' held.
                    PrintHelpers.SettingsDocument.Save(file_path)
                    ' What was just written is what Config holds, so ReloadIfChanged leaves it.
                    PrintHelpers.Config.ExpiryDate = Now
                End If
            End If

        Catch ex As Exception
            ' An exception at any earlier step skips all later writes and the save. It is handed
            ' to ReportException rather than rethrown.
            PrintHelpers.ReportException(ex, name)
        End Try

    End Sub
End Class
End Namespace
