' Builds a C1PrintDocument with a fixed default page setup, printer and paper-size queries, and a
' set of text styles built from a clsFonts collection. Both constructors set the default page
' layout to landscape Letter, monochrome, with 2 cm margins and twip units. The overload that
' takes a clsFonts then calls LoadStyles, which turns each font entry into a child of the root
' Style and stores it in styleList under the same key, using TranslateColor to parse the colour
' strings. The page properties read and write PageLayout.PageSettings directly. InstalledPrinters,
' Printers and PaperSizes query System.Drawing.Printing again on every call and return new VB
' Collections keyed for lookup.
Option Explicit On
Option Infer Off
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports C1.C1Preview

Namespace S1PrintPreviewControl
Public Class S1PrintDocument
    Inherits C1.C1Preview.C1PrintDocument


    ''' <summary>
    ''' Style identifiers with explicit values that are neither contiguous nor in ascending order,
    ''' written in a mix of hex and decimal. For example, TOKEN_SQL_OPERATOR = 100 sits between
    ''' &amp;H63 (99) and &amp;H65 (101). Any new member needs a value that does not collide with an
    ''' existing one.
    ''' </summary>
    Public Enum enSTYLES

        TOKEN_C_C___USER_KEYWORDS = &H17
        TOKEN_COLLAPSIBLE_TEXT = &H1D
        TOKEN_COMMENT = &H1F
        TOKEN_CSS_COMMENT = &H24
        TOKEN_CSS_KEYWORD = &H25
        TOKEN_CSS_PROPERTY_NAME = &H26
        TOKEN_CSS_PROPERTY_VALUE = &H27
        TOKEN_CSS_SELECTOR = &H28
        TOKEN_CSS_STRING_VALUE = &H29
        TOKEN_HTML_ATTRIBUTE = &H3A
        TOKEN_HTML_ATTRIBUTE_VALUE = &H3B
        TOKEN_HTML_COMMENT = &H3C
        TOKEN_HTML_ELEMENT_NAME = &H3D
        TOKEN_HTML_ENTITY = &H3E
        TOKEN_HTML_OPERATOR = &H3F
        TOKEN_HTML_SERVER_SIDE_SCRIPT = &H40
        TOKEN_HTML_TAG_DELIMITER = &H41
        TOKEN_IDENTIFIER = &H42
        TOKEN_KEYWORD = &H43
        TOKEN_LINE_NUMBER = 5
        TOKEN_LITERAL = &H44
        TOKEN_NUMBER = &H49
        TOKEN_OPERATOR = &H4A
        TOKEN_OUTLINES = &HC8
        TOKEN_PAGE_HEADER = &HC9
        TOKEN_PLAIN_TEXT = 1
        TOKEN_PREPROCESSOR_KEYWORD = &H4E
        TOKEN_PROJECT_INFORMATION = &HCA
        TOKEN_READ_ONLY_REGION = &H4F
        TOKEN_SCRIPT_COMMENT = &H5B
        TOKEN_SCRIPT_FUNCTION_BLOCK_START = &H5C
        TOKEN_SCRIPT_IDENTIFIER = &H5D
        TOKEN_SCRIPT_KEYWORD = &H5E
        TOKEN_SCRIPT_NUMBER = &H5F
        TOKEN_SCRIPT_OPERATOR = &H60
        TOKEN_SCRIPT_STRING = &H61
        TOKEN_SMART_TAG = &H62
        TOKEN_SQL_DML_MARKER = &H63
        TOKEN_SQL_OPERATOR = 100
        TOKEN_SQL_STORED_PROCEDURE = &H65
        TOKEN_SQL_STRING = &H66
        TOKEN_SQL_SYSTEM_FUNCTION = &H67
        TOKEN_SQL_SYSTEM_TABLE = &H68
        TOKEN_SQLCMD_COMMAND = &H69
        TOKEN_STRING = &H6B
        TOKEN_STRING_C____VERBATIM_ = &H6C
        TOKEN_TABLE_OF_CONTENTS = &HCB
        TOKEN_TEXT = &H72
        TOKEN_USER_TYPES = &H83
        TOKEN_USER_TYPES_DELEGATES_ = 132
        TOKEN_USER_TYPES_ENUMS_ = 133
        TOKEN_USER_TYPES_INTERFACES_ = 134
        TOKEN_USER_TYPES_TYPE_PARAMETERS_ = 135
        TOKEN_USER_TYPES_VALUE_TYPES_ = 136
        TOKEN_VB_LINE_SEPARATOR = &H8A
        TOKEN_VBEXCLUDEDCODECLASSIFICATIONFORMAT = &H89
        TOKEN_VBUSERTYPECLASSIFICATIONFORMAT = &H8B
        TOKEN_VISIBLE_WHITESPACE = 6
        TOKEN_VISUAL_BASIC_READ_ONLY_MARKER = &H99
        TOKEN_XAML_ATTRIBUTE = &H9C
        TOKEN_XAML_ATTRIBUTE_QUOTES = 157
        TOKEN_XAML_ATTRIBUTE_VALUE = &H9E
        TOKEN_XAML_CDATA_SECTION = &H9F
        TOKEN_XAML_COMMENT = &HA0
        TOKEN_XAML_DELIMITER = &HA1
        TOKEN_XAML_KEYWORD = &HA2
        TOKEN_XAML_MARKUP_EXTENSION_CLASS = &HA3
        TOKEN_XAML_MARKUP_EXTENSION_PARAMETER_NAME = &HA4
        TOKEN_XAML_MARKUP_EXTENSION_PARAMETER_VALUE = &HA5
        TOKEN_XAML_NAME = 166
        TOKEN_XAML_PROCESSING_INSTRUCTION = &HA7
        TOKEN_XAML_TEXT = &HA8
        TOKEN_XML_ATTRIBUTE = &HA9
        TOKEN_XML_ATTRIBUTE_QUOTES = &HAA
        TOKEN_XML_ATTRIBUTE_VALUE = &HAB
        TOKEN_XML_CDATA_SECTION = &HAC
        TOKEN_XML_COMMENT = &HAD
        TOKEN_XML_DELIMITER = &HAE
        TOKEN_XML_DOC_ATTRIBUTE = &HAF
        TOKEN_XML_DOC_COMMENT = &HB0
        TOKEN_XML_DOC_TAG = &HB1
        TOKEN_XML_KEYWORD = &HB2
        TOKEN_XML_NAME = &HB3
        TOKEN_XML_PROCESSING_INSTRUCTION = &HB4
        TOKEN_XML_TEXT = &HB5
        TOKEN_XMLATTRIBUTENAMECLASSIFICATIONFORMAT = &H8D
        TOKEN_XMLATTRIBUTEQUOTESCLASSIFICATIONFORMAT = &H8E
        TOKEN_XMLATTRIBUTEVALUECLASSIFICATIONFORMAT = &H8F
        TOKEN_XMLCDATASECTIONCLASSIFICATIONFORMAT = 144
        TOKEN_XMLCOMMENTCLASSIFICATIONFORMAT = &H92
        TOKEN_XMLDELIMITERCLASSIFICATIONFORMAT = &H93
        TOKEN_XMLDOCATTRIBUTECLASSIFICATIONFORMAT = &H8C
        TOKEN_XMLDOCTAGCLASSIFICATIONFORMAT = &H94
        TOKEN_XMLEMBEDDEDEXPRESSIONCLASSIFICATIONFORMAT = &H95
        TOKEN_XMLNAMECLASSIFICATIONFORMAT = &H96
        TOKEN_XMLPROCESSINGINSTRUCTIONCLASSIFICATIONFORMAT = &H97
        TOKEN_XMLTEXTCLASSIFICATIONFORMAT = &H98
        TOKEN_XSLT_KEYWORD = &HB6
        TOKEN_MAIN_HEADER = &HBE
        TOKEN_SUB_HEADER = &HBF
        TOKEN_COLUMN_HEADER = &HC0
    End Enum
    ''' <summary>
    ''' Rebuilds all document styles from Fonts. There is one child Style per key, and colours are
    ''' resolved in a fixed order: background, then foreground, then white forced to transparent,
    ''' then the monochrome override. Because the method clears everything first, it can be called
    ''' again to reload styles.
    ''' </summary>
    Public Sub LoadStyles(Fonts As clsFonts)

        Dim EnumFonts As IDictionaryEnumerator = Fonts.Keys.GetEnumerator
        ' Starting from a known name means an error raised before the first key is read still
        ' reports a meaningful key.
        Dim enFont As enFONTS = enFONTS.TOKEN_C_C___USER_KEYWORDS
        ' The key of the entry being built, named in the error report.
        Dim fontKey As String = enFont.ToString
        Dim tmpFont As clsFont
        Dim fontStyle As C1.C1Preview.Style

        Try
            ' Clear the font and style collections
            styleList.Clear()
            ' Clearing both collections together keeps styleList and the root Style's children in
            ' step. It also stops a second call from hitting duplicate keys in styleList.
            Me.Style.Children.Clear()

            While EnumFonts.MoveNext
                fontKey = CStr(EnumFonts.Key)
                tmpFont = Fonts.Item(EnumFonts.Key)
                fontStyle = Me.Style.Children.Add()
                With fontStyle
                    ' Font Properties
                    .FontName = tmpFont.Name
                    .FontSize = tmpFont.Size
                    .FontItalic = tmpFont.Italic
                    .FontBold = tmpFont.Bold
                    .FontUnderline = tmpFont.Underline
                    ' Only a background that exactly equals Color.Transparent's name skips
                    ' TranslateColor. Any other text goes through parsing, which may fall back to
                    ' WhiteSmoke.
                    If tmpFont.Background = Color.Transparent.Name Then
                        .BackColor = Color.Transparent
                    Else
                        ' alter back color
                        .BackColor = TranslateColor(tmpFont.Background)
                    End If
                    .TextColor = TranslateColor(tmpFont.Foreground)
                    ' This check runs after both background branches, so a white background from
                    ' either path ends up transparent. A font with Background "White" prints with
                    ' no fill.
                    If .BackColor = Color.White Then
                        .BackColor = Color.Transparent
                    End If
                    ' This comes last so that monochrome output overrides every colour set above.
                    ' For example, Foreground "#0000FF" gives blue text when Fonts.ColorMode is
                    ' True, but black text when it is False. The check reads the font set's own
                    ' ColorMode, not this document's ColorMode property.
                    If Fonts.ColorMode = False Then
                        ' change text color to black for black and white mode
                        .TextColor = Color.Black
                        .BackColor = Color.Transparent
                    End If
                End With
                Console.WriteLine(String.Format("Style({0}): {1}", EnumFonts.Key, fontStyle.ToString))
                ' Keyed by the same font key, so callers can fetch the style for a given key. A
                ' key already in styleList makes Collection.Add throw, which lands in the Catch
                ' block.
                styleList.Add(fontStyle, EnumFonts.Key)
            End While

        Catch ex As Exception
            ' fontKey holds the key that was being processed when the exception occurred. Styles
            ' added before the failure stay in both collections, and the remaining keys are not
            ' loaded.
            Call ShowError(ex, fontKey)

        End Try


    End Sub

    ''' <summary>
    ''' Friend VB Collection of the styles created by LoadStyles, keyed by font key. Its contents
    ''' are replaced on each LoadStyles call.
    ''' </summary>
    Friend styleList As New Collection

    <Description("Get the list of installed printers.")> Public Function InstalledPrinters() As Collection

        ' Add printer objects
        Dim Result As New Collection
        ' Each printer name serves as both item and key, so the returned Collection can be indexed
        ' by printer name.
        For itemCount As Integer = 0 To PrinterSettings.InstalledPrinters.Count - 1
            Result.Add(PrinterSettings.InstalledPrinters(itemCount), PrinterSettings.InstalledPrinters(itemCount))
        Next
        Return Result

    End Function

    ''' <summary>
    ''' Returns one PaperSize per distinct RawKind that the named printer reports. The result is
    ''' empty when PrinterSettings rejects the name as invalid.
    ''' </summary>
    <Description("Get the list of papersizes supported by the installed current printer.")> Public Function PaperSizes(ByVal PrinterName As String) As Collection

        Dim sizeItem As PaperSize
        Dim itr As IEnumerator

        Dim Result As New Collection
        Dim PrintDoc As New Printing.PrintDocument
        Dim PSize As New System.Drawing.Printing.PrinterSettings
        PSize.PrinterName() = PrinterName

        If PSize.IsValid Then
            Try
                itr = PSize.PaperSizes.GetEnumerator()
                Do While itr.MoveNext
                    sizeItem = itr.Current
                    ' Only sizes whose Kind is a defined PaperKind value are kept.
                    If [Enum].IsDefined(sizeItem.Kind.GetType, sizeItem.Kind) Then
                        ' The key is RawKind in hex, so repeated raw kinds are dropped and only
                        ' the first one reported is kept. For example, RawKind 26 gives key "1A".
                        If Not Result.Contains(Hex(sizeItem.RawKind)) Then
                            Result.Add(sizeItem, Hex(sizeItem.RawKind))
                        End If
                    End If
                Loop
            Finally
                ' The enumerator is disposed only if it implements IDisposable.
                If TypeOf itr Is IDisposable Then
                    DirectCast(itr, IDisposable).Dispose()
                End If
            End Try
        End If

        PrintDoc.Dispose()
        PSize = Nothing
        Return Result
    End Function


