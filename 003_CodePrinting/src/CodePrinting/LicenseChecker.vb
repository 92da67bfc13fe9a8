Namespace CodePrinting

''' <summary>
''' Runs the registration check on the offline validation (LicenseValidator) and reports each
''' result through its events, whose one argument is ByRef. A name and key are registered
''' (ErrorSix006) only when the validation accepts the key for that name; anything else, an
''' empty or malformed key included, is Unregistered.
''' </summary>
Friend Class LicenseChecker

    Friend Event RegisteredVersion(ByRef version As Short)
    Friend Event RegisteredKey(ByRef key As String)
    Friend Event RegisteredUser(ByRef user As String)
    Friend Event RegisteredResult(ByRef result As PrintHelpers.ErrorKind)
    Friend Event KeyNotification(ByRef key As String)
    Friend Event AttemptsNotification(ByRef attempts As Short)
    Friend Event RegistrationChecked(ByRef code As PrintHelpers.ErrorCode)
    Friend Event LicenseKey(ByRef key As String)
    Friend Event LicenseStatus(ByRef status As PrintHelpers.ErrorKind)
    Friend Event Attempts(ByRef attempts As Short)
    Friend Event PurchaseDate(ByRef purchaseDate As String)
    Friend Event CheckRegistration(ByRef value As Short)
    Friend Event PassWord(ByRef text As String)
    Friend Event RegisteredUserRequested(ByRef title As String)
    Friend Event RegistrationError(ByRef code As PrintHelpers.ErrorCode)

    Private ReadOnly m_Validator As New LicenseValidator

    Private Function Check(ByVal licensee As String, ByVal key As String) As PrintHelpers.ErrorKind
        If Trim(licensee) = "" OrElse Trim(key) = "" Then Return PrintHelpers.ErrorKind.Unregistered
        If m_Validator.IsLicenseValid(Trim(key), Trim(licensee)) Then Return PrintHelpers.ErrorKind.ErrorSix006
        Return PrintHelpers.ErrorKind.Unregistered
    End Function

    ''' <summary>
    ''' The major version that a key's third block holds in its first two hex digits, or 0.
    ''' </summary>
    Private Shared Function KeyVersion(ByVal key As String) As Short
        Dim parts As String() = If(key, "").Split("-"c)
        Dim version As Short = 0
        If parts.Length = 5 AndAlso parts(2).Length = 4 Then Short.TryParse(parts(2).Substring(0, 2), Globalization.NumberStyles.HexNumber, Nothing, version)
        Return version
    End Function

    ''' <summary>
    ''' Checks the stored name and key: reports the key, then the result.
    ''' </summary>
    Friend Sub Verify(ByVal userName As String, ByVal serialKey As String)
        Dim key As String = If(serialKey, "")
        Dim code As PrintHelpers.ErrorCode = CType(Check(userName, key), PrintHelpers.ErrorCode)
        RaiseEvent KeyNotification(key)
        RaiseEvent RegistrationChecked(code)
    End Sub

    ''' <summary>
    ''' Checks a newly entered name and key: reports the user, the key, the key's version and the
    ''' result, which the register window writes to the options when it is accepted.
    ''' </summary>
    Friend Sub WriteKeys(ByVal licenseeName As String, ByVal key As String)
        Dim user As String = If(licenseeName, "")
        Dim licenceKey As String = If(key, "")
        Dim version As Short = KeyVersion(licenceKey)
        Dim result As PrintHelpers.ErrorKind = Check(user, licenceKey)
        RaiseEvent RegisteredUser(user)
        RaiseEvent RegisteredKey(licenceKey)
        RaiseEvent RegisteredVersion(version)
        RaiseEvent RegisteredResult(result)
    End Sub

    ''' <summary>
    ''' Reports the product key, the status and, for an accepted key, the date it was issued.
    ''' </summary>
    Friend Sub GetRegistration(ByVal productKey As String, ByVal registrationKey As String)
        Dim key As String = If(productKey, "")
        Dim status As PrintHelpers.ErrorKind = Check(key, registrationKey)
        Dim issued As String = ""
        Dim startDate As Date
        Dim days As Long
        If status <> PrintHelpers.ErrorKind.Unregistered AndAlso m_Validator.TryReadLicense(registrationKey, key, key, 0, startDate, days) Then
            issued = startDate.ToShortDateString()
        End If
        Dim attemptsMade As Short = 0
        RaiseEvent LicenseKey(key)
        RaiseEvent LicenseStatus(status)
        RaiseEvent Attempts(attemptsMade)
        RaiseEvent PurchaseDate(issued)
    End Sub

    ''' <summary>
    ''' Checks a registration number against the product release: reports the number's version,
    ''' the number, whose version the print job compares with its own, the result and, when it is
    ''' accepted, the release as the registered title.
    ''' </summary>
    Friend Sub CheckRegInfo(ByVal registrationNumber As String, ByVal productRelease As String)
        Dim number As String = Trim(If(registrationNumber, ""))
        Dim version As Short = KeyVersion(number)
        Dim kind As PrintHelpers.ErrorKind = Check(productRelease, number)
        Dim code As PrintHelpers.ErrorCode = CType(kind, PrintHelpers.ErrorCode)
        Dim title As String = If(kind = PrintHelpers.ErrorKind.Unregistered, "", Trim(productRelease))
        RaiseEvent CheckRegistration(version)
        RaiseEvent PassWord(number)
        RaiseEvent RegistrationError(code)
        RaiseEvent RegisteredUserRequested(title)
    End Sub

End Class

End Namespace
