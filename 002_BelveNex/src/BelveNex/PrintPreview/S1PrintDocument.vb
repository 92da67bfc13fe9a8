' Wraps a C1 print document with fixed page defaults and a cache of preview styles built from the
' application's font settings. SetStyles, or AddStyle for a single font item, turns each font item
' into a child of the document's root Style and records it twice: by the item's name in
' _fontStyles and by a font-and-colour key in _StyleCollection. The getStyle overloads then look
' styles up by font token, by font item, or by colours alone, and SetPageHeaderFooter uses the
' token lookup to style the header and footer tables. The constructor that takes fonts loads the
' styles first, so getStyle(enFonts) only finds them after SetStyles has run. The class also
' answers printer and paper-size queries and converts colour strings.
Imports System.Drawing.Printing
Imports C1.Win.C1Report.Layout
Imports C1.Win.C1Report
Imports C1.C1Preview
Imports C1.C1Preview.Style
Imports BelveNex.PrintPreview.BasPrintPreviewMain

Namespace BelveNex.PrintPreview
Public Class S1PrintDocument
    Inherits C1PrintDocument

    ''' <summary>
    ''' Starts True in both constructors; the class never changes it on its own, so only callers
    ''' through IsEmpty do.
    ''' </summary>
    Private _IsEmpty As Boolean
    Private _Printer As String

    ''' <summary>
    ''' Exposed only through Reserved, which shadows the base member of that name.
    ''' </summary>
    Private _Reserved As Boolean
    Private _roLineNumber As RenderObject

    ''' <summary>
    ''' Keys look like "COURIER NEW, 10, BLACK, TRANSPARENT, FALSE" (name, size, text colour, back
    ''' colour, bold), upper-cased with the English culture; only the first style added for a key is
    ''' kept.
    ''' </summary>
    Private _StyleCollection As New Collection 'Hold compiled and translated styles
    ''' <summary>
    ''' Keyed by the font item's name (the enumerator key in SetStyles, FontFor in AddStyle); VB
    ''' Collection keys ignore case, so lookups by the upper-cased enum name still match.
    ''' </summary>
    Friend _fontStyles As New Collection ' Holds current font per section

    Sub New()

        ' Initialize all pages with BelveNex default settings
        With PageLayouts.Default.PageSettings
            .Color = True
            .Landscape = False
            .PaperKind = Printing.PaperKind.Letter
            ' Two twips is 2/1440 of an inch, so the margins are next to nothing unless a later
            ' layout sets them.
            .BottomMargin = New Unit(2, UnitTypeEnum.Twip)
            .LeftMargin = New Unit(2, UnitTypeEnum.Twip)
            .RightMargin = New Unit(2, UnitTypeEnum.Twip)
            .TopMargin = New Unit(2, UnitTypeEnum.Twip)
        End With

        AllowNonReflowableDocs = True                 '-- These settings allow preview without headder and footer
        PageLayouts.PrintFooterOnFirstPage = True
        PageLayouts.PrintHeaderOnFirstPage = True


        ' Field and tag references in document text are recognised between these markers, e.g.
        ' "[[name]]".
        TagOpenParen = "[["
        TagCloseParen = "]]"

        ResolvedUnit = C1.C1Preview.UnitTypeEnum.Inch
        DefaultUnit = C1.C1Preview.UnitTypeEnum.Inch

        ' Force default localization using the Windows Default Printer Settings
        C1PrintDocument.UsePrinterForDefaultPageSettings = True
        C1PrintDocument.MeasurementDevice = MeasurementDeviceEnum.Screen

        _IsEmpty = True

    End Sub

    ''' <summary>
    ''' Same defaults as the parameterless constructor, plus styles loaded from Fonts and an
    ''' optional pair of leading empty objects to push the report onto an odd page.
    ''' </summary>
    Sub New(ByVal Fonts As clsFonts, ByVal StartOnOddPage As Boolean)

        ' Initialize all pages with BelveNex default settings
        With PageLayouts.Default.PageSettings
            .Color = True
            .Landscape = False
            .PaperKind = Printing.PaperKind.Letter
            .BottomMargin = New Unit(2, UnitTypeEnum.Twip)
            .LeftMargin = New Unit(2, UnitTypeEnum.Twip)
            .RightMargin = New Unit(2, UnitTypeEnum.Twip)
            .TopMargin = New Unit(2, UnitTypeEnum.Twip)
        End With

        AllowNonReflowableDocs = True                 '-- These settings allow preview without headder and footer
        PageLayouts.PrintFooterOnFirstPage = True
        PageLayouts.PrintHeaderOnFirstPage = True

        TagOpenParen = "[["
        TagCloseParen = "]]"

        ResolvedUnit = C1.C1Preview.UnitTypeEnum.Inch
        DefaultUnit = C1.C1Preview.UnitTypeEnum.Inch

        ' Force default printer are local
        C1PrintDocument.UsePrinterForDefaultPageSettings = True
        C1PrintDocument.MeasurementDevice = MeasurementDeviceEnum.Screen

        ' Styles are built before the odd-page objects are inserted; getStyle(enFonts) finds
        ' nothing until this has run.
        SetStyles(Fonts)
        _IsEmpty = True

        If StartOnOddPage Then
            InitializeForOddPage()
        End If

    End Sub

    ''' <summary>
    ''' Both inserts go to index 0, so the plain RenderEmpty ends up first and the scripted roEmpty
    ''' second, ahead of all other body content.
    ''' </summary>
    Private Sub InitializeForOddPage()

        Dim roEmpty As New RenderEmpty
        roEmpty.ObjectResolvedScript = "BEGIN2"

        ' Force report to start on an Odd numbered page. DOESN'T HAVE C1-People's blessings
        Body.Children.Insert(0, New C1.C1Preview.RenderEmpty)  '-- insert before everything else
        Body.Children.Insert(0, roEmpty)

    End Sub

    ''' <summary>
    ''' Reads and writes the current PageLayout, not PageLayouts.Default set in the constructors.
    ''' </summary>
    <System.ComponentModel.Description("Returns or sets the color mode on color printers.")> _
    Public Overloads Property ColorMode() As Boolean

        Get
            Return PageLayout.PageSettings.Color
        End Get

        Set(ByVal Value As Boolean)
            PageLayout.PageSettings.Color = Value
        End Set

    End Property

    Public Property IsEmpty() As Boolean

        Get
            Return _IsEmpty
        End Get

        Set(ByVal Value As Boolean)
            _IsEmpty = Value
        End Set

    End Property


    <System.ComponentModel.DefaultValue(False)> _
    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.Description("Returns or sets the paper orientation.")> _
    Public Overloads Property Landscape() As Boolean

        Get
            Return PageLayout.PageSettings.Landscape
        End Get
        Set(ByVal Value As Boolean)
            PageLayout.PageSettings.Landscape = Value
        End Set

    End Property


    <System.ComponentModel.Description("Returns or sets the Bottom margin, in twips.")> _
    Public Overloads Property MarginBottom() As C1.C1Preview.Unit

        Get
            Return PageLayout.PageSettings.BottomMargin
        End Get

        Set(ByVal Value As C1.C1Preview.Unit)
            PageLayout.PageSettings.BottomMargin = Value
        End Set

    End Property


    <System.ComponentModel.Description("Returns or sets the left margin, in twips.")> _
    Public Overloads Property MarginLeft() As C1.C1Preview.Unit

        Get
            Return PageLayout.PageSettings.LeftMargin
        End Get

        Set(ByVal Value As C1.C1Preview.Unit)
            PageLayout.PageSettings.LeftMargin = Value
        End Set

    End Property


    <System.ComponentModel.Description("Returns or sets the right margin, in twips.")> _
    Public Overloads Property MarginRight() As C1.C1Preview.Unit

        Get
            Return PageLayout.PageSettings.RightMargin
        End Get

        Set(ByVal Value As C1.C1Preview.Unit)
            PageLayout.PageSettings.RightMargin = Value
        End Set

    End Property


    <System.ComponentModel.Description("Returns or sets the Top margin, in twips.")> _
    Public Overloads Property MarginTop() As C1.C1Preview.Unit

        Get
            Return PageLayout.PageSettings.TopMargin
        End Get

        Set(ByVal Value As C1.C1Preview.Unit)
            PageLayout.PageSettings.TopMargin = Value
        End Set

    End Property


    <System.ComponentModel.Description("Returns whether a given page size is available on the current printer.")> _
    Public Overloads Property PaperKind() As Printing.PaperKind

        Get
            Return PageLayout.PageSettings.PaperKind
        End Get

        Set(ByVal Value As Printing.PaperKind)
            PageLayout.PageSettings.PaperKind = Value
        End Set

    End Property


    ''' <summary>
    ''' Only stores the name; nothing in this class applies it to the page settings.
    ''' </summary>
    <System.ComponentModel.Description("Get/set the name of the current printer.")> _
    Public Overloads Property Printer() As String

        Get
            Return _Printer
        End Get

        Set(ByVal Value As String)
            _Printer = Value
        End Set
    End Property


    <System.ComponentModel.Description("Returns a list of installed printers.")> _
    Public Overloads ReadOnly Property Printers() As Collection

        Get
            Dim colReturn As New Collection : Dim x As Integer : Dim strPrinter As String

            'Fill a list box with the printer names.
            For x = 0 To Printing.PrinterSettings.InstalledPrinters.Count - 1
                strPrinter = Printing.PrinterSettings.InstalledPrinters.Item(x)
                colReturn.Add(strPrinter, strPrinter)
            Next

            Return colReturn
        End Get

    End Property


    <System.ComponentModel.Description("Returns true if c1Printer is ready for use.")> _
    Public ReadOnly Property Ready() As Boolean

        Get
            ' True only while BusyState is Ready, e.g. not during generation.
            Return Me.BusyState = BusyStateEnum.Ready
        End Get

    End Property


    Public Shadows Property Reserved() As Boolean

        Get
            Return _Reserved
        End Get

        Set(ByVal Value As Boolean)
            _Reserved = Value
        End Set

    End Property

    Public Property roLineNumber() As RenderObject
        Get
            Return _roLineNumber
        End Get
        Set(ByVal value As RenderObject)
            _roLineNumber = value
        End Set
    End Property


    <System.ComponentModel.Description("Returns or sets the color used to print text.")> _
    Public Overloads Property TextColor() As Color

        Get
            Return Style.TextColor
        End Get

        Set(ByVal Value As Color)
            Style.TextColor = Value
        End Set

    End Property

