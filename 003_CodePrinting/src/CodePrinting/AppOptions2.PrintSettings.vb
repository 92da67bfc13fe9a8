' Loads every print option from the XML settings file into the shared PrintHelpers.Config state in
' one call, filling each group of fields section by section through ReadConfigValue. Before any
' value is read, the settings file is made to exist and to parse. It is copied from the template
' path when absent, and copied again when loading it throws. Registration texts are read from the
' file only when the licence validator rejects the current ones; ValidateStoredRegistration
' follows, and SubmitRegistration runs last. Any exception goes to PrintHelpers.ReportException
' and makes the function return False, with Config filled only up to the failing read.
Imports System.IO
Imports System.Drawing.Printing

Namespace CodePrinting

    Partial Friend Class AppOptions2

        ''' <summary>
        ''' All reads sit in one Try and run in a fixed order, so the first failing read or
        ''' conversion skips every later group, which then keeps whatever values Config already
        ''' held.
        ''' </summary>
        Friend Function LoadPrintSettings() As Boolean

            Dim errorLocation As String = ""

            ' Nothing inside the Try sets success to False, so the result is True exactly when no
            ' step throws and False only through the Catch.
            Dim success As Boolean = True

            Dim licenceKey, printerName, sectionName, userName As String
            Dim settingsPath, tempStrValue As String
            Dim licenseValidator As LicenseValidator
            Dim stringRGB As String
            Dim arrColor() As String
            Dim borderRGB As String
            Dim arrBorderColor() As String
            Dim storedPaperSize As String
            Dim uiCulture As System.Globalization.CultureInfo
            Dim cultureName As String
            Dim marginDefault, marginMinimum As Decimal
            Dim defaultDocument As PrintDocument
            Dim defaultPrinterName As String
            Dim foundPrinter As Boolean

            Try
                PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(14151), EmbeddedStringTable.GetString(14955), "")
                ' licenceKey and userName keep these start values to the end of the Try, where
                ' they are handed to SubmitRegistration.
                licenceKey = Nothing

                userName = ""

                ' ReDim without Preserve makes a new 16-element array (indices 0 to 15) of default
                ' values, so options left by an earlier call are dropped on every reload.
                ReDim PrintHelpers.Config.DividerLineOptions(15)

                ' /// restore the settings file from the template if it isn't present
                settingsPath = PrintHelpers.CreateDetailsPath()
                ' A missing settings file is recreated from the template before anything is read,
                ' so the reads below always find a document.
                If File.Exists(settingsPath) = False Then

                    PrintHelpers.Log.LogMessage(String.Format(EmbeddedStringTable.GetString(14978), settingsPath))

                    ' Read-only flags are cleared on both paths first, and the copy overwrites, so
                    ' a protected file left at the target cannot make File.Copy fail.
                    ClearReadOnly(PrintHelpers.CreateSourcePath())
                    ClearReadOnly(settingsPath)
                    File.Copy(PrintHelpers.CreateSourcePath(), settingsPath, True)

                End If

                ' /// try to load it and if it fails then restore it from the template
                Try
                    ' Two cases end up in the Catch: a file that does not parse, and a
                    ' SettingsDocument that is Nothing on entry. Both leave the document Nothing,
                    ' which sends the code into the restore branch below.
                    PrintHelpers.SettingsDocument.Load(settingsPath)
                Catch ex As Exception
                    PrintHelpers.SettingsDocument = Nothing
                End Try

                ' The restore warns the user, copies the template over the bad file and loads it
                ' again. This second load is outside the inner Try, so a template that also fails
                ' to parse reaches the outer Catch, and the function returns False.
                If PrintHelpers.SettingsDocument Is Nothing Then

                    PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(14623), EmbeddedStringTable.GetString(14632), MsgBoxStyle.Critical)

                    ClearReadOnly(PrintHelpers.CreateSourcePath())
                    ClearReadOnly(settingsPath)
                    File.Copy(PrintHelpers.CreateSourcePath(), settingsPath, True)

                    ' A fresh XmlDocument is needed because the failed load above set the shared
                    ' reference to Nothing, and calling Load on it would throw.
                    PrintHelpers.SettingsDocument = New System.Xml.XmlDocument()
                    PrintHelpers.SettingsDocument.Load(settingsPath)

                End If

                ' ReloadIfChanged reloads only a file written after this load.
                PrintHelpers.Config.ExpiryDate = Now

                sectionName = EmbeddedStringTable.GetString(15037)

                With Registration

                    licenseValidator = New LicenseValidator()

                    ' A valid author and title pair leaves all four registration texts untouched.
                    ' Only a rejected pair replaces them with the values stored in the file.
                    If licenseValidator.IsLicenseValid(._authorText, ._titleText) = True Then

                    Else

                        ._authorText = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15078), "", -1, -1))
                        ' The title falls back to a default string from the table when its key is
                        ' missing; the other three texts fall back to empty.
                        ._titleText = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15111), EmbeddedStringTable.GetString(15128), -1, -1))
                        ._dateText = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15159), "", -1, -1))

                        ._versionText = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15182), "", -1, -1))

                    End If

                End With

                ' Runs once the registration texts hold either the validated values or those just
                ' read from the file.
                ValidateStoredRegistration()

                ' /// set processing variables

                sectionName = EmbeddedStringTable.GetString(6586)

                ' The stored number is compared with zero, so any positive value sets the flag.
                ' Zero, a negative number or a missing key (default 0) clears it; the registered
                ' flag below follows the same rule.
                PrintHelpers.Config.IsTrial = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(6613), 0, -1, -1) > 0)

                PrintHelpers.Config.IsRegistered = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15205), 0, -1, -1) > 0)

                sectionName = EmbeddedStringTable.GetString(15222)

                ' Defaults for missing keys are row 2, left 0, position 1, top 25, visible and
                ' print choice 1. CType turns the numbers straight into the enum types, so a
                ' number outside an enum's names is kept unchanged.
                PrintHelpers.Config.Toolbar.RowIndex = CInt(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15253), 2, -1, -1))
                PrintHelpers.Config.Toolbar.Left = CLng(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15264), 0, -1, -1))
                PrintHelpers.Config.Toolbar.Position = CType(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15273), 1, -1, -1), BelveNexTools.Interop.Office.MsoBarPosition)
                PrintHelpers.Config.Toolbar.Top = CLng(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15290), 25, -1, -1))
                PrintHelpers.Config.Toolbar.Visible = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15297), True, -1, -1))
                PrintHelpers.Config.Toolbar.WhatToPrint = CType(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15312), 1, -1, -1), PrintHelpers.enProcessingWhat)

                ' /// set foreground color

                sectionName = EmbeddedStringTable.GetString(15331)

                With PrintHelpers.Config.AlternativeLineSettings

                    ' Text containing the separator string from the table is split into numeric
                    ' parts. Any other text is taken as a colour name and passed to
                    ' Color.FromName.
                    stringRGB = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15388), EmbeddedStringTable.GetString(15399), -1, -1))

                    If PrintHelpers.ContainsText(stringRGB, EmbeddedStringTable.GetString(1907)) = True Then
                        arrColor = Split(stringRGB, EmbeddedStringTable.GetString(1907))
                        ' Three parts such as "10", "20", "30" give UBound 2 and the colour (10,
                        ' 20, 30). Any other count takes the else branch, which reads parts 1 to
                        ' 3, so "128", "10", "20", "30" also gives (10, 20, 30). Two parts raise
                        ' an index error that ends the load through the outer Catch. CByte also
                        ' throws for a part above 255 or not numeric.
                        If UBound(arrColor) = 2 Then
                            ' /// is RGB
                            .Color = System.Drawing.Color.FromArgb(CByte(arrColor(0)), CByte(arrColor(1)), CByte(arrColor(2)))
                        Else
                            ' /// is ARGB
                            .Color = System.Drawing.Color.FromArgb(CByte(arrColor(1)), CByte(arrColor(2)), CByte(arrColor(3)))
                        End If
                    Else
                        ' /// is a Named Color
                        .Color = System.Drawing.Color.FromName(stringRGB)
                    End If

                    ' A stored 0 is treated like a missing key and replaced by the same default of
                    ' 30.
                    .AlphaBlend = CDec(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15428), New Decimal(30), -1, -1))

                    If .AlphaBlend = 0 Then
                        .AlphaBlend = New Decimal(30)
                    End If

                    .UseAlternativeLineColors = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15449), True, -1, -1))

                End With

                ' Each Enabled flag in this and later groups is read with the same key string,
                ' told apart only by the section name set just before it.
                With PrintHelpers.Config.DesignerImage
                    sectionName = EmbeddedStringTable.GetString(15498)
                    .Alignment = CType(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15529), PrintHelpers.ContentKind.ContentComment, -1, -1), PrintHelpers.ContentKind)
                    .ImageFolder = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15548), "", -1, -1))
                    .Enabled = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15567), False, -1, -1))
                End With

                With PrintHelpers.Config.ConnectingLines
                    sectionName = EmbeddedStringTable.GetString(15580)
                    .Enabled = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15567), True, -1, -1))
                    .ShadeLines = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15627), True, -1, -1))

                    sectionName = EmbeddedStringTable.GetString(15638)
                    ' The width default is text from the table, so CShort parses it. A value that
                    ' is not numeric or is outside the Short range throws and ends the load.
                    .Border.LineWidth = CShort(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15695), EmbeddedStringTable.GetString(8962), -1, -1))

                    ' The border colour follows the same rules as the alternating line colour
                    ' above: three parts for RGB, the last three of any other count, or a colour
                    ' name.
                    borderRGB = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15388), EmbeddedStringTable.GetString(15714), -1, -1))

                    If PrintHelpers.ContainsText(borderRGB, EmbeddedStringTable.GetString(1907)) = True Then
                        arrBorderColor = Split(borderRGB, EmbeddedStringTable.GetString(1907))
                        If UBound(arrBorderColor) = 2 Then
                            ' /// is RGB
                            .Border.LineColor = System.Drawing.Color.FromArgb(CByte(arrBorderColor(0)), CByte(arrBorderColor(1)), CByte(arrBorderColor(2)))
                        Else
                            ' /// is ARGB
                            .Border.LineColor = System.Drawing.Color.FromArgb(CByte(arrBorderColor(1)), CByte(arrBorderColor(2)), CByte(arrBorderColor(3)))
                        End If
                    Else
                        ' /// is a Named Color
                        .Border.LineColor = System.Drawing.Color.FromName(borderRGB)
                    End If
                End With

                With PrintHelpers.Config.Coversheet
                    sectionName = EmbeddedStringTable.GetString(15741)
                    .Enabled = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15567), False, -1, -1))
                    .Value = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15778), "", -1, -1))
                End With

                ' Font settings for these two indent kinds are applied before the colour mode is
                ' read and before LoadCustomFonts runs.
                ApplyFontSetting(PrintHelpers.IndentKind.IndentOne)
                ApplyFontSetting(PrintHelpers.IndentKind.IndentThree)

                sectionName = EmbeddedStringTable.GetString(15795)

                With PrintHelpers.Config.FontManager
                    .ColorMode = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15822), True, -1, -1))
                End With

                LoadCustomFonts()

                With PrintHelpers.Config.ProcedureSettings
                    sectionName = EmbeddedStringTable.GetString(14741)

                    .Depth = CType(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(14772), EmbeddedStringTable.GetString(6624), -1, -1), PrintHelpers.ProcessingDepth)

                    ' These three keys default to 0, which CBool and CLng turn into False and 0.
                    .KeepCodeLinesTogether = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15841), 0, -1, -1))

                    .IsDone = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15894), 0, -1, -1))
                    .Counter = CLng(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15929), 0, -1, -1))
                End With

                With PrintHelpers.Config.Indent
                    sectionName = EmbeddedStringTable.GetString(15942)
                    .IndentCode = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15977), True, -1, -1))
                    ' Indent spacing falls back to 2 when its key is missing.
                    .IndentSpacing = CInt(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16010), 2, -1, -1))
                End With

                With PrintHelpers.Config.IndexSettings
                    sectionName = EmbeddedStringTable.GetString(16031)
                    .OutputIndex = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15567), False, -1, -1))
                    .Placement = CType(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16058), 2, -1, -1), PrintHelpers.FlowKind)
                End With

                ' /// ----- header texts

                With PrintHelpers.Config.HeaderFooter.Header

                    ' Each of the six header and footer slots is read the same way. First come a
                    ' path value with its own default and a second key with an empty default. When
                    ' the two match, the name is the separator label text for that value and no
                    ' name key is read; otherwise the stored name is read, with that label text as
                    ' its default. For example, if both keys hold T, the name is
                    ' Labels.ReadText(LabelSeparator, T).
                    sectionName = EmbeddedStringTable.GetString(16085)

                    .Left._pathValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(12984), EmbeddedStringTable.GetString(16150), -1, -1))
                    tempStrValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16197), "", -1, -1))

                    If .Left._pathValue = tempStrValue Then
                        .Left._nameValue = PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, tempStrValue)
                    Else
                        .Left._nameValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(12195), PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, tempStrValue), -1, -1))
                    End If

                    sectionName = EmbeddedStringTable.GetString(16216)

                    .Center._pathValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(12984), EmbeddedStringTable.GetString(16285), -1, -1))
                    tempStrValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16197), "", -1, -1))

                    If .Center._pathValue = tempStrValue Then
                        .Center._nameValue = PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, tempStrValue)
                    Else
                        .Center._nameValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(12195), PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, tempStrValue), -1, -1))
                    End If

                    sectionName = EmbeddedStringTable.GetString(16350)

                    .Right._pathValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(12984), EmbeddedStringTable.GetString(16417), -1, -1))
                    tempStrValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16197), "", -1, -1))

                    If .Right._pathValue = tempStrValue Then
                        .Right._nameValue = PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, tempStrValue)
                    Else
                        .Right._nameValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(12195), PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, tempStrValue), -1, -1))
                    End If

                End With

                ' /// ----- footer texts

                With PrintHelpers.Config.HeaderFooter.Footer

                    ' Footer slots repeat the header logic with their own sections and path
                    ' defaults. The comparison key and the name key strings are the same for all
                    ' six slots.
                    sectionName = EmbeddedStringTable.GetString(16478)

                    .Left._pathValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(12984), EmbeddedStringTable.GetString(16543), -1, -1))
                    tempStrValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16197), "", -1, -1))

                    If .Left._pathValue = tempStrValue Then
                        .Left._nameValue = PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, tempStrValue)
                    Else
                        .Left._nameValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(12195), PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, tempStrValue), -1, -1))
                    End If

                    sectionName = EmbeddedStringTable.GetString(16612)

                    .Center._pathValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(12984), EmbeddedStringTable.GetString(16681), -1, -1))
                    tempStrValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16197), "", -1, -1))

                    If .Center._pathValue = tempStrValue Then
                        .Center._nameValue = PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, tempStrValue)
                    Else
                        .Center._nameValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(12195), PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, tempStrValue), -1, -1))
                    End If

                    sectionName = EmbeddedStringTable.GetString(16740)

                    .Right._pathValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(12984), EmbeddedStringTable.GetString(16807), -1, -1))
                    tempStrValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16197), "", -1, -1))

                    If .Right._pathValue = tempStrValue Then
                        .Right._nameValue = PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, tempStrValue)
                    Else
                        .Right._nameValue = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(12195), PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.LabelSeparator, tempStrValue), -1, -1))
                    End If

                End With

                With PrintHelpers.Config.LineNumberOptions
                    sectionName = EmbeddedStringTable.GetString(16852)
                    ' The interval passes 1 and 100 as the two trailing arguments, where most
                    ' reads pass -1, -1. The reset mode passes 0 and 5, with the line-code kind as
                    ' its default.
                    .Interval = CDec(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16891), 1, 1, 100))
                    .OutputLineNumbers = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15567), True, -1, -1))
                    .ResetMode = CType(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16908), PrintHelpers.LineKind.LineCode, 0, 5), PrintHelpers.LineKind)
                    .HasLineNumbers = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(19148), False, -1, -1))
                End With

                With PrintHelpers.Config.PageSetup

                    sectionName = EmbeddedStringTable.GetString(16923)

                    storedPaperSize = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16960), "", -1, -1))

                    ' /// ------ set print paper size
                    ' /// ----- default to the paper size of the user interface culture

                    If storedPaperSize = "" Then

                        ' An empty stored paper size takes its default from the UI culture. A
                        ' culture name that equals the table string once lowercased gets Letter;
                        ' every other culture gets A4. In every branch the same key is read again,
                        ' and only the default passed in differs.
                        uiCulture = System.Threading.Thread.CurrentThread.CurrentUICulture

                        cultureName = uiCulture.Name
                        If cultureName.ToLower() = EmbeddedStringTable.GetString(16979) Then
                            .PaperSize2 = CType(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16960), PaperKind.Letter, -1, -1), PaperKind)
                        Else
                            .PaperSize2 = CType(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16960), PaperKind.A4, -1, -1), PaperKind)
                        End If
                    Else
                        .PaperSize2 = CType(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16960), PaperKind.A4, -1, -1), PaperKind)
                    End If

                    ' Copies falls back to 0 and passes 0 and 100 as the trailing arguments.
                    .Copies = CInt(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(16990), 0, 0, 100))

                    ' /// ------ set orientation
                    Select Case CInt(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17013), PrintHelpers.PaperSource.PaperDefault, 0, 1))

                        ' The stored orientation collapses to two values. 0 maps to PaperDefault
                        ' and any other number maps to PaperCustom, so for example 1 and 7 both
                        ' become PaperCustom.
                        Case 0
                            .Orientation = PrintHelpers.PaperSource.PaperDefault

                        Case Else
                            .Orientation = PrintHelpers.PaperSource.PaperCustom
                    End Select

                    sectionName = EmbeddedStringTable.GetString(17036)

                    .Options.NewPagePerComponent = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17105), False, -1, -1))
                    .Options.NewPagePerDocument = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17136), False, -1, -1))
                    .Options.IsGlobalPageNumbering = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17171), False, -1, -1))
                    .Options.FourthOption = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17222), False, -1, -1))

                End With

                ' /// ------ set margins

                With PrintHelpers.Config.PageSetup.Margins

                    ' The default margin is 0 in both cases. The minimum is 5 when Units already
                    ' equals the table string and 3 otherwise, and it is passed as the first
                    ' trailing argument of each margin read below.
                    sectionName = EmbeddedStringTable.GetString(17261)

                    If .Units = EmbeddedStringTable.GetString(17314) Then
                        marginDefault = 0
                        marginMinimum = 5
                    Else
                        marginDefault = 0
                        marginMinimum = 3
                    End If

                    ' Units is re-read only after the minimum has been chosen above.
                    .Units = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17319), EmbeddedStringTable.GetString(2396), -1, -1))
                    .Bottom = CDec(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17350), marginDefault, CLng(marginMinimum), -1))
                    .Left2 = CDec(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15264), marginDefault, CLng(marginMinimum), -1))
                    .Top2 = CDec(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15290), marginDefault, CLng(marginMinimum), -1))
                    .Right = CDec(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17363), marginDefault, CLng(marginMinimum), -1))

                End With

                ' /// ------ set zoom

                With PrintHelpers.Config.Preview
                    sectionName = EmbeddedStringTable.GetString(17374)
                    .LastPreviewSize = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17405), EmbeddedStringTable.GetString(17440), -1, -1))
                    ' Zoom mode defaults to 3 cast to the preview ZoomModeEnum, with 0 and 4 as
                    ' trailing arguments. The zoom factor defaults to 1 with 0 and 1, and the
                    ' outline width defaults to 170.
                    .ZoomMode = CType(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17463), CType(3, C1.Win.C1Preview.ZoomModeEnum), 0, 4), C1.Win.C1Preview.ZoomModeEnum)
                    .ZoomFactor = CDbl(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17480), 1D, 0, 1))
                    .OutlineWidth = CInt(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17501), 170, -1, -1))
                End With

                ' /// ------ set printer name, fall back to the default printer if it isn't installed

                With PrintHelpers.Config.PrintSettings

                    sectionName = EmbeddedStringTable.GetString(17532)
                    ' The stored name is trimmed and compared with = against each installed
                    ' printer. The loop stops at the first exact match.
                    printerName = Trim(CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17563), EmbeddedStringTable.GetString(269), -1, -1)))
                    ' A new PrintDocument starts on the system default printer, so its
                    ' PrinterSettings give the name used when the stored printer is not installed.
                    defaultDocument = New PrintDocument()
                    defaultPrinterName = defaultDocument.PrinterSettings.PrinterName

                    foundPrinter = False

                    For Each installedPrinter As String In PrinterSettings.InstalledPrinters
                        If installedPrinter = printerName Then
                            .PrinterName = printerName
                            foundPrinter = True
                            Exit For
                        End If
                    Next

                    ' With no match, for example a stored printer that no longer appears in
                    ' InstalledPrinters, the default printer's name replaces it.
                    If foundPrinter = False Then
                        .PrinterName = defaultPrinterName
                    End If

                End With

                With PrintHelpers.Config.ExportSettings
                    sectionName = EmbeddedStringTable.GetString(17576)
                    ' These sort flags, and the contents flags below, use text defaults from the
                    ' table, so CBool parses text. A stored value that is neither a Boolean word
                    ' nor a number throws and ends the load.
                    .EnabledComponents = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17601), EmbeddedStringTable.GetString(17642), -1, -1))
                    .SortComponentsByName = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17737), EmbeddedStringTable.GetString(6624), -1, -1))
                    .SortMembersByName = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17774), EmbeddedStringTable.GetString(6624), -1, -1))
                End With

                With PrintHelpers.Config.TableOfContents
                    sectionName = EmbeddedStringTable.GetString(17797)
                    .OutputTOC = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15567), EmbeddedStringTable.GetString(6624), -1, -1))
                    .TOCIncludeMethods = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17820), EmbeddedStringTable.GetString(6624), -1, -1))
                    .TOCIncludeProperties = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17849), EmbeddedStringTable.GetString(6624), -1, -1))
                    .TOCSortMethodsAndProperties = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(17884), EmbeddedStringTable.GetString(8962), -1, -1))
                End With

                With PrintHelpers.Config.Watermark
                    sectionName = EmbeddedStringTable.GetString(17933)
                    .OutputWatermark = CBool(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15567), False, -1, -1))
                    .WatermarkFilename = CStr(ReadConfigValue(sectionName, EmbeddedStringTable.GetString(15778), "", -1, -1))
                End With

                ' Called only after every settings group has been read, with the empty user name
                ' and Nothing key set at the start.
                SubmitRegistration(userName, licenceKey)

                LoadPrintSettings = success

            Catch loadError As Exception
                ' errorLocation is never changed from its start value, so the report carries the
                ' exception itself as the only sign of where loading stopped.
                PrintHelpers.ReportException(loadError, errorLocation)

                LoadPrintSettings = False
            End Try

        End Function

    End Class
End Namespace
