' Holds the state that a print, preview or export run shares, as fields of one module, together
' with the string, file, path and VBA-project helpers and the enums and structures the print job
' uses. Header and footer text flows from Config.HeaderFooter into BuildProjectSummary or
' BuildDocumentInfo, which call BuildPrintHeader once each for the left, center and right slots
' and join the three results. BuildPrintHeader reads CurrentPrintSection, so that field must be
' set before headers are built for a section. Config, Log and Labels are used without null checks,
' so they must be assigned before the helpers that use them run. Most literal text comes from
' EmbeddedStringTable by number.
Imports System.IO
Imports System.Text
Imports BelveNexTools.Interop.VBAExtensibility

Namespace CodePrinting
Module PrintHelpers
    Friend Const BufferSize As Integer = 4096
    Friend Const ModeTwo As Integer = 2
    Friend Const ModeOne As Integer = 1
    Friend Const NullChar As Char = ControlChars.NullChar
    Friend Const FontSizeSmall As Integer = 14
    Friend Const ZeroValue As Integer = 0
    Friend Const SixValue As Integer = 6
    Friend Const FiveValue As Integer = 5
    Friend Const FifteenValue As Integer = 15
    Friend Const FourValue As Integer = 4
    Friend Const SixteenValue As Integer = 16
    Friend Const SeventeenValue As Integer = 17
    Friend Const SohChar As Char = ChrW(1)
    Friend Const MaxPathValue As Integer = 260
    ''' <summary>
    ''' Win32 flags for EnableMenuItem. MF_BYCOMMAND means the item argument is a command ID such as
    ''' SC_CLOSE rather than a menu position, and MF_GRAYED or MF_DISABLED set how the item appears.
    ''' </summary>
    Private Const MF_DISABLED As Integer = &H2
    Private Const MF_BYCOMMAND As Integer = &H0
    Private Const MF_GRAYED As Integer = &H1
    Friend Const CarriageReturn As Char = ControlChars.Cr
    ''' <summary>
    ''' Win32 system-menu command ID for Close.
    ''' </summary>
    Private Const SC_CLOSE As Integer = &HF060
    Friend Const ShortOne As Short = 1
    ''' <summary>
    ''' The Win32 SRCCOPY raster operation for BitBlt, which copies source pixels to the destination
    ''' unchanged.
    ''' </summary>
    Friend Const RasterOpCopy As Integer = &HCC0020

    ''' <summary>
    ''' Module fields live for the whole process. No code in this module assigns these run-state
    ''' flags and counters, so whatever sets them must also reset them between runs.
    ''' </summary>
    Friend IsPrintingActive As Boolean
    Friend IsPreviewActive As Boolean
    Friend CurrentPage As Integer
    Friend TotalPages As Integer
    Friend PrintCopies As Integer
    Friend CurrentOperation As OperationKind
    ''' <summary>
    ''' BuildPrintHeader reads this to decide which tokens to fill and whether to replace the whole
    ''' template. Set it before building headers for a section.
    ''' </summary>
    Friend CurrentPrintSection As PrintSection
    Friend SelectedIndex As Integer
    Friend IsCoverSheetEnabled As Boolean
    Friend IsTocEnabled As Boolean
    Friend SourceFolder As String
    Friend OutputFolder As String
    Friend TempFolder As String
    Friend ReportTitle As String
    Friend IsDebugMode As Boolean
    Friend IsLogEnabled As Boolean
    ''' <summary>
    ''' VBA extensibility objects for the component currently being worked on. No code in this
    ''' module assigns them.
    ''' </summary>
    Friend ActiveCodeModule As CodeModule
    Friend ActiveComponent As VBComponent
    Friend ActiveProject As VBProject
    ''' <summary>
    ''' BuildDocumentInfo and BuildProjectSummary read Config.HeaderFooter without a null check. If
    ''' Config is Nothing, the exception is caught and goes to ReportException, and an empty string
    ''' is returned.
    ''' </summary>
    Friend Config As AppOptions2
    ''' <summary>
    ''' The Create*Path methods call Log.WriteToFile outside any Try, so a Nothing Log throws to
    ''' their callers.
    ''' </summary>
    Friend Log As Logger
    Friend VbeInstance As VBE
    Friend CurrentTarget As Object
    ''' <summary>
    ''' ShowMessage, CopyFileToFolder and BuildPrintHeader all read from this localizer.
    ''' CopyFileToFolder also reads it inside its Catch, where a failure is not caught again.
    ''' </summary>
    Friend Labels As XmlLocalizer
    Friend Document As CultureSwitcher
    Friend IsCancelled As Boolean
    Friend LastTicks As Long
    Friend IsBusy As Boolean
    ''' <summary>
    ''' Set while code, not the user, changes the options window's controls, so their handlers ignore it.
    ''' </summary>
    Friend IsUpdating As Boolean

    Friend Const EncodedPathKey As String = "1C2D260A010000222D3A0F06565859456665595D5B544B5A"
    Friend Const EncodedNameKey As String = "1C2D260A010000222D3A0F0656585945667332381D02000B01002969625159475C55"
    Friend Const EncodedMarkKey As String = "1C2D260A010000222D3A0F06565859456965595D5954445B"
    Friend Const EncodedValueKey As String = "1C2D260A010000222D3A0F0656585945697332381D02000B0100296962515B475354"

#Region "VBA details"
    'Declare Functions
    Friend Declare Function GetSystemMenu Lib "user32" Alias "GetSystemMenu" _
   (ByVal hwnd As IntPtr, ByVal bRevert As Boolean) As IntPtr

    ''' <summary>
    ''' With a menu handle from GetSystemMenu, calling this with SC_CLOSE and MF_BYCOMMAND Or
    ''' MF_GRAYED greys out a window's Close command. Calling GetSystemMenu with bRevert True
    ''' restores the default system menu.
    ''' </summary>
    Friend Declare Function EnableMenuItem Lib "user32" Alias "EnableMenuItem" _
   (ByVal hMenu As IntPtr, ByVal wIDEnableItem As Integer, ByVal wEnable As Integer) As Boolean

    ''' <summary>
    ''' ANSI entry point of HTML Help, so pszFile is marshaled as an ANSI string.
    ''' </summary>
    Friend Declare Function HtmlHelpA Lib "hhctrl.ocx" Alias "HtmlHelpA" _
    (ByVal hwndCaller As IntPtr, ByVal pszFile As String, ByVal uCommand As Integer, ByVal dwData As IntPtr) As IntPtr

    ''' <summary>
    ''' By the Win32 contract, a return value above 32 means success. Values of 32 or less are error
    ''' codes.
    ''' </summary>
    Friend Declare Function ShellExecuteA Lib "shell32.dll" Alias "ShellExecuteA" _
        (ByVal hWnd As Integer, ByVal Operation As String, ByVal FileName As String, ByVal Parameters As String, _
    ByVal Directory As String, ByVal ShowCmd As Integer) As Integer

    Friend Declare Function GetDesktopWindow Lib "user32" Alias "GetDesktopWindow" () As IntPtr

    ''' <summary>
    ''' These GDI calls work together for pixel copies. A DC from GetDC must be freed with
    ''' ReleaseDC, and one from CreateCompatibleDC with DeleteDC. SelectObject returns the
    ''' previously selected object, which should be selected back before the DC is deleted.
    ''' </summary>
    Friend Declare Function BitBlt Lib "gdi32" Alias "BitBlt" (ByVal hDestDC As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As Integer) As Integer
    Friend Declare Function CreateCompatibleDC Lib "gdi32" Alias "CreateCompatibleDC" (ByVal hDC As IntPtr) As IntPtr
    Friend Declare Function DeleteDC Lib "gdi32" Alias "DeleteDC" (ByVal hDC As IntPtr) As Integer
    Friend Declare Function GetDC Lib "user32" Alias "GetDC" (ByVal hWnd As IntPtr) As IntPtr
    Friend Declare Function ReleaseDC Lib "user32" Alias "ReleaseDC" (ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As Integer
    Friend Declare Function SelectObject Lib "gdi32" Alias "SelectObject" (ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
#End Region

    ''' <summary>
    ''' Passed as the first argument of every Log.SetContext call in this module.
    ''' </summary>
    Private ReadOnly ModuleName As String = EmbeddedStringTable.GetString(23637)
    ''' <summary>
    ''' MatchesExcludePattern lower-cases with this culture and ToHexString upper-cases with it, so
    ''' their results do not follow the thread's current culture.
    ''' </summary>
    Friend Culture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo(EmbeddedStringTable.GetString(23652))
    Friend IsInitialized As Boolean = False
    Friend IsRunning As Boolean = False
    Friend FontCache As New BelveNex.PrintPreview.clsFonts()
    Friend State As New KeywordIndex()
    Friend CharClass As New ReservedWords()
    Friend SettingsDocument As New System.Xml.XmlDocument()
    Friend LastError As String = ""
    ' Placeholder: the real key bytes are supplied with the deployment.
    Friend KeyBytes As Byte() = New Byte(31) {}
    Friend SectionTitle As String = EmbeddedStringTable.GetString(23663)
    Friend DefaultExtension As String = EmbeddedStringTable.GetString(23708)
    Friend SpaceSeparator As Char() = New Char() {" "c}

    ''' <summary>
    ''' Builds the footer line. Each of the three NameRefs slots in Config.HeaderFooter.Footer is
    ''' expanded by BuildPrintHeader, with _nameValue as the template. The results are joined left,
    ''' center, right. The join is the last step, so any exception leaves result empty, hands the
    ''' exception to ReportException and returns an empty string.
    ''' </summary>
    Friend Function BuildDocumentInfo(project As VBProject, component As VBComponent) As String
        ' Never changes from empty, so ReportException always gets an empty context from this
        ' method.
        Dim errorText As String = ""
        Dim result As String = ""
        Try
            Log.SetContext(ModuleName, EmbeddedStringTable.GetString(21557), "")
            Dim leftText As String = ""
            Dim centerText As String = ""
            Dim rightText As String = ""
            ' SourceRefs is a structure, so refs is a copy. Changing it would not change Config.
            Dim refs As SourceRefs = Config.HeaderFooter.Footer
            leftText = BuildPrintHeader(refs.Left._nameValue, refs.Left._pathValue, project, component)
            centerText = BuildPrintHeader(refs.Center._nameValue, refs.Center._pathValue, project, component)
            rightText = BuildPrintHeader(refs.Right._nameValue, refs.Right._pathValue, project, component)
            ' Both joins use the same separator. Splitting the result on it gives exactly three
            ' parts only when none of the slot texts contains that separator.
            result = leftText & EmbeddedStringTable.GetString(21584) & centerText & EmbeddedStringTable.GetString(21584) & rightText
        Catch ex As Exception
            ReportException(ex, errorText)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Removes the first character from the caller's variable through ByRef and returns it, so
    ''' repeated calls walk through the string. For example, text "Abc" returns "A" and leaves "bc".
    ''' An empty or Nothing text, which Len counts as 0, is left as it is, and string 2141 is
    ''' returned.
    ''' </summary>
    Friend Function ShiftFirstChar(ByRef text As String) As String
        Dim result As String
        If Len(text) = 0 Then
            result = EmbeddedStringTable.GetString(2141)
        ElseIf Len(text) > 0 Then
            result = Mid(text, 1, 1)
            text = Mid(text, 2)
        Else
            result = EmbeddedStringTable.GetString(2141)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Text that matches the Like pattern in string 21587 is treated as a label key and looked up
    ''' with Labels.GetElementText. If the lookup returns string 21596, defaultText is shown
    ''' instead. Any other text is shown as it is. MsgBoxSetForeground is always added to the
    ''' caller's style so the box comes to the front.
    ''' </summary>
    Friend Function ShowMessage(text As String, defaultText As String, style As MsgBoxStyle) As MsgBoxResult
        Dim message As String = ""
        If text Like EmbeddedStringTable.GetString(21587) Then
            message = Labels.GetElementText(text)
            If message = EmbeddedStringTable.GetString(21596) Then message = defaultText
        Else
            message = text
        End If
        ' Replaces every occurrence of string 13158 with string 1510 before display.
        ' BuildPrintHeader applies the same replacement to header text.
        Return MsgBox(message.Replace(EmbeddedStringTable.GetString(13158), EmbeddedStringTable.GetString(1510)), MsgBoxStyle.MsgBoxSetForeground Or style)
    End Function

    ''' <summary>
    ''' True only when a debugger is attached and the assembly folder's path contains string 21611.
    ''' And on Booleans evaluates both sides, so GetAssemblyDirectory runs even when no debugger is
    ''' attached. GetOutputPath uses this to choose its file-name format.
    ''' </summary>
    Friend Function IsDebugRun() As Boolean
        Return Debugger.IsAttached And GetAssemblyDirectory().Contains(EmbeddedStringTable.GetString(21611))
    End Function

    ''' <summary>
    ''' Header version of BuildDocumentInfo, with the same rules, reading Config.HeaderFooter.Header.
    ''' </summary>
    Friend Function BuildProjectSummary(project As VBProject, component As VBComponent) As String
        Dim errorText As String = ""
        Dim result As String = ""
        Try
            Log.SetContext(ModuleName, EmbeddedStringTable.GetString(21622), "")
            Dim leftText As String = ""
            Dim centerText As String = ""
            Dim rightText As String = ""
            ' ProjectRefs has the same Center, Left and Right NameRefs fields as SourceRefs, so
            ' the three calls below mirror the footer version.
            Dim refs As ProjectRefs = Config.HeaderFooter.Header
            leftText = BuildPrintHeader(refs.Left._nameValue, refs.Left._pathValue, project, component)
            centerText = BuildPrintHeader(refs.Center._nameValue, refs.Center._pathValue, project, component)
            rightText = BuildPrintHeader(refs.Right._nameValue, refs.Right._pathValue, project, component)
            result = leftText & EmbeddedStringTable.GetString(21584) & centerText & EmbeddedStringTable.GetString(21584) & rightText
        Catch ex As Exception
            ReportException(ex, errorText)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Builds a new two-element array on each call, so a caller can change its copy without
    ''' affecting other callers.
    ''' </summary>
    Friend Function GetSearchPatterns() As String()
        Dim patterns As String() = New String() {EmbeddedStringTable.GetString(21649), EmbeddedStringTable.GetString(21738)}
        Return patterns
    End Function

    ''' <summary>
    ''' Returns the part of text after the first match of search, ignoring case, or an empty string
    ''' when search does not occur. For example, "Key=Value" with "=" gives position 4 and start 5,
    ''' and the length 9 - 4 = 5 takes "Value". When the length reaches past the end, Mid simply
    ''' stops at the end of the string.
    ''' </summary>
    Friend Function TextAfter(ByRef text As String, ByRef search As String) As String
        Dim position As Integer = InStr(1, text, search, CompareMethod.Text)
        If position = 0 Then
            Return ""
        Else
            Return Mid(text, Len(search) + position, Len(text) - position)
        End If
    End Function

    ''' <summary>
    ''' Case-insensitive match test. An empty search returns True, because InStr reports a match at
    ''' the start position for an empty search string.
    ''' </summary>
    Friend Function ContainsText(ByRef text As String, ByRef search As String) As Boolean
        Return InStr(1, text, search, CompareMethod.Text) >= 1
    End Function

    ''' <summary>
    ''' Returns text before the first case-insensitive match, so "Key=Value" with "=" gives "Key".
    ''' The result is empty both when search is missing and when it matches at position 1, so the
    ''' result alone cannot tell those two cases apart.
    ''' </summary>
    Friend Function TextBefore(ByRef text As String, ByRef search As String) As String
        Dim position As Integer = InStr(1, text, search, CompareMethod.Text)
        If position = 0 Then
            Return ""
        Else
            Return Mid(text, 1, position - 1)
        End If
    End Function

    ''' <summary>
    ''' Copies sourceFile into targetFolder under its own name, overwriting any existing copy, and
    ''' returns the new full path. If the source is missing, or any step throws, a critical message
    ''' built from a localized format string with the paths (and the exception text) is shown, and
    ''' String.Empty is returned. Callers therefore test for an empty result instead of catching
    ''' exceptions.
    ''' </summary>
    Friend Function CopyFileToFolder(sourceFile As String, targetFolder As String) As String
        Dim result As String
        Try
            Dim info As New FileInfo(sourceFile)
            Dim fileName As String = info.Name
            ' The folder is created before the source is checked, so targetFolder exists
            ' afterwards even when the source file was missing.
            If Not Directory.Exists(targetFolder) Then
                Directory.CreateDirectory(targetFolder)
            End If
            info = New FileInfo(sourceFile)
            Dim targetPath As String
            If info.Exists Then
                targetPath = Path.Combine(targetFolder, fileName)
                ' True lets the copy replace an existing file of the same name in targetFolder.
                info.CopyTo(targetPath, True)
                result = targetPath
            Else
                Dim message As String = String.Format(Labels.ReadText(LabelKey.LabelNone, EmbeddedStringTable.GetString(21787)), sourceFile, targetFolder)
                ShowMessage(message, "", MsgBoxStyle.Critical)
                result = String.Empty
            End If
        Catch ex As Exception
            Dim errorMessage As String = String.Format(Labels.ReadText(LabelKey.LabelNone, EmbeddedStringTable.GetString(21824)), sourceFile, targetFolder, ex.ToString())
            ShowMessage(errorMessage, "", MsgBoxStyle.Critical)
            result = String.Empty
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns True as soon as one line is non-empty after Trim. A Nothing module, a module with no
    ''' lines, or one whose lines hold only spaces returns False.
    ''' </summary>
    Friend Function HasCode(codeModule As CodeModule) As Boolean
        Dim result As Boolean
        Dim lineIndex As Long
        Dim found As Boolean = False
        If codeModule Is Nothing Then
            result = False
        Else
            For lineIndex = 1 To codeModule.CountOfLines
                ' CodeModule.Lines(start, count) returns count lines beginning at the 1-based
                ' start line. Here it reads one line at a time.
                If Trim(codeModule.Lines(CInt(lineIndex), 1)) <> "" Then
                    found = True
                    Exit For
                End If
            Next
        End If
        result = found
        Return result
    End Function

    ''' <summary>
    ''' Returns a Boolean boxed as Object and matches on StartLine. Every item must be a ProcedureInfo,
    ''' because For Each casts each item and throws on any other type.
    ''' </summary>
    Friend Function ContainsStartLine(items As ArrayList, id As Integer) As Object
        Dim found As Boolean = False
        For Each item As ProcedureInfo In items
            If item.StartLine = id Then
                found = True
                Exit For
            End If
        Next
        Return found
    End Function

    ''' <summary>
    ''' Returns the first item whose StartLine equals id, or Nothing if none does.
    ''' </summary>
    Friend Function FindByStartLine(items As ArrayList, id As Integer) As ProcedureInfo
        ' found is needed because, after a For Each that ends without Exit For, item still holds
        ' the last element instead of Nothing. With an empty list, item stays Nothing.
        Dim found As Boolean = False
        Dim item As ProcedureInfo = Nothing
        For Each item In items
            If item.StartLine = id Then
                found = True
                Exit For
            End If
        Next
        If found Then
            Return item
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' String.EndsWith with no comparison argument is case-sensitive and culture-sensitive.
    ''' StartsWithText and ContainsText, by contrast, ignore case. A Nothing text throws.
    ''' </summary>
    Friend Function EndsWithText(ByRef text As String, ByRef search As String) As Boolean
        Return text.EndsWith(search)
    End Function

    ''' <summary>
    ''' True only for vbext_pp_locked. Every other protection value returns False.
    ''' </summary>
    Friend Function IsProjectLocked(project As VBProject) As Boolean
        If project.Protection = vbext_ProjectProtection.vbext_pp_locked Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Drops each character between paired markers, along with the markers themselves. A marker is
    ''' any character equal to string 21861. Each marker flips insideQuotes. For example, "a",
    ''' marker, "bc", marker, "d" gives "ad". After an unpaired last marker, everything that follows
    ''' is dropped.
    ''' </summary>
    Friend Function RemoveQuotedText(text As Object) As String
        Dim result As String
        Dim position As Object
        Dim insideQuotes As Object = False
        result = ""
        Dim character As Object
        For position = 1 To Len(text)
            character = Mid(text, position, 1)
            ' A doubled marker inside a quoted run flips the flag off and straight back on, so the
            ' rest of that run is still removed.
            If character = EmbeddedStringTable.GetString(21861) Then
                If insideQuotes = False Then
                    insideQuotes = True
                Else
                    insideQuotes = False
                End If
            Else
                If insideQuotes = False Then result = result & character
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Gives each of SectionOne, SectionTwo, SectionThree and SectionNone its own string.
    ''' SectionHidden, SectionMax and SectionUnknown all fall to Case Else, so the initial value
    ''' from string 21864 is always overwritten.
    ''' </summary>
    Friend Function GetSectionTitle(kind As SectionKind) As String
        Dim title As String = EmbeddedStringTable.GetString(21864)
        Select Case kind
            Case SectionKind.SectionTwo
                title = EmbeddedStringTable.GetString(21885)
            Case SectionKind.SectionThree
                title = EmbeddedStringTable.GetString(21918)
            Case SectionKind.SectionOne
                title = EmbeddedStringTable.GetString(21951)
            Case SectionKind.SectionNone
                title = EmbeddedStringTable.GetString(21984)
            Case Else
                title = EmbeddedStringTable.GetString(21999)
        End Select
        Return title
    End Function

    Friend Function ParseCommand(command As String) As CommandKind
        ' InStr is 1-based, so its result is the length that makes Substring take everything up to
        ' and including the first character of string 1510. When there is no match, the length is
        ' 0 and prefix is empty. A Nothing command throws.
        Dim prefix As String = command.Substring(0, InStr(command, EmbeddedStringTable.GetString(1510)))
        Dim parts As String()
        Dim result As CommandKind
        If prefix = "" Then
            result = CommandKind.CommandDefault
        Else
            parts = prefix.Split(New Char() {" "c})
            ' Only the first space-separated word is tested. Unknown words give CommandDefault,
            ' just as an empty prefix does, so only two words change the result. CommandLegacy is
            ' never returned here.
            Select Case parts(0)
                Case EmbeddedStringTable.GetString(22032)
                    result = CommandKind.CommandNone
                Case EmbeddedStringTable.GetString(22045)
                    result = CommandKind.CommandSecond
                Case EmbeddedStringTable.GetString(22058)
                    result = CommandKind.CommandDefault
                Case Else
                    result = CommandKind.CommandDefault
            End Select
        End If
        Return result
    End Function

    ''' <summary>
    ''' Expands one header or footer template. Each placeholder token is read from Labels under
    ''' LabelSeparator, with an embedded default. The token is then replaced, ignoring case, with a
    ''' date, a time, or a project or component detail. For some sections, the template is then
    ''' replaced outright. Environment variables are expanded last. An exception anywhere stops
    ''' processing and returns the template as far as it got.
    ''' </summary>
    Friend Function BuildPrintHeader(template As String, label As String, project As VBProject, component As VBComponent) As String
        Try
            Log.SetContext(ModuleName, EmbeddedStringTable.GetString(22073), "")
            Dim token As String = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(16807))
            ' FormatDateTime follows the current culture's long date and long time patterns, so
            ' the text differs by locale. Now is read again for each token.
            template = ReplaceText(template, token, FormatDateTime(Now, DateFormat.LongDate))
            token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(22100))
            template = ReplaceText(template, token, FormatDateTime(Now, DateFormat.LongTime))
            token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(22145))
            template = ReplaceText(template, token, FormatDateTime(Now, DateFormat.LongDate) & EmbeddedStringTable.GetString(5807) & FormatDateTime(Now, DateFormat.LongTime))
            token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(22198))
            template = ReplaceText(template, token, Now.ToString(EmbeddedStringTable.GetString(22243)))
            token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(22252))
            template = ReplaceText(template, token, CStr(Date.Today))
            token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(16150))
            ' This token is always removed, leaving nothing in its place.
            template = ReplaceText(template, token, "")
            token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(16681))
            ' These four tokens are replaced only when Contains finds them. Contains is
            ' case-sensitive, but ReplaceText is not, so a token written in different case in the
            ' template is left as it is.
            If template.Contains(token) Then
                template = ReplaceText(template, token, EmbeddedStringTable.GetString(22299))
            End If
            token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(22370))
            If template.Contains(token) Then template = ReplaceText(template, token, EmbeddedStringTable.GetString(22299))
            token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(22419))
            If template.Contains(token) Then template = ReplaceText(template, token, EmbeddedStringTable.GetString(22464))
            token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(22493))
            If template.Contains(token) Then template = ReplaceText(template, token, EmbeddedStringTable.GetString(22540))

            ' Project name, full file path, file name and component name are filled only for the
            ' source code, procedure index and TOC sections, and only when the object is not
            ' Nothing. Each has its own empty Catch, so a property that fails leaves its token in
            ' the text without stopping the later replacements.
            Select Case CurrentPrintSection
                Case PrintSection.PRINTING_SOURCE_CODE, PrintSection.PRINTING_PROCEDURE_INDEX, PrintSection.PRINTING_TOC
                    If project IsNot Nothing Then
                        Try
                            token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(16417))
                            template = ReplaceText(template, token, project.Name)
                        Catch ex As Exception
                        End Try
                    End If
            End Select
            Select Case CurrentPrintSection
                Case PrintSection.PRINTING_SOURCE_CODE, PrintSection.PRINTING_PROCEDURE_INDEX, PrintSection.PRINTING_TOC
                    If project IsNot Nothing Then
                        Try
                            token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(16543))
                            ' The full path as VBA reports it. The next block inserts only the
                            ' file-name part, through Path.GetFileName.
                            template = ReplaceText(template, token, project.FileName)
                        Catch ex As Exception
                        End Try
                    End If
            End Select
            Select Case CurrentPrintSection
                Case PrintSection.PRINTING_SOURCE_CODE, PrintSection.PRINTING_PROCEDURE_INDEX, PrintSection.PRINTING_TOC
                    If project IsNot Nothing Then
                        Try
                            token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(22575))
                            template = ReplaceText(template, token, Path.GetFileName(project.FileName))
                        Catch ex As Exception
                        End Try
                    End If
            End Select
            Select Case CurrentPrintSection
                Case PrintSection.PRINTING_SOURCE_CODE, PrintSection.PRINTING_PROCEDURE_INDEX, PrintSection.PRINTING_TOC
                    If component IsNot Nothing Then
                        Try
                            Dim componentName As String = component.Name
                            token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(16285))
                            template = ReplaceText(template, token, componentName)
                        Catch ex As Exception
                        End Try
                    End If
            End Select

            ' This runs after every replacement above. For these two sections, the caller's
            ' template and all its expanded tokens are thrown away and a fixed string is used
            ' instead.
            Select Case CurrentPrintSection
                Case PrintSection.PRINTING_PROJECT_DETAILS
                    template = EmbeddedStringTable.GetString(18469)
                Case PrintSection.PRINTING_PROCEDURE_INDEX
                    template = EmbeddedStringTable.GetString(22660)
            End Select
            ' Removes the component-name token where no name was filled in. That covers the cover
            ' sheet, which never fills it; the TOC when component was Nothing; and the fixed
            ' procedure-index template. This removal uses case-sensitive String.Replace.
            If CurrentPrintSection = PrintSection.PRINTING_COVERSHEET Or CurrentPrintSection = PrintSection.PRINTING_PROCEDURE_INDEX Or CurrentPrintSection = PrintSection.PRINTING_TOC Then
                token = Labels.ReadText(LabelKey.LabelSeparator, EmbeddedStringTable.GetString(16285))
                If template.Contains(token) Then template = template.Replace(token, "")
            End If
            ' Expansion comes after all token replacements, so a %NAME% reference inside an
            ' inserted project name or path is expanded as well.
            template = ExpandPath(template)
            template = template.Replace(EmbeddedStringTable.GetString(13158), EmbeddedStringTable.GetString(1510))
        Catch ex As Exception
        End Try
        Return template
    End Function

    ''' <summary>
    ''' Replace with start 1 and count -1 replaces every match, ignoring case. An empty find returns
    ''' source unchanged.
    ''' </summary>
    Private Function ReplaceText(source As String, find As String, replacement As String) As String
        Return Replace(source, find, replacement, 1, -1, CompareMethod.Text)
    End Function

    ''' <summary>
    ''' Scans only document-type components. A component whose Properties collection cannot be read
    ''' is skipped. Each property is read late-bound through CallByName. The value from member 22691
    ''' is taken only when member 8626 equals string 8626 and the component's Name equals
    ''' componentName. Exit For leaves only the property loop, so a later matching component would
    ''' overwrite value. Returns "" when nothing matches.
    ''' </summary>
    Friend Function FindComponentPropertyValue(project As VBProject, componentName As String) As Object
        Dim errorText As String = ""
        Dim value As String = ""
        Dim component As VBComponent
        Dim components As VBComponents
        Dim failed As Boolean
        Dim componentProperties As Properties
        Try
            Log.SetContext(ModuleName, EmbeddedStringTable.GetString(22073), "")
            components = project.VBComponents
            For Each component In components
                failed = False
                If component.Type = vbext_ComponentType.vbext_ct_Document Then
                    Try
                        componentProperties = component.Properties
                    Catch ex As Exception
                        failed = True
                    End Try
                    If Not failed Then
                        For Each item As Object In component.Properties
                            ' And evaluates both sides, so CallByName runs on every property of
                            ' every document component. An item lacking that member throws to the
                            ' outer Catch, which ends the whole scan.
                            If CallByName(item, EmbeddedStringTable.GetString(8626), CallType.Get) = EmbeddedStringTable.GetString(8626) And componentName = component.Name Then
                                value = CStr(CallByName(item, EmbeddedStringTable.GetString(22691), CallType.Get))
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
        Catch ex As Exception
            ReportException(ex, errorText)
        End Try
        Return value
    End Function

    ''' <summary>
    ''' Returns the folder of the file the running assembly was loaded from. The GetOutputPath paths
    ''' are built under it.
    ''' </summary>
    Friend Function GetAssemblyDirectory() As String
        Dim executing As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Dim folder As String = Path.GetDirectoryName(executing.Location)
        executing = Nothing
        Return folder
    End Function

    ''' <summary>
    ''' Puts the output file in the assembly's folder, with fileName inserted into format string
    ''' 22702 when IsDebugRun is True, and into 22715 otherwise.
    ''' </summary>
    Friend Function GetOutputPath(fileName As String) As String
        If IsDebugRun() Then
            Return Path.Combine(GetAssemblyDirectory(), String.Format(EmbeddedStringTable.GetString(22702), fileName))
        Else
            Return Path.Combine(GetAssemblyDirectory(), String.Format(EmbeddedStringTable.GetString(22715), fileName))
        End If
    End Function

    ''' <summary>
    ''' Builds the cover sheet path through GetOutputPath and logs it before returning. The next
    ''' four methods follow the same steps for the TOC, an index named by indexName, the source and
    ''' the details.
    ''' </summary>
    Friend Function CreateCoverSheetPath() As String
        Dim filePath As String = GetOutputPath(EmbeddedStringTable.GetString(22722))
        Log.WriteToFile(String.Format(EmbeddedStringTable.GetString(22777), filePath))
        Return filePath
    End Function

    Friend Function CreateTocPath() As String
        Dim filePath As String = GetOutputPath(EmbeddedStringTable.GetString(22826))
        Log.WriteToFile(String.Format(EmbeddedStringTable.GetString(22875), filePath))
        Return filePath
    End Function

    Friend Function CreateIndexPath(indexName As String) As String
        Dim filePath As String = GetOutputPath(String.Format(EmbeddedStringTable.GetString(22920), indexName))
        Log.WriteToFile(String.Format(EmbeddedStringTable.GetString(22949), filePath))
        Return filePath
    End Function

    Friend Function CreateSourcePath() As String
        Dim filePath As String = GetOutputPath(EmbeddedStringTable.GetString(22994))
        Log.WriteToFile(String.Format(EmbeddedStringTable.GetString(23045), filePath))
        Return filePath
    End Function

    Friend Function CreateDetailsPath() As String
        Dim filePath As String = GetOutputPath(EmbeddedStringTable.GetString(23104))
        Log.WriteToFile(String.Format(EmbeddedStringTable.GetString(23141), filePath))
        Return filePath
    End Function

    ''' <summary>
    ''' Picks a name from Environment.OSVersion. Win32Windows is split by minor version 0, 10 or 90,
    ''' and for 10 also by revision. Win32NT is split by major versions 3 to 6, then by minor
    ''' version within 5 and 6. Any combination not listed, such as NT 6.2 or major 10, keeps the
    ''' default string 23184, which GetComponentTypeName also uses for unknown types.
    ''' </summary>
    Friend Function GetWindowsVersionName() As String
        Dim versionName As String = EmbeddedStringTable.GetString(23184)
        Select Case Environment.OSVersion.Platform
            Case PlatformID.Win32S
                versionName = EmbeddedStringTable.GetString(23199)
            Case PlatformID.Win32Windows
                Select Case Environment.OSVersion.Version.Minor
                    Case 0
                        versionName = EmbeddedStringTable.GetString(23222)
                    Case 10
                        If Environment.OSVersion.Version.Revision.ToString() = EmbeddedStringTable.GetString(23243) Then
                            versionName = EmbeddedStringTable.GetString(23254)
                        Else
                            versionName = EmbeddedStringTable.GetString(23305)
                        End If
                    Case 90
                        versionName = EmbeddedStringTable.GetString(23326)
                End Select
            Case PlatformID.Win32NT
                Select Case Environment.OSVersion.Version.Major
                    Case 3
                        versionName = EmbeddedStringTable.GetString(23347)
                    Case 4
                        versionName = EmbeddedStringTable.GetString(23378)
                    Case 5
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                versionName = EmbeddedStringTable.GetString(23407)
                            Case 1
                                versionName = EmbeddedStringTable.GetString(23432)
                            Case 2
                                versionName = EmbeddedStringTable.GetString(23453)
                        End Select
                    Case 6
                        Select Case Environment.OSVersion.Version.Minor
                            Case 0
                                versionName = EmbeddedStringTable.GetString(23478)
                            Case 1
                                versionName = EmbeddedStringTable.GetString(23505)
                        End Select
                End Select
            Case PlatformID.WinCE
                versionName = EmbeddedStringTable.GetString(23524)
            Case PlatformID.Unix
                versionName = EmbeddedStringTable.GetString(23545)
        End Select
        Return versionName
    End Function

    ''' <summary>
    ''' Tests filePath against each pattern line and returns True on the first line whose Like
    ''' matches either the full path or just the file name. For example, "*.bak" matches
    ''' "c:\x\a.bak". Because pattern is ByRef and reused as the loop variable, the caller's
    ''' variable ends up holding the matching line or, with no match, the last line read.
    ''' </summary>
    Friend Function MatchesExcludePattern(basePatterns As String, filePath As String, ByRef pattern As String) As Boolean
        Dim lines As String()
        Dim index As Integer
        Dim matched As Boolean = False
        ' Like is case-sensitive under the default Option Compare Binary, so the path and each
        ' pattern line are both lower-cased with Culture.
        filePath = filePath.ToLower(Culture)
        ' The two inputs are joined with nothing between them, so basePatterns must end with a
        ' line feed or string 1510 to keep pattern's first line separate. Split on line feeds
        ' always returns at least one element.
        lines = (basePatterns & pattern).Replace(EmbeddedStringTable.GetString(1510), EmbeddedStringTable.GetString(23554)).Split(New Char() {ControlChars.Lf})
        For index = 0 To lines.Length - 1
            pattern = lines(index).Trim().ToLower(Culture)
            ' Blank lines and lines starting with string 20810 or 20805 are skipped and never
            ' tested.
            If pattern.Equals("") Or pattern.StartsWith(EmbeddedStringTable.GetString(20810)) Or pattern.StartsWith(EmbeddedStringTable.GetString(20805)) Then
                Continue For
            End If
            If filePath Like pattern Or Path.GetFileName(filePath) Like pattern Then
                matched = True
                Exit For
            End If
        Next
        Return matched
    End Function

    ''' <summary>
    ''' FileInfo.Exists returns False for a missing file, for a directory path, and for a file the
    ''' caller cannot access. A malformed path still throws in the constructor.
    ''' </summary>
    Friend Function FileExists(filePath As String) As Boolean
        Dim info As New FileInfo(filePath)
        Return info.Exists
    End Function

    Friend Function DirectoryExists(folderPath As String) As Boolean
        Dim info As New DirectoryInfo(folderPath)
        Return info.Exists
    End Function

    ''' <summary>
    ''' Combines two bytes in little-endian order into a signed 16-bit value and returns it as a
    ''' Double. For example, low &amp;H34 and high &amp;HFF give &amp;HFF34 = 65332, and because the
    ''' top bit is set, Or -65536 sign-extends that to -204. Low 1 and high 0 give 1.
    ''' </summary>
    Public Function DecodeWord(lowByte As Byte, highByte As Byte) As Double
        If (highByte And 128) <> 0 Then
            Return (CLng(highByte) * 256L + CLng(lowByte)) Or -65536L
        Else
            Return highByte * 256 + lowByte
        End If
    End Function

    ''' <summary>
    ''' Expands %NAME% references. Names not defined in the environment are left as written.
    ''' </summary>
    Friend Function ExpandPath(text As String) As String
        Return Environment.ExpandEnvironmentVariables(text)
    End Function

    ''' <summary>
    ''' Replaces each character equal to string 8635 with spaces up to the next tab stop. Columns
    ''' count from 1, and stops fall at 1, 1 + tabWidth, 1 + 2 × tabWidth and so on. The column
    ''' count restarts after each character equal to string 2141 or 23554. A width of 0 or less
    ''' becomes 2.
    ''' </summary>
    Friend Function ExpandTabs(text As String, tabSize As Integer) As String
        Dim tabWidth As Integer = tabSize
        Dim column, index, spaces As Integer
        Dim character As String
        Dim builder As StringBuilder
        ' Text without that character is returned directly, without building a new string.
        If InStr(text, EmbeddedStringTable.GetString(8635)) > 0 Then
            If tabWidth <= 0 Then tabWidth = 2
            Dim characters As Char() = text.ToCharArray()
            builder = New StringBuilder()
            column = 1
            For index = 0 To characters.Length - 1
                character = CStr(characters(index))
                If character = EmbeddedStringTable.GetString(8635) Then
                    ' Mod binds tighter than + and -, so this is tabWidth + 1 - (column Mod
                    ' tabWidth). With tabWidth 4, a tab at column 3 gives 2 spaces, and the next
                    ' character lands at column 5. At column 4, 4 Mod 4 is 0, so the sum is 5,
                    ' which the next line turns into 1.
                    spaces = tabWidth + 1 - column Mod tabWidth
                    If spaces = tabWidth + 1 Then spaces = 1
                    builder.Append(Space(spaces))
                    ' Adds all but the last space. The common increment below adds the last one,
                    ' so the column ends on the next stop.
                    column = column + (spaces - 1)
                Else
                    builder.Append(character)
                End If
                If character = EmbeddedStringTable.GetString(2141) Or character = EmbeddedStringTable.GetString(23554) Then
                    column = 1
                Else
                    column = column + 1
                End If
            Next
        Else
            Return text
        End If
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Reverses by UTF-16 code unit, so the two halves of a surrogate pair swap places. Strings of
    ''' length 0 or 1 come back as they are, and a Nothing text throws at Length.
    ''' </summary>
    Friend Function ReverseString(text As String) As String
        If text.Length > 1 Then
            Dim builder As New StringBuilder()
            For index As Integer = text.Length - 1 To 0 Step -1
                builder.Append(text(index))
            Next
            Return builder.ToString()
        Else
            Return text
        End If
    End Function

    ''' <summary>
    ''' Uses the current culture and ignores case. An empty search always returns True.
    ''' </summary>
    Friend Function StartsWithText(ByRef text As String, ByRef search As String) As Boolean
        Return text.StartsWith(search, StringComparison.CurrentCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Encoding.Default depends on the runtime and the machine's settings, so the same text can
    ''' give different bytes on different systems. Each byte is formatted with format 23557,
    ''' upper-cased and followed by string 269. The final Trim removes leading and trailing white
    ''' space from the joined result.
    ''' </summary>
    Friend Function ToHexString(text As String) As String
        Dim bytes As Byte()
        Dim result As String = ""
        bytes = Encoding.Default.GetBytes(text)
        For Each value As Byte In bytes
            result = result & value.ToString(EmbeddedStringTable.GetString(23557)).ToUpper(Culture) & EmbeddedStringTable.GetString(269)
        Next
        Return result.Trim()
    End Function

    ''' <summary>
    ''' GetBytes returns only the encoded characters and never a byte order mark.
    ''' </summary>
    Friend Function GetUtf8Bytes(text As String) As Byte()
        Dim utf8 As New UTF8Encoding()
        Return utf8.GetBytes(text)
    End Function

    ''' <summary>
    ''' Tries three readings in order. A whole number is taken as a Win32 COLORREF in &amp;H00BBGGRR
    ''' order, so 255 is pure red. Text that starts with string 18562, or that consists only of
    ''' letters, goes to ColorTranslator.FromHtml, which accepts #RRGGBB and colour names. Anything
    ''' else gives Color.DarkRed.
    ''' </summary>
    Friend Function ParseColor(text As String) As Color
        Dim number As Integer
        If Integer.TryParse(text, number) Then
            Return ColorTranslator.FromWin32(number)
        ElseIf text.StartsWith(EmbeddedStringTable.GetString(18562)) Then
            Return ColorTranslator.FromHtml(text)
        ElseIf IsAllLetters(text) Then
            Return ColorTranslator.FromHtml(text)
        Else
            Return Color.DarkRed
        End If
    End Function

    ''' <summary>
    ''' Char.IsLetter accepts letters from any script. An empty text returns True, because the loop
    ''' never runs.
    ''' </summary>
    Friend Function IsAllLetters(text As String) As Boolean
        Dim index As Integer
        For index = 0 To text.Length - 1
            If Not Char.IsLetter(text, index) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Recursively copies every file and subfolder of sourceFolder, creating the target folders as
    ''' needed. An existing target file is left alone unless overwrite is True. A missing source
    ''' folder makes the call do nothing. Target paths are built by joining with string 23560, not
    ''' through Path.Combine.
    ''' </summary>
    Friend Sub CopyDirectory(sourceFolder As String, targetFolder As String, overwrite As Boolean)
        Dim source As New DirectoryInfo(sourceFolder)
        Dim target As New DirectoryInfo(targetFolder)
        If source.Exists Then
            If Not target.Exists Then target.Create()
            Dim files As FileInfo() = source.GetFiles()
            Dim fileIndex, folderIndex As Integer
            Dim folders As DirectoryInfo()
            For fileIndex = 0 To files.Length - 1
                If Not File.Exists(target.FullName & EmbeddedStringTable.GetString(23560) & files(fileIndex).Name) Then
                    File.Copy(files(fileIndex).FullName, target.FullName & EmbeddedStringTable.GetString(23560) & files(fileIndex).Name, True)
                Else
                    If overwrite Then
                        ' File.Copy cannot replace a read-only file even with overwrite True, so
                        ' the existing target's attributes are reset to Normal first.
                        File.SetAttributes(target.FullName & EmbeddedStringTable.GetString(23560) & files(fileIndex).Name, FileAttributes.Normal)
                        File.Copy(files(fileIndex).FullName, target.FullName & EmbeddedStringTable.GetString(23560) & files(fileIndex).Name, True)
                    End If
                End If
            Next
            folders = source.GetDirectories()
            For folderIndex = 0 To folders.Length - 1
                ' Recursion depth follows the depth of the source tree, and each level passes on
                ' the same overwrite choice.
                CopyDirectory(folders(folderIndex).FullName, target.FullName & EmbeddedStringTable.GetString(23560) & folders(folderIndex).Name, overwrite)
            Next
            source = Nothing
            target = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Processes waiting window messages so the UI can repaint and respond during long work. Event
    ''' handlers may run inside this call, so module fields can change across it.
    ''' </summary>
    Friend Sub ProcessPendingEvents()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Each of the five vbext component types gets its own name. Any other type gets string 23184.
    ''' </summary>
    Friend Function GetComponentTypeName(component As VBComponent) As String
        Dim typeName As String = ""
        Select Case component.Type
            Case vbext_ComponentType.vbext_ct_ClassModule
                typeName = EmbeddedStringTable.GetString(5226)
            Case vbext_ComponentType.vbext_ct_StdModule
                typeName = EmbeddedStringTable.GetString(5291)
            Case vbext_ComponentType.vbext_ct_MSForm
                typeName = EmbeddedStringTable.GetString(5215)
            Case vbext_ComponentType.vbext_ct_Document
                typeName = EmbeddedStringTable.GetString(5272)
            Case vbext_ComponentType.vbext_ct_ActiveXDesigner
                typeName = EmbeddedStringTable.GetString(23565)
            Case Else
                typeName = EmbeddedStringTable.GetString(23184)
        End Select
        Return typeName
    End Function

    Friend Function GetApplicationName() As Object
        Return EmbeddedStringTable.GetString(23582)
    End Function

    ''' <summary>
    ''' FormatProjectLabel, FormatComponentPath and FormatComponentName each put their parent's
    ''' result and one more part into the same format string 23599. The result nests application,
    ''' project, component type and component name.
    ''' </summary>
    Friend Function FormatProjectLabel(project As VBProject) As Object
        Return String.Format(EmbeddedStringTable.GetString(23599), GetApplicationName(), project.Name)
    End Function

    Friend Function FormatComponentPath(project As VBProject, component As VBComponent) As Object
        Return String.Format(EmbeddedStringTable.GetString(23599), FormatProjectLabel(project), GetComponentTypeName(component))
    End Function

    Friend Function FormatComponentName(project As VBProject, component As VBComponent) As Object
        Return String.Format(EmbeddedStringTable.GetString(23599), FormatComponentPath(project, component), component.Name)
    End Function

    ''' <summary>
    ''' section is boxed as an enum, so String.Format writes its member name, such as SectionOne,
    ''' not its number. The message is also written to the console before being returned.
    ''' </summary>
    Friend Function FormatMemberName(project As VBProject, component As VBComponent, memberName As String, section As SectionKind) As Object
        Dim message As String = String.Format(EmbeddedStringTable.GetString(23614), FormatComponentName(project, component), memberName, section)
        Console.WriteLine(message)
        Return message
    End Function

    ''' <summary>
    ''' Creates a new ErrorReportWindow for each report and passes an empty context when context is
    ''' Nothing.
    ''' </summary>
    Friend Sub ReportException(ex As Exception, context As String)
        Dim window As New Global.VBAcodePrint.ErrorReportWindow()
        Dim contextText As String = context
        If context Is Nothing Then contextText = ""
        window.ReportError(ex, contextText)
    End Sub

    ''' <summary>
    ''' The public fields and the properties over them both expose the same values. As a structure,
    ''' an entry read from a collection is a copy, so setting its properties changes only that copy.
    ''' </summary>
    Friend Structure OutlineEntry
        Public _kindValue As RenderCode
        Public _isExpandedValue As Boolean
        Public _isVisibleValue As Boolean
        Public _captionValue As String

        ''' <summary>
        ''' The parameter order puts visible before expanded, the reverse of the field declaration
        ''' order.
        ''' </summary>
        Friend Sub New(entryKind As RenderCode, entryCaption As String, visible As Boolean, expanded As Boolean)
            _kindValue = entryKind
            _captionValue = entryCaption
            _isExpandedValue = expanded
            _isVisibleValue = visible
        End Sub

        Friend Property Kind As RenderCode
            Get
                Return _kindValue
            End Get
            Set(value As RenderCode)
                _kindValue = value
            End Set
        End Property

        Friend Property Caption As String
            Get
                Return _captionValue
            End Get
            Set(value As String)
                _captionValue = value
            End Set
        End Property

        Friend Property IsExpanded As Boolean
            Get
                Return _isExpandedValue
            End Get
            Set(value As Boolean)
                _isExpandedValue = value
            End Set
        End Property

        Friend Property IsVisible As Boolean
            Get
                Return _isVisibleValue
            End Get
            Set(value As Boolean)
                _isVisibleValue = value
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' The fields follow the order of the Win32 BITMAPINFOHEADER members, from header size to
    ''' colours used.
    ''' </summary>
    Friend Structure PageMetrics
        Public HeaderSize As Long
        Public Width As Long
        Public Height As Long
        Public Planes As Integer
        Public BitCount As Integer
        Public Compression As Long
        Public SizeImage As Long
        Public XPelsPerMeter As Long
        Public YPelsPerMeter As Long
        Public ColorsUsed As Long
        Public Unused As Long
    End Structure

    Friend Structure PageFlags
        Friend OutputTOC As Boolean
        Friend TOCIncludeMethods As Boolean
        Friend TOCIncludeProperties As Boolean
        Friend TOCSortMethodsAndProperties As Boolean
    End Structure

    Friend Enum FontWeightKind As Integer
        WeightOne = 1
        WeightTwo = 2
        WeightThree = 3
        WeightFour = 4
        WeightFive = 5
    End Enum

    Friend Structure ZoomSettings
        Friend LastPreviewSize As String
        Friend ZoomFactor As Double
        Friend ZoomMode As C1.Win.C1Preview.ZoomModeEnum
        Friend OutlineWidth As Integer
    End Structure

    Friend Enum MarginPreset As Integer
        MarginNone = 0
        MarginNarrow = 1
        MarginNormal = 2
        MarginWide = 3
        MarginCustom = 4
    End Enum

    Friend Enum AlignmentKind As Integer
        AlignLeft = 0
        AlignCenter = 1
        AlignRight = 2
    End Enum

    ''' <summary>
    ''' Declared out of numeric order. Only the four members from 0 to 3 get their own title in
    ''' GetSectionTitle.
    ''' </summary>
    Friend Enum SectionKind As Integer
        SectionThree = 3
        SectionOne = 1
        SectionNone = 0
        SectionTwo = 2
        SectionHidden = 254
        SectionMax = 255
        SectionUnknown = -1
    End Enum

    Friend Structure BreakState
        Friend IndentCode As Boolean
        Friend IndentSpacing As Integer
    End Structure

    Friend Enum ItemLevel As Integer
        LevelOne = 1
        LevelTwo = 2
        LevelThree = 3
        LevelFour = 4
        LevelFive = 5
        LevelSix = 6
    End Enum

    ''' <summary>
    ''' ErrorKind repeats these four numbers and 9999, and adds a zero member.
    ''' </summary>
    Friend Enum ErrorCode As Integer
        ErrorCodeSix006 = 6006
        ErrorCodeSix007 = 6007
        ErrorCodeSix004 = 6004
        ErrorCodeSix005 = 6005
        ErrorCodeUnknown = 9999
    End Enum

    Friend Enum ProcessingDepth As Integer
        DepthOne = 1
        DepthTwo = 2
        DepthThree = 3
        DepthFour = 4
        DepthFive = 5
    End Enum

    Friend Enum LineKind As Integer
        LineNone = 0
        LineCode = 1
        LineComment = 2
        LineHeader = 3
        LineFooter = 4
        LineBlank = 5
        ''' <summary>
        ''' When line numbering starts again, as the print job tests it: at each component's start
        ''' for LineCode or LineHeader, and at each procedure's start for LineHeader. The stored
        ''' default (1) restarts it with each component.
        ''' </summary>
        Never = LineNone
        StartOfComponent = LineCode
        StartOfProcedure = LineHeader
    End Enum

    Friend Structure ProcessingState
        Friend ProcessingWhat As enProcessingWhat
        Friend Depth As ProcessingDepth
        Friend KeepCodeLinesTogether As Boolean
        Friend Counter As Long
        Friend IsDone As Boolean
    End Structure

    Friend Enum IndentKind As Integer
        IndentNone = 0
        IndentOne = 1
        IndentTwo = 2
        IndentThree = 3
        IndentFour = 4
    End Enum

    Friend Structure FileNameHolder
        Friend PrinterName As String
    End Structure

    Friend Structure LineStyleState
        Friend ShadeLines As Boolean
        Friend Enabled As Boolean
        Friend Border As BorderStyle2
    End Structure

    Friend Structure CommandBarState
        Friend Visible As Boolean
        Friend Position As BelveNexTools.Interop.Office.MsoBarPosition
        Friend RowIndex As Integer
        Friend Left As Long
        Friend Top As Long
        Friend WhatToPrint As enProcessingWhat
    End Structure

    Friend Enum HeaderKind As Integer
        HeaderNone = 0
        HeaderPage = 1
        HeaderProject = 2
        HeaderModule = 3
        HeaderBlank = 4
    End Enum

    Friend Structure PathResult
        Friend OutputWatermark As Boolean
        Friend WatermarkFilename As String
    End Structure

    ''' <summary>
    ''' A structure, so setting IsRendered, Anchor or Outline on a copy taken from a collection does
    ''' not update the stored entry.
    ''' </summary>
    Friend Structure PrintRequest
        Public Key As String
        Public IsSelected As Boolean
        Public Kind As ItemLevel
        Public Caption As String
        Public Procedure As ProcedureInfo
        Public Component As VBComponent
        Public Project As VBProject
        Public Item As Object
        Public Suffix As String
        Public GroupName As String
        Public Queried As Boolean
        Public Start As Integer
        Public IsRendered As Boolean
        Public Anchor As C1.C1Preview.C1Anchor
        Public Outline As C1.C1Preview.OutlineNode
        Public RenderObject As C1.C1Preview.RenderObject
    End Structure

    Friend Structure PageState
        Friend Alignment As ContentKind
        Friend ImageFolder As String
        Friend Enabled As Boolean
    End Structure

    ''' <summary>
    ''' BuildProjectSummary reads one of these from Config.HeaderFooter.Header.
    ''' </summary>
    Friend Structure ProjectRefs
        Friend Center As NameRefs
        Friend Left As NameRefs
        Friend Right As NameRefs
    End Structure

    Friend Structure ProjectDetails2
        Friend _titleText As String
        Friend _authorText As String
        Friend _dateText As String
        Friend _versionText As String
    End Structure

    ''' <summary>
    ''' BuildPrintHeader fills project and component tokens only for values 1 to 3, and replaces the
    ''' whole template for 2 and 4. For PRINTING_NOTHING, none of its section cases apply.
    ''' </summary>
    Friend Enum PrintSection As Integer
        PRINTING_SOURCE_CODE = 1
        PRINTING_PROCEDURE_INDEX = 2
        PRINTING_TOC = 3
        PRINTING_PROJECT_DETAILS = 4
        PRINTING_COVERSHEET = 5
        PRINTING_NOTHING = 6
    End Enum

    Friend Structure PrintOptions
        Friend NewPagePerComponent As Boolean
        Friend NewPagePerDocument As Boolean
        ''' <summary>Documents added to the output keep an even page count, so page numbers run through the whole output.</summary>
        Friend IsGlobalPageNumbering As Boolean
        Friend FourthOption As Boolean
    End Structure

    Friend Enum OperationKind As Integer
        NO_OPERATION = 0
        PRINT_OPERATION = 1
        PREVIEW_OPERATION = 2
        EXPORT_OPERATION = 3
    End Enum

    Friend Structure SourceRefs
        Friend Center As NameRefs
        Friend Left As NameRefs
        Friend Right As NameRefs
    End Structure

    Friend Enum FlowKind As Integer
        FlowNone = 0
        FlowNext = 1
        FlowSkip = 2
        FlowStop = 3
        FlowRetry = 4
        FlowDone = 5
        ''' <summary>
        ''' Where the index goes, as the print job tests it: after each component, after each
        ''' project (FlowStop) or at the end of the output (FlowRetry). The stored default (2) puts
        ''' it after each component.
        ''' </summary>
        EndOfComponent = FlowSkip
        EndOfProject = FlowStop
        EndOfOutput = FlowRetry
    End Enum

    Friend Structure RenderItem
        Public IsActive As Boolean
        Public Name As String
        Public Text As String
        Public Section As SectionKind
        Public Detail As String
        Public StartLine As Long
        Public StartColumn As Long
        Public EndLine As Long
        Public EndColumn As Long
        Public Prefix As String
        Public Suffix As String
    End Structure

    Friend Structure BorderStyle2
        Friend LineColor As Color
        Friend LineWidth As Short
    End Structure

    ''' <summary>
    ''' Placement is meant to hold the EndOfComponent, EndOfProject and EndOfOutput aliases
    ''' described on FlowKind.
    ''' </summary>
    Friend Structure FlowState
        Friend OutputIndex As Boolean
        Friend Placement As FlowKind
    End Structure

    Friend Enum ContentKind As Integer
        ContentNone = 0
        ContentCode = 1
        ContentComment = 2
        ContentText = 3
        ContentBlank = 4
    End Enum

    ''' <summary>
    ''' PaperCustom and Landscape2 share the value 1, so they compare equal, and ToString on 1 may
    ''' give either name.
    ''' </summary>
    Friend Enum PaperSource As Integer
        PaperDefault = 0
        PaperCustom = 1
        ''' <summary>
        ''' The orientation stored as 1: landscape.
        ''' </summary>
        Landscape2 = 1
    End Enum

    Friend Structure IndexState
        Friend Position As Integer
        Friend IsSet As Boolean
    End Structure

    Friend Structure TitleState
        Friend EnabledComponents As String
        Friend SortComponentsByName As Boolean
        Friend SortMembersByName As Boolean
    End Structure

    Friend Enum TabStop As Integer
        StepOne = 1
        StepTwo = 2
        StepMinusTwo = -2
        StepThree = 3
        StepMinusThree = -3
        StepFour = 4
        StepFive = 5
        StepMinusFive = -5
        StepSix = 6
        StepSeven = 7
    End Enum

    Friend Enum ComponentKind As Integer
        CompNone = 0
        CompStd = 1
        CompClass = 2
        CompForm = 3
        CompDocument = 4
        CompOther = 99
        CompProject = 100
    End Enum

    Friend Structure MarginSet
        Friend Bottom As Decimal
        Friend Left2 As Decimal
        Friend Units As String
        Friend Right As Decimal
        Friend Top2 As Decimal
    End Structure

    Friend Enum ColorMode2 As Integer
        ColorNone = 0
        ColorGray = 1
        ColorBlackWhite = 2
        ColorFull = 3
    End Enum

    ''' <summary>
    ''' ResetMode is meant to hold the Never, StartOfComponent and StartOfProcedure aliases
    ''' described on LineKind.
    ''' </summary>
    Friend Structure SpacingState
        Friend OutputLineNumbers As Boolean
        Friend ResetMode As LineKind
        Friend Interval As Decimal
        Friend HasLineNumbers As Boolean
    End Structure

    ''' <summary>
    ''' ParseCommand returns only CommandNone, CommandSecond and CommandDefault. No member has the
    ''' value 0, so a CommandKind left at its default value matches none of them.
    ''' </summary>
    Friend Enum CommandKind As Integer
        CommandNone = 3
        CommandDefault = 1
        CommandSecond = 2
        CommandLegacy = 100
    End Enum

    Friend Structure NamePair
        Friend FirstName As String
        Friend SecondName As String
    End Structure

    Friend Structure HeaderState
        Friend Kind As HeaderKind
        Friend Border As BorderStyle2
    End Structure

    Friend Enum LabelKey As Integer
        LabelNone = 0
        General = 1
        MainWindow = 2
        Options = 3
        Preview = 4
        Common = 5
        LabelSeparator = 6
        PrintSettings = 7
        Messages = 8
        Errors = 9
        About = 10
        ToolTips = 11
        Dialogs = 12
    End Enum

    Friend Structure FontState
        Friend FontName As String
        Friend FontStyle As String
        Friend FontSize As String
        Friend IsDefault As Boolean
        Friend FontItem As BelveNex.PrintPreview.clsFontItem
    End Structure

    Friend Enum ExportFormat As Integer
        ExportPdf = 1
        ExportHtml = 2
        ExportText = 3
        ExportImage = 4
    End Enum

    Friend Structure RefSet
        Friend Center As NameRefs
        Friend Left2 As NameRefs
        Friend Right As NameRefs
    End Structure

    Friend Structure TitleHolder
        Friend Text2 As String
    End Structure

    ''' <summary>
    ''' Byte order is blue, green, red, reserved, as in a Win32 RGBQUAD.
    ''' </summary>
    Friend Structure ColorBytes
        Public Blue As Byte
        Public Green As Byte
        Public Red As Byte
        Public Reserved As Byte
    End Structure

    ''' <summary>
    ''' Pairs PageMetrics with one ColorBytes entry.
    ''' </summary>
    Friend Structure PageLayout2
        Public Header As PageMetrics
        Public Colors As ColorBytes
    End Structure

    Friend Enum ProcedureKind As Integer
        ProcNone = 0
        ProcSub = 1
        ProcFunction = 2
        ProcProperty = 3
        ProcEvent = 4
        ProcDeclare = 5
        ProcEnum = 6
        ProcType = 7
        ProcConst = 8
        ProcVariable = 9
    End Enum

    Friend Enum YesNoKind As Integer
        NoFlag = 0
        YesFlag = 1
    End Enum

    ''' <summary>
    ''' EndOfLine and Code902Alias share 902, so a Select Case on either name also matches the
    ''' other.
    ''' </summary>
    Friend Enum RenderCode As Integer
        DirectiveMarker = 4
        Comment = 5
        Code06 = 6
        Code07 = 7
        Code08 = 8
        Code09 = 9
        Code10 = 10
        Code11 = 11
        Code12 = 12
        Code13 = 13
        Code14 = 14
        Code15 = 15
        Code16 = 16
        Code17 = 17
        Code18 = 18
        Code19 = 19
        Punctuation = 20
        Code21 = 21
        Identifier = 22
        Keyword = 23
        Code02 = 2
        Literal = 24
        OperatorSymbol = 25
        Code57 = 57
        Code58 = 58
        Code01 = 1
        Code26 = 26
        Code59 = 59
        Code27 = 27
        Code28 = 28
        Code60 = 60
        Code29 = 29
        Code30 = 30
        Whitespace = 3
        Code31 = 31
        Code32 = 32
        Code33 = 33
        Code34 = 34
        Code35 = 35
        Code36 = 36
        Code37 = 37
        Code38 = 38
        Code40 = 40
        Code39 = 39
        Code42 = 42
        Code41 = 41
        Code43 = 43
        Code44 = 44
        Code45 = 45
        Code46 = 46
        Code47 = 47
        Code48 = 48
        Code49 = 49
        Code50 = 50
        Code51 = 51
        Code52 = 52
        Code53 = 53
        Code54 = 54
        Code55 = 55
        Code56 = 56
        Code90 = 90
        LineContinuation = 900
        ReadFailed = 901
        EndOfLine = 902
        Code902Alias = 902
        Code903 = 903
        Code904 = 904
        Code905 = 905
    End Enum

    Friend Structure ColorSpec
        Friend Color As Color
        Friend AlphaBlend As Decimal
        Friend UseAlternativeLineColors As Boolean
    End Structure

    Friend Enum ErrorKind As Integer
        ''' <summary>
        ''' No key that the validation accepts: the value of an ErrorKind that nothing has set.
        ''' </summary>
        Unregistered = 0
        ErrorSix006 = 6006
        ErrorSix007 = 6007
        ErrorSix004 = 6004
        ErrorSix005 = 6005
        ErrorUnknown = 9999
    End Enum

    Friend Structure RefPair
        Friend Header As ProjectRefs
        Friend Footer As SourceRefs
    End Structure

    Friend Enum ScopeKind As Integer
        ScopeLocal = 0
        ScopeGlobal = 1
    End Enum

    Friend Structure PageSetup
        Friend Orientation As PaperSource
        Friend Margins As MarginSet
        Friend PaperSize2 As System.Drawing.Printing.PaperKind
        Friend Copies As Integer
        Friend Options As PrintOptions
    End Structure

    ''' <summary>
    ''' BuildDocumentInfo and BuildProjectSummary pass _nameValue as BuildPrintHeader's template and
    ''' _pathValue as its label argument.
    ''' </summary>
    Friend Structure NameRefs
        Friend _nameValue As String
        Friend _pathValue As String
    End Structure

    Friend Structure PatternState
        Friend Enabled As Boolean
        Friend Value As String
    End Structure

    Friend Enum MatchKind As Integer
        MatchNone = 0
        MatchExact = 1
        MatchPattern = 2
        MatchAny = 3
    End Enum

    Friend Enum enProcessingWhat As Integer
        CurrentSelection = 0
        CurrentProcedure = 1
        CurrentComponent = 2
        CurrentProject = 3
        AllProjects = 4
        ProjectDetails = 5
        CustomSelection = 6
    End Enum
End Module
End Namespace
