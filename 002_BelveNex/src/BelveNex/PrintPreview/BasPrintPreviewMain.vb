' Shared helpers for print preview: cutting text around a delimiter, reversing strings, ASCII
' letter and digit checks, remapping one range of character codes, and showing errors through a
' mail-compose form, plus Win32 declarations for shell execution and system-menu items.
' clsFontItem is a plain record of one font and color setting, filled either by its full
' constructor or by Add. clsFonts holds a custom and an editor clsFontItems set and picks one as
' current from ColorUsing, where the printer and text-editor modes both pick the editor set.
' Dispose empties both sets and sets them to Nothing, so after it CurrentFontItems returns
' Nothing.
Option Strict Off
Option Explicit On

Imports System.Text
Imports System.Text.RegularExpressions

Namespace BelveNex.PrintPreview
Public Module BasPrintPreviewMain
    ''' <summary>
    ''' SC_CLOSE is the system-menu command id of the Close item. The MF_ values are the uEnable
    ''' flags that EnableMenuItem accepts, and MF_GRAYED and MF_DISABLED can be combined with Or.
    ''' </summary>
    Const SC_CLOSE As Integer = 61536 '&HF060&
    Const MF_ENABLED As Integer = &H0
    Const MF_GRAYED As Integer = &H1
    Const MF_DISABLED As Integer = &H2

    ''' <summary>
    ''' A module has one instance per process, so these Friend fields are shared state for all code
    ''' in the assembly.
    ''' </summary>
    Friend _drawConnectionLabels As Boolean
    Friend _previewGraphics As System.Drawing.Graphics

    ''' <summary>
    ''' A Declare without Ansi or Unicode marshals strings as ANSI, which matches the A entry point.
    ''' A return value above 32 means ShellExecute succeeded.
    ''' </summary>
    Friend Declare Function ShellExecuteA Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' With bRevert False the call returns a handle to the window's own copy of the system menu,
    ''' which EnableMenuItem can change. With True the menu is reset to its default.
    ''' </summary>
    Friend Declare Function GetSystemMenu Lib "user32" (ByVal hWnd As IntPtr, ByVal bRevert As Boolean) As IntPtr
    Friend Declare Function EnableMenuItem Lib "user32" (ByVal hMenu As IntPtr, ByVal uIDEnableItem As Integer, ByVal uEnable As Integer) As Boolean

    Friend _traceLogger As New ResourceHelpers.TraceLogger
    ''' <summary>
    ''' Gives a fixed culture for formatting and parsing that does not depend on the machine's
    ''' regional settings.
    ''' </summary>
    Friend _englishCulture As New System.Globalization.CultureInfo("en-US")

    ''' <summary>
    ''' Reverses the string one UTF-16 unit at a time, so "abc" becomes "cba". Strings of length 0
    ''' or 1 come back unchanged, and Nothing throws at the Length check.
    ''' </summary>
    Friend Function ReverseString(ByVal strValue As String) As String
        If strValue.Length > 1 Then
            Dim sb As New StringBuilder
            For i As Integer = strValue.Length - 1 To 0 Step -1
                sb.Append(strValue(i))
            Next i
            Return (sb.ToString)
        Else
            Return strValue
        End If
    End Function

    Public Function IsAlpha(ByVal strToCheck As String) As Boolean
        Dim objAlphaPattern As Regex
        ' The pattern matches any character outside A-Z and a-z, so the result is True only when
        ' none is found. "Abc" gives True, "Ab1" and "é" give False, and an empty string gives
        ' True.
        objAlphaPattern = New Regex("[^a-zA-Z]")

        Return Not objAlphaPattern.IsMatch(strToCheck)
    End Function

    Public Function IsAlphaNumeric(ByVal strToCheck As String) As Boolean
        Dim objAlphaNumericPattern As Regex
        ' Same approach as IsAlpha with digits allowed: "a1" gives True, "a-1" and "a 1" give
        ' False, and an empty string gives True.
        objAlphaNumericPattern = New Regex("[^a-zA-Z0-9]")

        Return Not objAlphaNumericPattern.IsMatch(strToCheck)
    End Function

    Friend Sub ShowException(ByVal ex As Exception, ByVal errorMessage As String)
        Dim foErrorLog As ResourceHelpers.ComposeMailForm
        Dim ls_errorMessage = errorMessage
        ' A Nothing message is replaced by an empty string before it reaches ShowError.
        If errorMessage Is Nothing Then
            ls_errorMessage = ""
        End If
        foErrorLog = New ResourceHelpers.ComposeMailForm
        ' The form is disposed as soon as ShowError returns.
        foErrorLog.ShowError(ex, ls_errorMessage)
        foErrorLog.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the text after the first match of the delimiter, or "" when there is none. The
    ''' parameters are ByRef but neither is changed.
    ''' </summary>
    Friend Function TextAfter(ByRef bookmark As String, ByRef delimitter As String) As String
        Dim position As Integer
        Dim returnString As String

        ' CompareMethod.Text makes the search ignore case, and InStr is 1-based, returning 0 when
        ' there is no match.
        position = InStr(1, bookmark, delimitter, CompareMethod.Text)
        If position = 0 Then
            returnString = ""
        Else
            ' Example: "Key=Value" with "=" gives position 4, so the start is 1+4=5 and the length
            ' is 9-4=5, which yields "Value". When the length runs past the end, Mid stops at the
            ' end of the string.
            returnString = Mid(bookmark, Len(delimitter) + position, Len(bookmark) - position)
        End If

        Return returnString
    End Function

    ''' <summary>
    ''' Returns the text before the first case-insensitive match of the delimiter.
    ''' </summary>
    Friend Function TextBefore(ByRef bookmark As String, ByRef delimitter As String) As String
        Dim position As Integer
        Dim returnString As String

        position = InStr(1, bookmark, delimitter, CompareMethod.Text)
        If position = 0 Then
            returnString = ""
        Else
            ' Example: "Key=Value" with "=" gives position 4 and Mid(s,1,3)="Key". A delimiter at
            ' position 1 also gives "", just like no match, so callers cannot tell the two cases
            ' apart.
            returnString = Mid(bookmark, 1, position - 1)
        End If

        Return returnString
    End Function

    ''' <summary>
    ''' Builds a new string one character at a time, shifting three bands of character codes and
    ''' passing all other characters through. Empty or Nothing input makes Len return 0, so the
    ''' result is "".
    ''' </summary>
    Friend Function ConvertLegacyCharset(ByVal fs_value As String) As String
        Dim ll_len As Integer
        Dim ls_returnString = ""
        Dim lc_asciiCharacter = Chr(0)
        Dim ll_loop As Integer
        Dim iAsc As Integer

        ll_len = Len(fs_value)

        For ll_loop = 1 To ll_len
            lc_asciiCharacter = Mid(fs_value, ll_loop, 1)
            iAsc = Asc(lc_asciiCharacter)
            ' Codes 192-217 shift down by 127 to 65-90, the letters A-Z. Example: 192 becomes 65,
            ' "A".
            If (iAsc >= 192) And (iAsc <= 217) Then
                lc_asciiCharacter = Chr(Asc(lc_asciiCharacter) - 127)
            ElseIf (iAsc >= 218) And (iAsc <= 243) Then
                lc_asciiCharacter = Chr(Asc(lc_asciiCharacter) - 121)
            ElseIf (iAsc >= 244) And (iAsc <= 253) Then
                lc_asciiCharacter = Chr(Asc(lc_asciiCharacter) - 196)
            ElseIf iAsc = 32 Then
                lc_asciiCharacter = " "
            End If

            ls_returnString += lc_asciiCharacter

        Next

        Return ls_returnString
    End Function

    ''' <summary>
    ''' Members start at 1, so a variable of this type that is never assigned holds 0, which matches
    ''' no member.
    ''' </summary>
    Enum LineConnectionType As Integer
        None = 1
        Open = 2
        Close = 3
        OpenClose = 4
        Continuous = 5
    End Enum

    ''' <summary>
    ''' Also starts at 1, so the default value 0 is not a named kind.
    ''' </summary>
    Enum enOutlineKind As Integer
        Connection = 1
        Open = 2
        Closed = 3
        [End] = 4
        None = 5
    End Enum

End Module

Public Class clsFontItem
    Private m_FontFor As String
    Private m_Id As Integer
    Private m_DisplayName As String
    Private m_Name As String
    Private m_Size As Double
    Private m_Foreground As String
    Private m_Background As String
    Private m_Bold As Boolean
    Private m_Italic As Boolean
    Private m_Underline As Boolean
    Private m_isCodeFont As Boolean
    Private m_AllowColorMaintenance As Boolean
    Private m_ShowDisabled As Boolean
    Private ReadOnly g_enUS As New System.Globalization.CultureInfo("en-US")

    Public Sub New()
        ' ** Default
    End Sub

    ''' <summary>
    ''' FontSize arrives as an Integer but is stored in a Double, so a fractional size can only be
    ''' set through the Size property.
    ''' </summary>
    Public Sub New(ByVal FontFor As String, ByVal Id As Integer, ByVal DisplayName As String, ByVal FontName As String, ByVal FontSize As Integer, ByVal FontForeground As String, ByVal FontBackground As String, ByVal FontBold As Boolean, ByVal FontItalic As Boolean, ByVal FontUnderline As Boolean, ByVal isCodeFont As Boolean, ByVal AllowColorMainenance As Boolean, ByVal ShowDisabled As Boolean)
        m_FontFor = FontFor
        m_Id = Id
        m_DisplayName = DisplayName
        m_Name = FontName
        m_Size = FontSize
        m_Foreground = FontForeground
        m_Background = FontBackground
        m_Bold = FontBold
        m_Italic = FontItalic
        m_Underline = FontUnderline
        m_isCodeFont = isCodeFont
        m_AllowColorMaintenance = AllowColorMainenance
        m_ShowDisabled = ShowDisabled
    End Sub
    ''' <summary>
    ''' Overwrites every field of this same instance with the given values, exactly as the full
    ''' constructor does. It creates no new item.
    ''' </summary>
    Public Sub Add(ByVal FontFor As String, ByVal Id As Integer, ByVal DisplayName As String, ByVal FontName As String, ByVal FontSize As Integer, ByVal FontForeground As String, ByVal FontBackground As String, ByVal FontBold As Boolean, ByVal FontItalic As Boolean, ByVal FontUnderline As Boolean, ByVal isCodeFont As Boolean, ByVal AllowColorMainenance As Boolean, ByVal ShowDisabled As Boolean)
        m_FontFor = FontFor
        m_Id = Id
        m_DisplayName = DisplayName
        m_Name = FontName
        m_Size = FontSize
        m_Foreground = FontForeground
        m_Background = FontBackground
        m_Bold = FontBold
        m_Italic = FontItalic
        m_Underline = FontUnderline
        m_isCodeFont = isCodeFont
        m_AllowColorMaintenance = AllowColorMainenance
        m_ShowDisabled = ShowDisabled
    End Sub


    Public Property FontFor() As String
        Get
            Return m_FontFor
        End Get
        Set(ByVal value As String)
            m_FontFor = value
        End Set
    End Property

    Public Property ID() As Integer
        Get
            Return m_Id
        End Get
        Set(ByVal value As Integer)
            m_Id = value
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return m_DisplayName
        End Get
        Set(ByVal value As String)
            m_DisplayName = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    Public Property Size() As Double
        Get
            Return m_Size
        End Get
        Set(ByVal value As Double)
            m_Size = value
        End Set
    End Property

    Public Property Foreground() As String
        Get
            Return m_Foreground
        End Get
        Set(ByVal value As String)
            m_Foreground = value
        End Set
    End Property

    Public Property Background() As String
        Get
            Return m_Background
        End Get
        Set(ByVal value As String)
            m_Background = value
        End Set
    End Property

    Public Property Bold() As Boolean
        Get
            Return m_Bold
        End Get
        Set(ByVal value As Boolean)
            m_Bold = value
        End Set
    End Property

    Public Property Italic() As Boolean
        Get
            Return m_Italic
        End Get
        Set(ByVal value As Boolean)
            m_Italic = value
        End Set
    End Property

    Public Property Underline() As Boolean
        Get
            Return m_Underline
        End Get
        Set(ByVal value As Boolean)
            m_Underline = value
        End Set
    End Property

    Public Property isCodeFont() As Boolean
        Get
            Return m_isCodeFont
        End Get
        Set(ByVal value As Boolean)
            m_isCodeFont = value
        End Set
    End Property

    Public Property AllowColorMaintenance() As Boolean
        Get
            Return m_AllowColorMaintenance
        End Get
        Set(ByVal value As Boolean)
            m_AllowColorMaintenance = value
        End Set
    End Property

    Public Property ShowDisabled() As Boolean
        Get
            Return m_ShowDisabled
        End Get
        Set(ByVal value As Boolean)
            m_ShowDisabled = value
        End Set
    End Property

End Class

''' <summary>
''' Implements IDisposable so that both font sets are emptied when the object is disposed.
''' </summary>
Public Class clsFonts
    Implements System.IDisposable

    Private m_ColorMode As Boolean
    Private m_colorUsing As enColorUsing
    Private m_CustomFontItems As clsFontItems
    Private m_EditorFontItems As clsFontItems
    ''' <summary>
    ''' Set by the constructor and by the ColorUsing setter. CurrentFontItems does not read it and
    ''' works the set out again from m_colorUsing.
    ''' </summary>
    Private m_CurrentFontItems As clsFontItems

    Public Sub New()
        m_CustomFontItems = New clsFontItems
        m_EditorFontItems = New clsFontItems
        ' A new instance starts in custom mode, so CurrentFontItems returns the custom set until
        ' ColorUsing is changed.
        m_colorUsing = enColorUsing.CUSTOM_FONTS_AND_COLORS
        m_CurrentFontItems = m_CustomFontItems
    End Sub


    Public Property ColorMode() As Boolean
        Get
            Return m_ColorMode
        End Get
        Set(ByVal value As Boolean)
            m_ColorMode = value
        End Set
    End Property
    Public Property ColorUsing() As enColorUsing
        Get
            Return m_colorUsing
        End Get
        Set(ByVal value As enColorUsing)
            m_colorUsing = value
            ' The printer and text-editor modes share the editor set, and any other value falls
            ' back to the custom set.
            Select Case m_colorUsing
                Case enColorUsing.CUSTOM_FONTS_AND_COLORS
                    m_CurrentFontItems = m_CustomFontItems
                Case enColorUsing.PRINTER_FONTS_AND_COLORS
                    m_CurrentFontItems = m_EditorFontItems
                Case enColorUsing.TEXT_EDITOR_FONTS_AND_COLORS
                    m_CurrentFontItems = m_EditorFontItems
                Case Else
                    m_CurrentFontItems = m_CustomFontItems
            End Select
        End Set
    End Property

    Public Property EditorFontItems() As clsFontItems
        Get
            Return m_EditorFontItems
        End Get
        Set(ByVal value As clsFontItems)
            ' Replacing the set takes effect at once for CurrentFontItems, which reads this field
            ' on every call.
            m_EditorFontItems = value
        End Set
    End Property
    Public Property CustomFontItems() As clsFontItems
        Get
            Return m_CustomFontItems
        End Get
        Set(ByVal value As clsFontItems)
            m_CustomFontItems = value
        End Set
    End Property


#Region "IDisposable Support"
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If disposing Then
            ' Each set is emptied before its reference is dropped, so any other holder of the same
            ' clsFontItems object also sees it empty.
            m_CustomFontItems.RemoveAll()
            m_CustomFontItems = Nothing
            m_EditorFontItems.RemoveAll()
            m_EditorFontItems = Nothing
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Tells the runtime that no finalizer needs to run for this object, because cleanup has
        ' already happened.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Public ReadOnly Property CurrentFontItems() As clsFontItems
        Get
            Dim foReturn As clsFontItems
            ' Chosen on every read. For example, after ColorUsing is set to
            ' PRINTER_FONTS_AND_COLORS, this returns whatever EditorFontItems holds at that
            ' moment.
            Select Case m_colorUsing
                Case enColorUsing.CUSTOM_FONTS_AND_COLORS
                    foReturn = m_CustomFontItems
                Case enColorUsing.PRINTER_FONTS_AND_COLORS
                    foReturn = m_EditorFontItems
                Case enColorUsing.TEXT_EDITOR_FONTS_AND_COLORS
                    foReturn = m_EditorFontItems
                Case Else
                    foReturn = m_CustomFontItems
            End Select
            Return foReturn
        End Get
    End Property

End Class

End Namespace