#Region " Methods "

    ''' <summary>
    ''' Loads the file with Image.FromFile, so a missing or unreadable file raises to the caller; an
    ''' existing key is left alone and the file is not read.
    ''' </summary>
    Public Sub AddImage(ByVal key As String, ByVal filename As String)
        ' add an entry to dictionary
        If Dictionary.IndexOfName(key) < 0 Then
            Dictionary.Add(New DictionaryImage(key, System.Drawing.Image.FromFile(filename)))
        End If
    End Sub

    ''' <summary>
    ''' First image added under a key wins; later calls with the same key are ignored.
    ''' </summary>
    Public Sub AddImage(ByVal key As String, ByVal image As Drawing.Image)
        ' add an entry to dictionary
        If Dictionary.IndexOfName(key) < 0 Then
            Dictionary.Add(New DictionaryImage(key, image))
        End If

    End Sub

    ''' <summary>
    ''' Builds one child style from a font item and registers it in both caches; any error is passed
    ''' to ShowException and the style may be left half-registered.
    ''' </summary>
    Public Sub AddStyle(ByVal objFontItem As clsFontItem, ByVal ColorMode As Boolean)

        Dim cStyle As C1.C1Preview.Style
        Dim sSource As String = ""
        Dim strStyle As String

        Try
            cStyle = Style.Children.Add()
            With cStyle
                .FontName = objFontItem.Name
                .FontSize = objFontItem.Size
                .FontItalic = objFontItem.Italic
                .FontBold = objFontItem.Bold
                .FontUnderline = objFontItem.Underline
                ' The literal "Transparent" bypasses TranslateColor; any other background string
                ' goes through it.
                If objFontItem.Background = "Transparent" Then
                    .BackColor = Color.Transparent
                Else
                    .BackColor = TranslateColor(objFontItem.Background)
                End If
                .TextColor = TranslateColor(objFontItem.Foreground)
                ' White and transparent backgrounds are treated alike, so a white item stores
                ' "TRANSPARENT" in its key.
                If .BackColor = Color.White Then .BackColor = Color.Transparent
                ' Monochrome output forces black text on no background, whatever the item's
                ' colours.
                If ColorMode = False Then
                    .TextColor = Color.Black
                    .BackColor = Color.Transparent
                End If

                ' Replacing rather than adding keeps one style per FontFor, the latest one.
                If _fontStyles.Contains(objFontItem.FontFor) Then _fontStyles.Remove(objFontItem.FontFor)
                _fontStyles.Add(cStyle, objFontItem.FontFor)

                ' Example: Courier New, 10, black on white, not bold gives "COURIER NEW, 10,
                ' BLACK, TRANSPARENT, FALSE"; italic and underline are not part of the key.
                strStyle = String.Format("{0}, {1}, {2}, {3}, {4}", .FontName, .FontSize, .TextColor.Name, .BackColor.Name, .FontBold).ToUpper(_englishCulture)

                ' A later style with the same key still exists in Style.Children and _fontStyles
                ' but is not reachable through this collection.
                If Not _StyleCollection.Contains(strStyle) Then
                    _StyleCollection.Add(cStyle, strStyle)
                End If
            End With

        Catch ex As System.Exception
            ShowException(ex, sSource)
        End Try

    End Sub

    ''' <summary>
    ''' Used for the page footer: a text of "Left|Middle|Right" fills three cells aligned left,
    ''' centre and right; any other number of parts returns an empty 1x3 table.
    ''' </summary>
    Private Function GetHeaderFont(ByVal Text As String, ByVal Style As C1.C1Preview.Style) As C1.C1Preview.RenderTable

        Dim strText() As String
        Dim objTable As New C1.C1Preview.RenderTable(1, 3)

        strText = Text.Split("|")
        If strText.Length = 3 Then
            objTable.Cells(0, 0).Text = strText(0)
            objTable.Cells(0, 1).Text = strText(1)
            objTable.Cells(0, 2).Text = strText(2)
            objTable.Cells(0, 0).Style.TextAlignHorz = AlignHorzEnum.Left
            objTable.Cells(0, 1).Style.TextAlignHorz = AlignHorzEnum.Center
            objTable.Cells(0, 2).Style.TextAlignHorz = AlignHorzEnum.Right

            'Set up the table
            objTable.Style.Parent = Style
            ' The table takes its font and colours from the passed style, which
            ' SetPageHeaderFooter gets from getStyle.
            objTable.Style.AmbientParent = Style

            ' The test is on the whole text, so "||" is not blank and still gets the grey top
            ' rule.
            If Text.Trim = vbNullString Then
            Else
                objTable.Style.Borders.Top = (New C1.C1Preview.LineDef(New Unit(1), Color.DarkGray))
                objTable.Style.Spacing.Top = New Unit(0.05)
            End If

        End If

        GetHeaderFont = objTable

    End Function

    ''' <summary>
    ''' Used for the page header: the same three-part "|" split as GetHeaderFont, with the grey rule
    ''' drawn below instead of above and no blank-text check.
    ''' </summary>
    Private Function GetLineNumerFont(ByVal Text As String, ByVal Style As C1.C1Preview.Style) As C1.C1Preview.RenderTable

        Dim strText() As String
        Dim objTable As New C1.C1Preview.RenderTable(1, 3)

        objTable = New C1.C1Preview.RenderTable(1, 2)
        strText = Text.Split("|")
        If strText.Length = 3 Then
            objTable.Cells(0, 0).Text = strText(0)
            objTable.Cells(0, 1).Text = strText(1)
            objTable.Cells(0, 2).Text = strText(2)

            objTable.Cells(0, 0).Style.TextAlignHorz = AlignHorzEnum.Left
            objTable.Cells(0, 1).Style.TextAlignHorz = AlignHorzEnum.Center
            objTable.Cells(0, 2).Style.TextAlignHorz = AlignHorzEnum.Right

            'Set up the table
            objTable.Style.Parent = Style
            objTable.Style.AmbientParent = Style
            objTable.Style.Borders.Bottom = (New C1.C1Preview.LineDef(New Unit(1), Color.DarkGray))
            objTable.Style.Spacing.Bottom = New Unit(0.05)

        End If

        GetLineNumerFont = objTable

    End Function

    ''' <summary>
    ''' Matches on text colour, back colour and bold only, ignoring font name and size, and returns
    ''' Nothing with no message when nothing matches.
    ''' </summary>
    Public Function getStyle(ByVal Foreground As String, _
                             ByVal Background As String, _
                             ByVal Bold As Boolean, _
                             ByVal ColorMode As Boolean) As C1.C1Preview.Style

        Dim sSource As String = ""
        Dim strStyle As String
        Dim objStyle As C1.C1Preview.Style = Nothing

        Try

            ' Monochrome requests look for black on transparent, matching how AddStyle and
            ' SetStyles store such styles.
            If Not ColorMode Then
                Foreground = Color.Black.Name
                Background = Color.Transparent.Name
            End If

            ' An empty background is read as transparent.
            If Background = "" Then
                Background = "Transparent"
            End If

            ' The colours are named as AddStyle and SetStyles store them, where a White background
            ' counts as Transparent.
            Dim backColor As Color = TranslateColor(Background)
            If backColor = Color.White Then backColor = Color.Transparent
            ' Bold formats as "TRUE" or "FALSE", e.g. red on white bold gives "RED, TRANSPARENT,
            ' TRUE".
            strStyle = String.Format("{0}, {1}, {2}", TranslateColor(Foreground).Name, backColor.Name, Bold).ToUpper(_englishCulture)
            strStyle = strStyle.Replace("#", "ZDATA")

            sSource = String.Format("Style Parms: {0}", strStyle)

            ' The stored keys also hold the font name and size, so the first style whose colours
            ' and weight match is taken.
            For Each candidate As C1.C1Preview.Style In _StyleCollection
                If String.Format("{0}, {1}, {2}", candidate.TextColor.Name, candidate.BackColor.Name, candidate.FontBold).ToUpper(_englishCulture) = strStyle Then
                    objStyle = candidate
                    Exit For
                End If
            Next

        Catch ex As System.Exception
            ShowException(ex, sSource)
        End Try

        Return objStyle
    End Function

    ''' <summary>
    ''' Looks a font item up by its full five-part key and creates the style through AddStyle when
    ''' it is absent.
    ''' </summary>
    Public Function getStyle(ByVal objFontItem As clsFontItem, _
                             ByVal ColorMode As Boolean) As C1.C1Preview.Style

        Dim sSource As String = ""
        Dim strStyle As String
        Dim objStyle As C1.C1Preview.Style = Nothing

        Try

            ' This changes the caller's font item, not a copy, so its colours stay black and
            ' transparent afterwards.
            If Not ColorMode Then
                objFontItem.Foreground = Color.Black.Name
                objFontItem.Background = Color.Transparent.Name
            End If

            ' The colours are named as AddStyle stores them, where a White background counts as
            ' Transparent, so an item with a hex or White colour finds the style it added.
            Dim backColor As Color = TranslateColor(objFontItem.Background)
            If backColor = Color.White Then backColor = Color.Transparent
            ' Builds the key the same way AddStyle does, so an item that was added produces the
            ' same string here.
            strStyle = String.Format("{0}, {1}, {2}, {3}, {4}", objFontItem.Name, objFontItem.Size, TranslateColor(objFontItem.Foreground).Name, backColor.Name, objFontItem.Bold).ToUpper(_englishCulture)
            strStyle = strStyle.Replace("#", "ZDATA")

            sSource = String.Format("Font Item Parms: {0}", strStyle)

            If _StyleCollection.Contains(strStyle) Then
                objStyle = _StyleCollection.Item(strStyle)

            Else
                ' If the key AddStyle stores still differs from strStyle, Item raises,
                ' ShowException reports it and Nothing is returned.
                AddStyle(objFontItem, ColorMode)
                objStyle = _StyleCollection.Item(strStyle)

            End If

        Catch ex As System.Exception
            ShowException(ex, sSource)
        End Try

        Return objStyle
    End Function


    ' Get current font or style from document
    Public Function getStyle(ByVal StyleId As enFonts) As C1.C1Preview.Style

        Dim sSource As String = ""
        Dim strKey As String
        Dim objStyle As C1.C1Preview.Style = Nothing

        Try

            ' Enum names become keys, e.g. TOKEN_Page_Header becomes "TOKEN_PAGE_HEADER", the form
            ' SetStyles stores.
            strKey = System.Enum.GetName(GetType(enFonts), StyleId).ToUpper(_englishCulture)

            ' Collection.Item raises on a missing key; the empty Catch turns that into Nothing so
            ' the fallback below can run.
            Try
                objStyle = _fontStyles.Item(strKey)
            Catch
            End Try

            If objStyle Is Nothing Then     ' Couldn't find objStyle for StyleId
                Select Case strKey
                    ' Only these two tokens have a fallback; a missing page header or footer
                    ' raises here and goes to ShowException.
                    Case enFonts.TOKEN_Code_Header.ToString.ToUpper
                        strKey = enFonts.TOKEN_Page_Header.ToString.ToUpper
                        objStyle = _fontStyles.Item(strKey)

                    Case enFonts.TOKEN_Code_Footer.ToString.ToUpper
                        strKey = enFonts.TOKEN_Page_Footer.ToString.ToUpper
                        objStyle = _fontStyles.Item(strKey)

                End Select
            End If
        Catch ex As System.Exception
            ShowException(ex, sSource)
        End Try


        ' The user sees a message box and the caller still receives Nothing.
        If objStyle Is Nothing Then
            MsgBox(String.Format("Did not find style for '{0}'", StyleId), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)

        End If

        Return objStyle

    End Function

    <System.ComponentModel.Description("Get the list of installed printers.")> _
    Public Overloads Function InstalledPrinters() As Collection
        Dim colReturn As New Collection : Dim x As Integer : Dim strPrinter As String

        'Fill a list box with the printer names.
        For x = 0 To Printing.PrinterSettings.InstalledPrinters.Count - 1
            strPrinter = Printing.PrinterSettings.InstalledPrinters.Item(x)
            colReturn.Add(strPrinter, strPrinter)
        Next

        Return colReturn

    End Function


    <System.ComponentModel.Description("Get the list of papersizes supported by the installed current printer.")> _
    Public Overloads Function PaperSizes(ByVal PrinterName As String) As Collection

        Dim colReturn As New Collection
        'NOTE: This creates a printer with the default printer settings
        Dim doc As New PrintDocument()
        Dim objPrinter As New PrinterSettings   ' add specified printer name

        objPrinter.PrinterName = PrinterName
        If objPrinter.IsValid Then
            Dim size As PaperSize
            For Each size In objPrinter.PaperSizes
                ' Sizes whose Kind is not a named PaperKind value, such as custom sizes, are left
                ' out.
                If System.Enum.IsDefined(size.Kind.GetType(), size.Kind) Then
                    ' Keeps the first size for each RawKind, so repeated sizes from the driver
                    ' appear once.
                    If colReturn.Contains(size.RawKind) = False Then
                        colReturn.Add(size, size.RawKind.ToString)
                    End If
                End If
            Next

        End If

        doc.Dispose()
        objPrinter = Nothing

        Return colReturn

    End Function

    ''' <summary>
    ''' Sets header and footer on the current PageLayout; the styles must already be loaded or
    ''' getStyle shows a message and returns Nothing.
    ''' </summary>
    Public Sub SetPageHeaderFooter(ByVal HeaderText As String, _
                                   ByVal FooterText As String, _
                                   ByVal Columns As Integer, _
                                   ByVal ForceLandscape As Boolean, _
                                   ByVal StartNewPage As Boolean)

        PageLayout.PageHeader = GetLineNumerFont(HeaderText, getStyle(enFonts.TOKEN_Page_Header))
        PageLayout.PageFooter = GetHeaderFont(FooterText, getStyle(enFonts.TOKEN_Page_Footer))
        ' Adds Columns column definitions on top of any already there; zero or a negative count
        ' adds none.
        For i As Integer = 1 To Columns
            PageLayout.Columns.Add()
        Next

        ' Set report to landscape
        If ForceLandscape Then
            PageLayout.PageSettings.Landscape = True
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds every style from the current font items, clearing both caches and the root style's
    ''' children first so no stale style survives.
    ''' </summary>
    Public Sub SetStyles(ByVal objFonts As clsFonts)

        Dim objFontItem As clsFontItem
        Dim LineNumberFont As clsFontItem
        Dim objFontInstance As C1.C1Preview.Style
        Dim enumerator As IDictionaryEnumerator = Nothing
        Dim objFontItems As clsFontItems = Nothing

        Dim sSource As String = ""
        Dim strStyle As String

        ' These run outside the Try, so a font set without current items raises to the caller
        ' instead of going to ShowException.
        objFontItems = objFonts.CurrentFontItems
        enumerator = objFontItems.Keys.GetEnumerator

        Try

            _fontStyles.Clear()
            _StyleCollection.Clear()

            ' Clears the C1Report Style Collection  - Must clear both the report object and the document object
            Style.Children.Clear()

            ' The source-code font's foreground becomes the text colour for marker colours in
            ' printer mode below.
            LineNumberFont = objFontItems(System.Enum.GetName(GetType(enFonts), enFonts.TOKEN_Source_Code).ToUpper(_englishCulture))

            While enumerator.MoveNext

                objFontItem = objFontItems(CStr(enumerator.Key))

                objFontInstance = Style.Children.Add()

                With objFontInstance
                    .FontName = objFontItem.Name
                    .FontSize = objFontItem.Size
                    .FontItalic = objFontItem.Italic
                    .FontBold = objFontItem.Bold
                    .FontUnderline = objFontItem.Underline
                    If objFontItem.Background = "Transparent" Then
                        .BackColor = Color.Transparent
                    Else
                        .BackColor = TranslateColor(objFontItem.Background)
                    End If

                    ' In printer mode marker backgrounds become white, which the next check turns
                    ' into transparent, so markers print with no fill.
                    Select Case objFonts.ColorUsing
                        Case enColorUsing.PRINTER_FONTS_AND_COLORS
                            If (objFontItem.Background = enFontsColors.COLOR_MARKER_ADDED.ToString) Or _
                               (objFontItem.Background = enFontsColors.COLOR_MARKER_CHANGED.ToString) Or _
                               (objFontItem.Background = enFontsColors.COLOR_MARKER_DELETED.ToString) Or _
                               (objFontItem.Background = enFontsColors.COLOR_MARKER_HIGHLIGHTED.ToString) Or _
                               (objFontItem.Background = enFontsColors.COLOR_MARKER_SEARCHTEXTFOUND.ToString) Then
                                .BackColor = Color.White
                            End If
                        Case enColorUsing.TEXT_EDITOR_FONTS_AND_COLORS
                            'no-op
                    End Select

                    If .BackColor = Color.White Then
                        .BackColor = Color.Transparent
                    End If


                    .TextColor = TranslateColor(objFontItem.Foreground)

                    ' In printer mode a marker foreground is replaced by the source-code text
                    ' colour; in editor mode the marker colour is kept.
                    Select Case objFonts.ColorUsing
                        Case enColorUsing.PRINTER_FONTS_AND_COLORS
                            If (objFontItem.Foreground = enFontsColors.COLOR_MARKER_ADDED.ToString) Or _
                                (objFontItem.Foreground = enFontsColors.COLOR_MARKER_CHANGED.ToString) Or _
                                (objFontItem.Foreground = enFontsColors.COLOR_MARKER_DELETED.ToString) Or _
                                (objFontItem.Foreground = enFontsColors.COLOR_MARKER_HIGHLIGHTED.ToString) Or _
                                (objFontItem.Foreground = enFontsColors.COLOR_MARKER_SEARCHTEXTFOUND.ToString) Then
                                .TextColor = TranslateColor(LineNumberFont.Foreground)
                            End If
                        Case enColorUsing.TEXT_EDITOR_FONTS_AND_COLORS
                            'no-op
                    End Select

                    ' Monochrome overrides every colour choice above.
                    If objFonts.ColorMode = False Then
                        .TextColor = Color.Black
                        .BackColor = Color.Transparent
                    End If

                End With

                ' Keys come from the font items' dictionary, so each key is added once per
                ' rebuild.
                _fontStyles.Add(objFontInstance, CStr(enumerator.Key))

                strStyle = String.Format("{0}, {1}, {2}, {3}, {4}", objFontInstance.FontName, objFontInstance.FontSize, objFontInstance.TextColor.Name, objFontInstance.BackColor.Name, objFontInstance.FontBold).ToUpper(_englishCulture)

                ' Two items with the same font, size, colours and bold share one entry here, the
                ' first one enumerated.
                If Not _StyleCollection.Contains(strStyle) Then
                    _StyleCollection.Add(objFontInstance, strStyle)
                End If

            End While

        Catch ex As System.Exception
            ShowException(ex, sSource)
        End Try

    End Sub

    ''' <summary>
    ''' Tries, in order, a number as a Win32 colour (255 gives red), a name accepted by IsAlpha
    ''' through Color.FromName, then a "#"-prefixed HTML colour such as "#FF0000"; anything else
    ''' becomes WhiteSmoke.
    ''' </summary>
    Function TranslateColor(ByVal Value As String) As Color

        'Value can be HTML Color, System Color Name, System Color value, etc
        Dim objColor As Color
        Dim strColor As String = Value.Trim()

        If IsNumeric(Value) Then
            objColor = ColorTranslator.FromWin32(CType(strColor, Integer))
        Else
            If IsAlpha(Value) Then
                objColor = Color.FromName(strColor)
            Else
                If Value.StartsWith("#") Then
                    objColor = ColorTranslator.FromHtml(strColor)   'Translate an HTML color value  ex: "#FFFFFF"
                Else
                    ' WhiteSmoke is not White, so a failed translation is not turned into
                    ' transparent by the White checks elsewhere.
                    objColor = Color.WhiteSmoke     'Couldn't translate - give WhiteSmoke
                End If
            End If
        End If

        Return objColor

    End Function

#End Region

End Class
End Namespace