#Region " Utilities "
    ''' <summary>
    ''' Parses a colour string in a fixed order: numeric text is read as a Win32 colour, so 255
    ''' gives red; text accepted by IsAlpha is looked up by colour name; text starting with "#" is
    ''' parsed as HTML, so "#FF0000" gives red; anything else gives WhiteSmoke.
    ''' </summary>
    Public Function TranslateColor(ByVal Value As String) As System.Drawing.Color

        Dim result As New Color
        Dim trimmed As String = Trim(Value)

        If IsNumeric(Value) Then
            result = ColorTranslator.FromWin32(CInt(trimmed))
        ElseIf IsAlpha(Value) Then
            result = System.Drawing.Color.FromName(trimmed)
        Else
            ' Unlike the other branches, this test uses the untrimmed Value. Text with a leading
            ' space before "#" therefore goes to the WhiteSmoke branch.
            If Value.StartsWith("#") Then
                result = ColorTranslator.FromHtml(trimmed)
            Else
                result = Color.WhiteSmoke
            End If
        End If
        Return result

    End Function

#End Region
    ''' <summary>
    ''' Maps directly to PageSettings.Color. This is separate from clsFonts.ColorMode, which
    ''' LoadStyles uses to pick black text.
    ''' </summary>
    <Description("Returns or sets the color mode on color printers.")> Public Property ColorMode() As Boolean
        Get
            Return Me.PageLayout.PageSettings.Color
        End Get
        Set(ByVal Value As Boolean)
            Me.PageLayout.PageSettings.Color = Value
        End Set
    End Property

    <Description("Returns or sets the paper orientation."), DefaultValue(False), Browsable(False)> Public Shadows Property Landscape() As Boolean
        Get
            Return Me.PageLayout.PageSettings.Landscape
        End Get
        Set(ByVal value As Boolean)
            Me.PageLayout.PageSettings.Landscape = value
        End Set
    End Property


    ''' <summary>
    ''' Each margin value is a Unit that carries its own unit type, such as New Unit(2,
    ''' UnitTypeEnum.Cm) in the constructors. The value is passed straight through to PageSettings.
    ''' </summary>
    <Description("Returns or sets the Bottom margin, in twips.")> Public Property MarginBottom() As Unit
        Get
            Return Me.PageLayout.PageSettings.BottomMargin
        End Get
        Set(ByVal value As Unit)
            Me.PageLayout.PageSettings.BottomMargin = CType(value, Unit)
        End Set
    End Property


    <Description("Returns or sets the left margin, in twips.")> Public Shadows Property MarginLeft() As Unit
        Get
            Return Me.PageLayout.PageSettings.LeftMargin
        End Get
        Set(ByVal value As Unit)
            Me.PageLayout.PageSettings.LeftMargin = CType(value, Unit)
        End Set
    End Property


    <Description("Returns or sets the right margin, in twips.")> Public Property MarginRight() As Unit
        Get
            Return Me.PageLayout.PageSettings.RightMargin
        End Get
        Set(ByVal value As Unit)
            Me.PageLayout.PageSettings.RightMargin = CType(value, Unit)
        End Set
    End Property


    <Description("Returns or sets the Top margin, in twips.")> Public Shadows Property MarginTop() As Unit
        Get
            Return Me.PageLayout.PageSettings.TopMargin
        End Get
        Set(ByVal value As Unit)
            Me.PageLayout.PageSettings.TopMargin = CType(value, Unit)
        End Set
    End Property


    <Description("Returns whether a given page size is available on the current printer.")> Public Property PaperKind() As PaperKind
        Get
            Return Me.PageLayout.PageSettings.PaperKind
        End Get
        Set(ByVal value As PaperKind)
            Me.PageLayout.PageSettings.PaperKind = value
        End Set
    End Property


    Private m_Printer As String

    ''' <summary>
    ''' Only stores the name. Nothing in this class applies it to PageSettings or passes it to
    ''' PaperSizes.
    ''' </summary>
    <Description("Get/set the name of the current printer.")> Public Property Printer() As String
        Get
            Return (m_Printer)
        End Get
        Set(ByVal Value As String)
            m_Printer = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds the same name-keyed Collection as InstalledPrinters, freshly on each read.
    ''' </summary>
    <Description("Returns a list of installed printers.")> Public ReadOnly Property Printers() As Collection
        Get

            ' Add printer objects
            Dim itemCount As Integer

            Dim Result As New Collection
            For itemCount = 0 To PrinterSettings.InstalledPrinters.Count - 1
                Result.Add(PrinterSettings.InstalledPrinters(itemCount), PrinterSettings.InstalledPrinters(itemCount))
            Next
            Return Result
        End Get
    End Property

    <Description("Returns true if c1Printer is ready for use.")> Public ReadOnly Property Ready() As Boolean
        Get
            ' True only while the base document reports no busy state of any kind.
            Return (Me.BusyState = BusyStateEnum.None)
        End Get
    End Property

    Dim _reserved As Boolean
    Public Property Reserved() As Boolean
        Get
            Return _reserved
        End Get
        Set(value As Boolean)
            _reserved = value
        End Set
    End Property


    <Description("Returns or sets the color used to print text.")> Public Property TextColor() As Color
        Get
            Return Me.Style.TextColor
        End Get
        Set(ByVal value As Color)
            Me.Style.TextColor = value
        End Set
    End Property

    ''' <summary>
    ''' The first image stored under a key wins; later calls with the same key are ignored. The file
    ''' is opened only when the key is not yet in the Dictionary.
    ''' </summary>
    Sub AddImage(ByVal key As String, ByVal filename As String)
        If Dictionary.IndexOf(key) < 0 Then

            Dictionary.Add(New DictionaryImage(key, Image.FromFile(filename)))
        End If
    End Sub

    Sub AddImage(ByVal key As String, ByVal image As Image)
        If Dictionary.IndexOf(key) < 0 Then

            Dictionary.Add(New DictionaryImage(key, image))
        End If
    End Sub

    ''' <summary>
    ''' Auto-property holding a RenderObject; nothing in this class sets or reads it.
    ''' </summary>
    Public Property roLineNumber As C1.C1Preview.RenderObject


    ''' <summary>
    ''' The settings below go to the default page layout. Any layout created later starts from
    ''' landscape Letter, monochrome, with 2 cm on every side.
    ''' </summary>
    Public Sub New()

        ' standard Letter size in landscape
        Dim TMP As C1PageSettings = Me.PageLayouts.Default.PageSettings

        TMP.Landscape = True
        TMP.Color = False
        TMP.PaperKind = Printing.PaperKind.Letter

        ' set the margins (overriding the user)
        TMP.TopMargin = New Unit(2, UnitTypeEnum.Cm)
        TMP.BottomMargin = New Unit(2, UnitTypeEnum.Cm)
        TMP.LeftMargin = New Unit(2, UnitTypeEnum.Cm)
        TMP.RightMargin = New Unit(2, UnitTypeEnum.Cm)

        TMP = Nothing

        ' Allows documents that are not reflowable, and prints headers and footers on page one as
        ' well as later pages.
        Me.AllowNonReflowableDocs = True
        Me.PageLayouts.PrintFooterOnFirstPage = True
        Me.PageLayouts.PrintHeaderOnFirstPage = True

        ' set visual identifiers
        TagOpenParen = My.Resources.TripleDot
        TagCloseParen = My.Resources.VerticalEllipsis

        ' set resolution
        Me.ResolvedUnit = UnitTypeEnum.Twip
        Me.DefaultUnit = UnitTypeEnum.Twip

        ' optional: default to passing print settings from printer
        UsePrinterForDefaultPageSettings = True

        ' optional: override default measurement device
        MeasurementDevice = MeasurementDeviceEnum.Screen

    End Sub

    ''' <summary>
    ''' Does the same setup as the parameterless constructor, then loads styles. LoadStyles must run
    ''' last because it clears Style.Children and replaces them with the Fonts entries.
    ''' </summary>
    Public Sub New(ByVal Fonts As clsFonts)

        ' 180802 changed to standard Letter size in landscape
        Dim TMP As C1PageSettings = Me.PageLayouts.Default.PageSettings

        TMP.Landscape = True
        TMP.Color = False
        TMP.PaperKind = Printing.PaperKind.Letter

        ' set the margins (overriding the user)
        TMP.TopMargin = New Unit(2, UnitTypeEnum.Cm)
        TMP.BottomMargin = New Unit(2, UnitTypeEnum.Cm)
        TMP.LeftMargin = New Unit(2, UnitTypeEnum.Cm)
        TMP.RightMargin = New Unit(2, UnitTypeEnum.Cm)

        TMP = Nothing

        Me.AllowNonReflowableDocs = True
        Me.PageLayouts.PrintFooterOnFirstPage = True
        Me.PageLayouts.PrintHeaderOnFirstPage = True


        ' set visual identifiers
        TagOpenParen = My.Resources.TripleDot
        TagCloseParen = My.Resources.VerticalEllipsis

        ' set resolution
        Me.ResolvedUnit = UnitTypeEnum.Twip
        Me.DefaultUnit = UnitTypeEnum.Twip

        ' optional: default to passing print settings from printer
        Me.UsePrinterForDefaultPageSettings = True

        ' optional: override default measurement device
        Me.MeasurementDevice = MeasurementDeviceEnum.Screen


        ' load fonts/styles
        LoadStyles(Fonts)

    End Sub

End Class
End Namespace
