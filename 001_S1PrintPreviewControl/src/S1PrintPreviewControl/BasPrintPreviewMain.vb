' A shared module supplies print-preview helpers: ASCII letter and digit checks, error display
' through a disposable helper, a per-character code remap for text, and a line connection enum. It
' also holds module-wide state (a trace writer, a graphics reference and a culture) that any code
' in the namespace can reach. The clsFont class stores font settings. Its For, ID, DisplayName and
' Background values live in its own fields, and the other font attributes are kept on one
' DividerState value through property pairs.
Option Explicit On
Option Strict On
Imports System.Text.RegularExpressions
Imports System.Globalization

Namespace S1PrintPreviewControl
Public Module BasPrintPreviewMain
    Friend traceWriter As New Support.PrintTraceWriter
    Friend graphics As Graphics
    ''' <summary>
    ''' The culture name comes from a resource string, so the culture is fixed when the module first
    ''' initializes and does not follow the user's regional settings.
    ''' </summary>
    Friend _culture As CultureInfo = New CultureInfo(My.Resources.BasPrintPreviewMain_1)

    ''' <summary>
    ''' A Declare with no charset modifier marshals its strings as ANSI, which matches the
    ''' A-suffixed entry point.
    ''' </summary>
    Friend Declare Function ShellExecuteA Lib "shell32.dll" Alias "ShellExecuteA" _
        (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    ''' <summary>
    ''' The function returns True only when no character outside ASCII A–Z and a–z is found, so an
    ''' empty string also returns True, and accented letters or spaces give False.
    ''' </summary>
    Public Function IsAlpha(ByVal strToCheck As String) As Boolean
        ' A new Regex is built on every call, and the pattern is matched against the whole string
        ' rather than anchored.
        Dim objAlphaPattern As New System.Text.RegularExpressions.Regex("[^a-zA-Z]")
        Return Not objAlphaPattern.IsMatch(strToCheck)
    End Function
    ''' <summary>
    ''' Like IsAlpha, it also accepts digits 0–9 and returns True for an empty string.
    ''' </summary>
    Public Function IsAlphaNumeric(ByVal strToCheck As String) As Boolean
        Dim objAlphaNumericPattern As New System.Text.RegularExpressions.Regex("[^a-zA-Z0-9]")
        Return Not objAlphaNumericPattern.IsMatch(strToCheck)
    End Function
    Friend Sub ShowError(ByVal error_ As Exception, Optional ByVal routineID As String = vbNullString)
        Dim newError As Support.ArgumentKeys
        Dim data As Object

        ' The Is test checks reference identity against vbNullString, so a caller who passes an
        ' empty string literal gets the branch chosen by that comparison rather than by the
        ' string's length.
        If routineID Is vbNullString Then
            data = My.Resources.BasPrintPreviewMain_2
        Else
            data = routineID
        End If
        ' The helper is created for each error and disposed straight after display, so no instance
        ' outlives the call.
        newError = New Support.ArgumentKeys
        newError.DisplayException(error_, CStr(data))
        newError.Dispose()
    End Sub
    '*******************************************************************
    'Purpose   : Convert the characters with code 192-253 to Latin
    '              letters and digits.
    ' Inputs   : i_strOriginalText - String to be converted
    ' Outputs  : Converted string
    '*******************************************************************
    Friend Function TransformText(ByVal i_strOriginalText As String) As String
        ' RV holds the Asc code of the current character, which depends on the active ANSI code
        ' page.
        Dim RV, k As Integer
        Dim FORMATEDVALUE As String, RCHAR As Char
        FORMATEDVALUE = "" : RCHAR = Nothing
        ' Mid is 1-based, so k runs from 1 to the length, and an empty input skips the loop and
        ' returns "".
        For k = 1 To Len(i_strOriginalText)
            RCHAR = CChar(Mid(i_strOriginalText, k, 1))
            RV = Asc(RCHAR)
            Select Case RV
                ' Each range is shifted by a fixed offset, for example code 192 becomes 65 and 217
                ' becomes 90.
                Case 192 To 217
                    RCHAR = Chr(Asc(RCHAR) - 127)
                ' For example, code 218 becomes 97 and 243 becomes 122.
                Case 218 To 243
                    RCHAR = Chr(Asc(RCHAR) - 121)
                ' For example, code 244 becomes 48 and 253 becomes 57.
                Case 244 To 253
                    RCHAR = Chr(Asc(RCHAR) - 196)
                ' Codes outside the three ranges, including 32, keep their character unchanged.
                Case 32
                    RCHAR = " "c
            End Select
            ' Concatenation inside the loop builds a new string for each character, so the cost
            ' grows with the square of the input length.
            FORMATEDVALUE = FORMATEDVALUE & CStr(RCHAR)
        Next
        Return FORMATEDVALUE
    End Function

#Region "Nested type: LineConnectionType"
    ''' <summary>
    ''' Members start at 1, so a variable left at its default of 0 matches no named member.
    ''' </summary>
    Public Enum LineConnectionType
        None = 1
        Open = 2
        Close = 3
        OpenClose = 4
        Continuous = 5
    End Enum
#End Region

End Module
End Namespace
'==============================================================================================================================
Namespace S1PrintPreviewControl
Public Class clsFont
    Dim m_For As String
    Dim m_ID As Integer
    Dim m_DisplayName As String
    Dim m_Background As String
    Dim regionalSettings As New CultureInfo(My.Resources.clsFont_1)
    ''' <summary>
    ''' Name, Size, Foreground, Bold, Italic, Underline and IndividuallySet are stored on this
    ''' value's Title, Order, Caption, Enabled, Locked, Hidden and Highlighted members rather than
    ''' in separate fields.
    ''' </summary>
    Dim singleFont As S1RenderDivider.DividerState

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Add overwrites every stored setting with the same assignments as the parameterized
    ''' constructor, so an existing instance can be refilled in place.
    ''' </summary>
    Public Sub Add(ByVal FontFor As String, _
                   ByVal Id As Integer, _
                   ByVal DisplayName As String, _
                   ByVal FontName As String, _
                   ByVal FontSize As Integer, _
                   ByVal FontForeground As String, _
                   ByVal FontBackground As String, _
                   ByVal FontBold As Boolean, _
                   ByVal FontItalic As Boolean, _
                   ByVal FontUnderline As Boolean, _
                   ByVal IndividuallySet As Boolean)

        Me.m_For = FontFor
        Me.m_ID = Id
        Me.m_DisplayName = DisplayName
        Me.singleFont.Title = FontName
        Me.singleFont.Order = FontSize
        Me.singleFont.Caption = CStr(FontForeground)
        Me.m_Background = FontBackground
        Me.singleFont.Enabled = FontBold
        Me.singleFont.Locked = FontItalic
        Me.singleFont.Hidden = FontUnderline
        Me.singleFont.Highlighted = IndividuallySet
    End Sub
    Public Sub New(ByVal FontFor As String, _
                   ByVal Id As Integer, _
                   ByVal DisplayName As String, _
                   ByVal FontName As String, _
                   ByVal FontSize As Integer, _
                   ByVal FontForeground As String, _
                   ByVal FontBackground As String, _
                   ByVal FontBold As Boolean, _
                   ByVal FontItalic As Boolean, _
                   ByVal FontUnderline As Boolean, _
                   ByVal IndividuallySet As Boolean)

        Me.m_For = FontFor
        Me.m_ID = Id
        Me.m_DisplayName = DisplayName
        Me.singleFont.Title = FontName
        Me.singleFont.Order = FontSize
        Me.singleFont.Caption = CStr(FontForeground)
        Me.m_Background = FontBackground
        Me.singleFont.Enabled = FontBold
        Me.singleFont.Locked = FontItalic
        Me.singleFont.Hidden = FontUnderline
        Me.singleFont.Highlighted = IndividuallySet
    End Sub
    ''' <summary>
    ''' Each property reads and writes its backing field directly with no validation, so null
    ''' strings and any integer size are stored as given.
    ''' </summary>
    Public Property FontFor() As String
        Get
            Return CStr(Me.m_For)
        End Get
        Set(ByVal value As String)
            Me.m_For = value
        End Set
    End Property
    Public Property ID() As Integer
        Get
            Return Me.m_ID
        End Get
        Set(ByVal value As Integer)
            Me.m_ID = value
        End Set
    End Property
    Public Property DisplayName() As String
        Get
            Return CStr(Me.m_DisplayName)
        End Get
        Set(ByVal value As String)
            Me.m_DisplayName = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return CStr(Me.singleFont.Title)

        End Get
        Set(ByVal value As String)
            Me.singleFont.Title = CStr(value)
        End Set
    End Property
    Public Property Size() As Integer
        Get
            Return CInt(Me.singleFont.Order)
        End Get
        Set(ByVal value As Integer)
            Me.singleFont.Order = value
        End Set
    End Property
    Public Property Foreground() As String
        Get
            Return CStr(Me.singleFont.Caption)
        End Get
        Set(ByVal value As String)
            Me.singleFont.Caption = CStr(value)
        End Set
    End Property
    Public Property Background() As String
        Get
            Return CStr(Me.m_Background)
        End Get
        Set(ByVal value As String)
            Me.m_Background = value
        End Set
    End Property
    Public Property Bold() As Boolean
        Get
            Return Me.singleFont.Enabled
        End Get
        Set(ByVal value As Boolean)
            Me.singleFont.Enabled = value
        End Set
    End Property
    Public Property Italic() As Boolean
        Get
            Return Me.singleFont.Locked
        End Get
        Set(ByVal value As Boolean)
            Me.singleFont.Locked = value
        End Set
    End Property
    Public Property Underline() As Boolean
        Get
            Return Me.singleFont.Hidden
        End Get
        Set(ByVal value As Boolean)
            Me.singleFont.Hidden = value
        End Set
    End Property
    Public Property IndividuallySet() As Boolean
        Get
            Return Me.singleFont.Highlighted
        End Get
        Set(ByVal value As Boolean)
            Me.singleFont.Highlighted = value
        End Set
    End Property
End Class
End Namespace
