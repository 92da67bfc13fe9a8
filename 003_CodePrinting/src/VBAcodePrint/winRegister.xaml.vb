' Runs a draggable, borderless registration dialog that checks a licensee name and key and, when
' they pass, stores and saves them. ApplyRegistration drives the work: CheckKey hands the key to a
' short-lived LicenseChecker through WriteKeys, whose events fill the strKey, strUser, nVersion
' and btAddinState fields. The key's version segment must match the executing assembly. On success
' the values go into PrintHelpers.Config.Registration, WriteRegistryKeys reads them back and
' uploads them, and the settings are saved before the window closes. Keys of the upgrade kind also
' need a second name and code, which the Boolean CheckKey overload checks.
Imports System.Runtime.InteropServices
Imports System.Windows.Interop
Imports System.Windows
Imports CodePrinting

Namespace VBAcodePrint
Partial Friend Class RegisterWindow
    Inherits Window

    Private Const COMPONENT_NAME As String = "winRegister"

    'Registration
    Private WithEvents CheckRegistration As LicenseChecker


    ''' <summary>
    ''' UpdateKey sets this field while a LicenseChecker is live, and WriteRegistryKeys overwrites
    ''' it. ApplyRegistration declares a local with the same name, so there it reads the local and
    ''' not this field.
    ''' </summary>
    Private strKey As String
    Private nVersion As Short
    Private strUser As String
    Private Registered As Boolean

    ''' <summary>
    ''' Only UpdateResult sets this to a checker's result, and CheckKey resets it to ErrorUnknown
    ''' before each check.
    ''' </summary>
    Private btAddinState As PrintHelpers.ErrorKind

#Region " Ctor"

    Friend Delegate Sub VersionChangedHandler(ByRef Version As Short)
    Friend Delegate Sub UserChangedHandler(ByRef User As String)
    Friend Delegate Sub KeyChangedHandler(ByRef Key As String)

    Friend Event RegisteredVersion As VersionChangedHandler
    Friend Event RegisteredUser As UserChangedHandler
    Friend Event RegisteredKey As KeyChangedHandler

    <DllImport("user32.dll")>
    Friend Shared Function SendMessage(
    ByVal hWnd As IntPtr,
    ByVal Msg As Integer,
    ByVal wParam As Integer,
          ByVal lParam As Integer
          ) As Integer
    End Function

    <DllImport("user32.dll")>
    Friend Shared Function ReleaseCapture() As Boolean
    End Function

    ''' <summary>
    ''' WM_NCLBUTTONDOWN with HT_CAPTION tells Windows that a non-client left click landed on the
    ''' caption.
    ''' </summary>
    Const WM_NCLBUTTONDOWN = &HA1
    Const HT_CAPTION = &H2

    Friend Sub New()

        ' This call is required by the designer.
        InitializeComponent()


    End Sub

#End Region

    ''' <summary>
    ''' WPF has captured the mouse, so it is released first; then the fake caption click makes
    ''' Windows run its own window-move loop, which lets the user drag the window from any point.
    ''' </summary>
    Private Sub Window_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown

        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
            Dim rels = ReleaseCapture()
            Dim w As HwndSource = PresentationSource.FromVisual(Me)
            Dim h = w.Handle
            Dim r = SendMessage(h, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If

    End Sub

    Private Sub ShowHelpInfo()


    End Sub


    ''' <summary>
    ''' Initialized has already emptied the text boxes, so the form opens blank with the caret in
    ''' the name box.
    ''' </summary>
    Private Sub WindowLoaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles winRegister.Loaded

        ShowHelpInfo()

        'set title
        ucWindowTitle.Version = PrintHelpers.ReportTitle

        txtUpgradeName.IsEnabled = True
        txtUpgradeCode.IsEnabled = True
        txtRegisteredName.Focus()

    End Sub

    Private Sub btnClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Close()
        e.Handled = True

    End Sub

    Private Sub btnApply_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        ApplyRegistration()
        e.Handled = True

    End Sub

    ''' <summary>
    ''' The WithEvents field is wired to the handlers below only while it holds this instance.
    ''' Events raised during the call update the fields, and setting it to Nothing detaches them
    ''' again.
    ''' </summary>
    Private Sub WriteKeys(ByVal LicenseeName As String, ByVal Key As String)

        CheckRegistration = New LicenseChecker

        CheckRegistration.WriteKeys(LicenseeName, Key)

        'dereference the class to ensure the back end is closed
        CheckRegistration = Nothing

    End Sub

    ''' <summary>
    ''' An empty licence key stops at a message. Otherwise the name and key are checked once, and
    ''' the returned kind chooses between a plain registration, an upgrade that needs the second
    ''' pair of fields, and a rejection.
    ''' </summary>
    Private Sub ApplyRegistration()

        Dim strKey As String

        Dim RegisteredName = Trim(txtRegisteredName.Text)

        If Trim(txtLicenseKey.Text) = "" Then
            PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(29934), EmbeddedStringTable.GetString(29943), MsgBoxStyle.OkOnly)
            txtLicenseKey.Focus()
            Exit Sub
        Else
            strKey = Trim(txtLicenseKey.Text)
        End If
        '
        'check whether the key entered is valid
        '
        If strKey = "" Then Exit Sub
        Dim bResult = CheckKey(RegisteredName, strKey)

        Select Case bResult
            ' WriteRegistryKeys reads _authorText and _titleText, so both are set inside the With
            ' block before it is called.
            Case PrintHelpers.ErrorKind.ErrorSix006
                'write the keys
                With PrintHelpers.Config.Registration
                    ._authorText = strKey
                    ._titleText = RegisteredName
                    WriteRegistryKeys()
                End With

                PrintHelpers.IsDebugMode = True
                PrintHelpers.Config.SaveSettingsToFile(EmbeddedStringTable.GetString(30010), "")
                PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(30065), EmbeddedStringTable.GetString(30074), MsgBoxStyle.Information)
                Close()
            ' This kind keeps the window open until both upgrade fields are filled, moving focus
            ' to whichever one is empty first.
            Case PrintHelpers.ErrorKind.ErrorSix007

                Dim UpgradeLicenceCode As String = Trim(txtUpgradeCode.Text)
                Dim UpgradeLicensee As String = Trim(txtUpgradeName.Text)

                txtUpgradeCode.IsEnabled = True
                txtUpgradeName.IsEnabled = True

                If UpgradeLicensee = "" Then
                    txtUpgradeName.Focus()
                ElseIf UpgradeLicenceCode = "" Then
                    txtUpgradeCode.Focus()
                Else
                    'only valid if exactly right
                    If CheckKey(UpgradeLicensee, txtUpgradeCode.Text, PrintHelpers.ErrorKind.ErrorSix006) Then

                        With PrintHelpers.Config.Registration
                            ._dateText = txtUpgradeName.Text
                            ._versionText = txtUpgradeCode.Text
                            ._authorText = strKey
                            ._titleText = RegisteredName
                            WriteRegistryKeys()
                        End With

                        PrintHelpers.IsDebugMode = True
                        PrintHelpers.Config.SaveSettingsToFile(EmbeddedStringTable.GetString(30121), "")

                        PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(30065), _
                               EmbeddedStringTable.GetString(30074), MsgBoxStyle.Information)
                        Close()

                    Else
                        PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(30144), EmbeddedStringTable.GetString(30153), MsgBoxStyle.Information)
                        txtUpgradeName.Focus()
                    End If

                End If


            Case Else
                PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(30144), EmbeddedStringTable.GetString(30262), MsgBoxStyle.Information)
                txtUpgradeName.Focus()

        End Select

    End Sub

    ''' <summary>
    ''' Both fields are trimmed from Config.Registration, and the upload array's order is
    ''' TempFolder, ReportTitle, user, key, then two table strings.
    ''' </summary>
    Private Sub WriteRegistryKeys()

        Dim msg As String = String.Format(EmbeddedStringTable.GetString(30355), _
                                          EmbeddedStringTable.GetString(30412), EmbeddedStringTable.GetString(30429))

        Try

            Dim CRK As String = EmbeddedStringTable.GetString(3701)

            ' The values are read back from Config.Registration, so callers must set _titleText and
            ' _authorText before calling.
            strUser = Trim(PrintHelpers.Config.Registration._titleText)
            strKey = Trim(PrintHelpers.Config.Registration._authorText)

            DataUploader.PostHashedReport(CRK, New String() { _
                                        PrintHelpers.TempFolder, _
                                        PrintHelpers.ReportTitle, _
                                        strUser, _
                                        strKey, _
                                        EmbeddedStringTable.GetString(9897), _
                                        EmbeddedStringTable.GetString(30429)})

        Catch ex As Exception
            ' The exception is caught and dropped, so ApplyRegistration still saves the settings
            ' and closes even when the upload fails.
            Dim aae = ex

        End Try

    End Sub

    ''' <summary>
    ''' Both TryReadLicense calls take the same key, licensee and 6004 and differ only in the second
    ''' argument. A success sets Kind to ErrorSix007, and a failure sets it to ErrorUnknown.
    ''' </summary>
    Private Function CheckKey(ByVal licensee As String, ByVal key As String, ByRef Kind As PrintHelpers.ErrorKind) As Boolean

        Dim validator As New LicenseValidator
        Dim expiryDate As DateTime
        Dim nLicVersion As Short

        Dim success = validator.TryReadLicense(key, EmbeddedStringTable.GetString(3110), licensee, 6004, expiryDate, nLicVersion)
        ' Or, unlike OrElse, runs the second read even after the first one succeeds.
        success = success Or validator.TryReadLicense(key, EmbeddedStringTable.GetString(3207), licensee, 6004, expiryDate, nLicVersion)

        If success = True Then
            Kind = PrintHelpers.ErrorKind.ErrorSix007
        Else
            Kind = PrintHelpers.ErrorKind.ErrorUnknown
        End If


        Return Not (Kind = PrintHelpers.ErrorKind.ErrorUnknown)


    End Function

    ''' <summary>
    ''' Checks the key's shape and version itself, but the result it returns is whatever the checker
    ''' reported through UpdateResult.
    ''' </summary>
    Private Function CheckKey(ByVal licensee As String, ByVal key As String) As PrintHelpers.ErrorKind

        btAddinState = PrintHelpers.ErrorKind.ErrorUnknown

        ' Clearing strKey means that if no RegisteredKey event arrives, "".Split gives one empty
        ' part, and the length test below returns 0.
        strKey = ""
        WriteKeys(licensee, key)

        Dim SuccessNoWarn As Boolean = False

        Dim licNameEntered() As Char = licensee.ToCharArray()
        ' A usable key has five dash-separated parts, and the third holds four hex digits.
        Dim stData() As String = strKey.Split(New Char() {"-"c})
        '
        'get the validity version hex from the key
        'must be 5 parts
        '
        If stData.Length <> 5 Then
            Return 0
        End If
        '
        'check the version number in the key
        'version must match otherwise license is invalid
        '
        Dim stVersionHex As String = stData(2)

        If stVersionHex.Length <> 4 Then
            Return 0
        End If
        ' For a segment of "0A03", the major is 0x0A = 10 and the minor is 0x03 = 3. Int32.Parse
        ' throws a FormatException on a non-hex digit.
        Dim nlicVersionMajor As Integer = Int32.Parse(stVersionHex.Substring(0, 2), Globalization.NumberStyles.HexNumber)
        Dim nlicVersionMinor As Integer = Int32.Parse(stVersionHex.Substring(2), Globalization.NumberStyles.HexNumber)

        Dim asmInfo = New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())

        ' The key passes only when both numbers equal the executing assembly's Version.Major and
        ' Version.Minor; so 10.3 matches "0A03" but not "0A04".
        If Not nlicVersionMajor = asmInfo.Version.Major Then
            Return 0
        Else
            If Not nlicVersionMinor = asmInfo.Version.Minor Then
                Return 0
            End If
        End If
        ' The shape and version checks passed, so the result is the state that UpdateResult
        ' stored, or ErrorUnknown if no result event came.
        Return btAddinState

    End Function

    ''' <summary>
    ''' UpdateVersion and the three handlers after it copy values from the live LicenseChecker's
    ''' events into the fields.
    ''' </summary>
    Private Sub UpdateVersion(ByRef nv As Short) Handles CheckRegistration.RegisteredVersion
        nVersion = nv

    End Sub

    Private Sub UpdateKey(ByRef str As String) Handles CheckRegistration.RegisteredKey
        strKey = str
    End Sub

    Private Sub UpdateUser(ByRef str As String) Handles CheckRegistration.RegisteredUser
        strUser = str
    End Sub

    Private Sub UpdateResult(ByRef Kind As PrintHelpers.ErrorKind) Handles CheckRegistration.RegisteredResult

        btAddinState = Kind

    End Sub

    ''' <summary>
    ''' Initialized fires before Loaded, so the four boxes are empty before WindowLoaded enables the
    ''' upgrade fields and sets focus.
    ''' </summary>
    Private Sub winRegister_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

        txtRegisteredName.Text = ""
        txtLicenseKey.Text = ""
        txtUpgradeName.Text = ""
        txtUpgradeCode.Text = ""

    End Sub
End Class
End Namespace
