' Shows an About window that reports registration state and can be dragged from anywhere on its
' surface. The constructor runs SetControlProperties, which reads the stored registration fields,
' checks them through CheckRegistrationNumber and sets the shared PrintHelpers.IsDebugMode flag;
' that flag then decides which fields and buttons are shown. CheckRegistration creates a
' LicenseChecker whose events, handled at the end, fill the status, product key and purchase date
' fields while GetRegistration runs. clsListItem is a separate read-only pair of display text and
' ID.
Imports System.Windows
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports CodePrinting

Namespace VBAcodePrint
Friend Class clsListItem
    Private _ID As String
    Private _Text As String

    ''' <summary>
    ''' Note the argument order: display text first, then ID, the reverse of the field order.
    ''' </summary>
    Public Sub New(ByVal Text As String, ByVal ID As String)
        _Text = Text
        _ID = ID
    End Sub

    Public ReadOnly Property ID() As String
        Get
            Return _ID
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return _Text
        End Get
    End Property
End Class

Partial Friend Class AboutWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Allows the window to be moved without title bar.
    ''' </summary>
    Const WM_NCLBUTTONDOWN As Integer = 161
    Const HT_CAPTION As Integer = 2

    ''' <summary>
    ''' Posting WM_NCLBUTTONDOWN with HT_CAPTION makes Windows treat a click as a press on the title
    ''' bar, which starts its own window-move loop.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage")> Friend Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="ReleaseCapture")> Friend Shared Function ReleaseCapture() As Boolean
    End Function


    Private Sub Window_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        ' Mouse capture is released first so the system can take over the drag; the native handle
        ' comes from the window's HwndSource, which exists once the window is shown.
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            AboutWindow.ReleaseCapture()
            Dim Thiswindow As System.Windows.Interop.HwndSource = DirectCast(PresentationSource.FromVisual(Me), System.Windows.Interop.HwndSource)
            Dim MainWindowHandle As IntPtr = Thiswindow.Handle
            AboutWindow.SendMessage(MainWindowHandle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If
    End Sub


    Private m_CurrentStatus As PrintHelpers.ErrorKind
    Private m_ProductKey As String
    Private m_RegistrationKey As String
    Private m_RegisteredUserName As String
    Private m_PurchaseDate As String
    ''' <summary>
    ''' Declared WithEvents so the handlers at the end receive LicenseChecker events; they fire only
    ''' while this field refers to a checker.
    ''' </summary>
    Private WithEvents m_CheckRegistration As LicenseChecker

    Friend Sub New()
        ' Read before InitializeComponent and shown only in the registered branch below.
        Dim GetRegisteredUserName As String = PrintHelpers.Config.Registration._titleText
        InitializeComponent()
        ' Call to InitializeComponent necessary for WPF
        DesignSystemTools()

        ' Must run before the IsDebugMode test, because it resets that flag and sets it from the
        ' registration check.
        SetControlProperties()

        If PrintHelpers.IsDebugMode Then
            txtRegisteredUserName.Text = GetRegisteredUserName
            ' m_PurchaseDate holds whatever the PurchaseDate event delivered during
            ' SetControlProperties, or Nothing if it was never raised.
            txtPurchaseDate.Text = m_PurchaseDate
            btnBuyNow.Visibility = System.Windows.Visibility.Collapsed
            txtPurchaseDate.Visibility = System.Windows.Visibility.Visible
        Else
            btnBuyNow.Visibility = System.Windows.Visibility.Visible
            txtPurchaseDate.Visibility = System.Windows.Visibility.Hidden
            txtPurchaseDate.Text = ""


            txtRegisteredUserName.Text = EmbeddedStringTable.GetString(15128)
        End If
        ucWindowTitle.Version = PrintHelpers.ReportTitle

    End Sub

    Private Sub DesignSystemTools()
        PrintHelpers.Labels.ApplyToControls(Me, New Object() {grpProductRegistrationDetails, lblRegisteredUserName, lblPurchaseDate, txtWarning, btnClose})
    End Sub
    Private Sub btnClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub btnBuyNow_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim strBuyNowUrl As String = EmbeddedStringTable.GetString(25234)
        Process.Start(New ProcessStartInfo(strBuyNowUrl))
        ' Marks the routed click as handled so it does not bubble to parent elements.
        e.Handled = True
    End Sub

    Private Sub winAbout_ContentRendered(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ContentRendered
        ' Clears any application-wide cursor override once the window content has been drawn.
        System.Windows.Input.Mouse.OverrideCursor = Nothing
    End Sub

    Private Sub winAbout_Initialized(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Initialized
    End Sub

    Private Function CheckRegistrationNumber(ByVal ProductKey As String, ByVal RegistrationKey As String) As PrintHelpers.ErrorKind
        ' Resetting to the enum default keeps a status from an earlier check from leaking into
        ' this one; the LicenseStatus handler may set it again during CheckRegistration.
        m_CurrentStatus = Nothing

        m_ProductKey = ""
        CheckRegistration(ProductKey, RegistrationKey)

        Dim blnFoundValidKey As Boolean = False

        ' Check for hardcoded product key
        Dim keys() As Byte = PrintHelpers.KeyBytes

        'Evaluate each encrypted key
        Dim keyString() As String = PrintHelpers.GetSearchPatterns()
        Dim encryptedProductKey As String = ProductKey
        Dim encryptedProductKeyAsChars() As Char = encryptedProductKey.ToCharArray()
        ' Each stored pattern is decrypted with PrintHelpers.KeyBytes, and any pattern the same
        ' length as ProductKey is compared with it character by character; a mismatch clears the
        ' flag and stops comparing that pattern.
        For intX As Integer = 0 To keyString.Length - 1

            Dim validProductKey() As Char = StringCipher.Decrypt(keyString(intX), keys, PrintHelpers.SectionTitle, PrintHelpers.DefaultExtension).ToCharArray()

            'Check length first - unlikely a key will be different length
            If validProductKey.Length = ProductKey.Length Then
                blnFoundValidKey = True
                'or validate everycharacter - taking account for hyphen char
                For index As Integer = 0 To validProductKey.Length - 1

                    If encryptedProductKeyAsChars(index) <> validProductKey(index) Then
                        ' No suitable product key found
                        blnFoundValidKey = False
                        Exit For
                    End If
                Next
            End If
        Next

        ' On a matching built-in key the function leaves without assigning a result, so it returns
        ' the enum's default value.
        If blnFoundValidKey Then
            ' Hardcoded product key found
            Exit Function
        End If

        If RegistrationKey Is Nothing Then
            Exit Function
        End If

        ' The registration key must split on hyphens into exactly five parts, and the third part
        ' must be four characters long.
        Dim keyParts() As String = RegistrationKey.Split("-")

        If keyParts.Length <> 5 Then
            Exit Function
        End If

        Dim versionPart As String = keyParts(2)

        If versionPart.Length <> 4 Then
            Exit Function
        End If

        ' The third part holds two hex digits for major and two for minor; for example "010A"
        ' gives major 1 and minor 10. Non-hex characters make Int32.Parse throw.
        Dim versionMajor As Integer = Int32.Parse(versionPart.Substring(0, 2), System.Globalization.NumberStyles.HexNumber)
        Dim versionMinor As Integer = Int32.Parse(versionPart.Substring(2), System.Globalization.NumberStyles.HexNumber)

        ' compare the registration key version numbers
        ' with the application version numbers  
        Dim AssemblyInfo As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        ' Only when both numbers equal the running assembly's version is the status from the
        ' LicenseChecker events returned; every other path returns the enum's default.
        If versionMajor = AssemblyInfo.Version.Major And versionMinor = AssemblyInfo.Version.Minor Then
            CheckRegistrationNumber = m_CurrentStatus
            Exit Function
        End If

    End Function

    Private Function CheckLicence(ByVal ProductKey As String, ByVal RegistrationKey As String, ByRef RetNum As PrintHelpers.ErrorKind) As Boolean
        Dim objCheckLicence As New LicenseValidator
        Dim dtePurchaseDate As DateTime
        Dim intAttempts As Short

        ' Determine if a valid user account has been used.

        If objCheckLicence.TryReadLicense(RegistrationKey, EmbeddedStringTable.GetString(3110), ProductKey, 6004, dtePurchaseDate, intAttempts) _
         Or objCheckLicence.TryReadLicense(RegistrationKey, EmbeddedStringTable.GetString(3207), ProductKey, 6004, dtePurchaseDate, intAttempts) Then

            RetNum = PrintHelpers.ErrorKind.ErrorSix007
        Else

            RetNum = PrintHelpers.ErrorKind.ErrorUnknown
        End If

        ' If a registered user or evaluation expired user
        ' return true, otherwise return false to quit the routine.

        Return Not RetNum = PrintHelpers.ErrorKind.ErrorUnknown

    End Function

    Private Sub CheckRegistration(ByVal ProductKey As String, ByVal RegistrationKey As String)

        m_CheckRegistration = New LicenseChecker
        m_CheckRegistration.GetRegistration(ProductKey, RegistrationKey)

        ' Clearing the WithEvents field detaches the handlers, so events raised after
        ' GetRegistration returns are not seen here.
        m_CheckRegistration = Nothing
    End Sub

    Private Sub SetControlProperties()
        Dim strKey As String = ""
        Dim strEncodedHTML As String = ""

        ' The flag starts False on every call and becomes True only for status ErrorSix006 or
        ' ErrorSix007. An empty registration text skips the check entirely.
        PrintHelpers.IsDebugMode = False

        ' The key passed to the check and the displayed user name are both read from the same
        ' _titleText setting.
        strKey = Trim$(PrintHelpers.Config.Registration._titleText)
        strEncodedHTML = Trim$(PrintHelpers.Config.Registration._authorText)
        Dim strPurchaseDate As String = Trim$(PrintHelpers.Config.Registration._dateText)
        Dim strRegisteredUserName As String = Trim$(PrintHelpers.Config.Registration._titleText)


        If strEncodedHTML <> "" Then
            Select Case CheckRegistrationNumber(strKey, strEncodedHTML)
                Case PrintHelpers.ErrorKind.ErrorSix006
                    PrintHelpers.IsDebugMode = True
                Case PrintHelpers.ErrorKind.ErrorSix007
                    PrintHelpers.IsDebugMode = True

            End Select
        End If

    End Sub

    Private Sub m_CheckRegistration_LicenseKey(ByRef aLicenseKey As String) Handles m_CheckRegistration.LicenseKey
        ' Stores the key reported by the checker; CheckRegistrationNumber clears this field before
        ' each check.
        m_ProductKey = aLicenseKey
    End Sub

    Private Sub m_CheckRegistration_LicenseStatus(ByRef aStatus As PrintHelpers.ErrorKind) Handles m_CheckRegistration.LicenseStatus
        ' This is the value CheckRegistrationNumber returns when the version in the registration
        ' key matches.
        m_CurrentStatus = aStatus
    End Sub

    Private Sub m_CheckRegistration_Attempts(ByRef aAttempts As Short) Handles m_CheckRegistration.Attempts
    End Sub

    Private Sub m_CheckRegistration_PurchaseDate(ByRef aPurchaseDate As String) Handles m_CheckRegistration.PurchaseDate
        m_PurchaseDate = aPurchaseDate
    End Sub
End Class

End Namespace
