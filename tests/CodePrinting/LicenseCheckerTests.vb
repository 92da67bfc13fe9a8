Imports CodePrinting

Namespace CodePrintingTests

    Public Class LicenseCheckerTests

        ''' <summary>
        ''' WithEvents ties the Handles subs below to whatever checker this field holds. Each test
        ''' must therefore assign its checker here, not to a local, for the handlers to record
        ''' anything. xUnit builds a new instance for each test, so these fields start over every
        ''' time.
        ''' </summary>
        Private WithEvents m_Checker As LicenseChecker
        Private m_Code As PrintHelpers.ErrorCode = PrintHelpers.ErrorCode.ErrorCodeSix006
        Private m_Result As PrintHelpers.ErrorKind = PrintHelpers.ErrorKind.ErrorSix006
        Private m_Key As String
        Private m_Number As String
        Private m_Version As Short
        Private m_Error As PrintHelpers.ErrorCode = PrintHelpers.ErrorCode.ErrorCodeSix006
        Private m_Title As String

        ''' <summary>
        ''' Each handler copies its ByRef argument into a field, so the test can assert on it after
        ''' the call returns.
        ''' </summary>
        Private Sub OnChecked(ByRef code As PrintHelpers.ErrorCode) Handles m_Checker.RegistrationChecked
            m_Code = code
        End Sub

        Private Sub OnKey(ByRef key As String) Handles m_Checker.KeyNotification
            m_Key = key
        End Sub

        Private Sub OnResult(ByRef result As PrintHelpers.ErrorKind) Handles m_Checker.RegisteredResult
            m_Result = result
        End Sub

        Private Sub OnNumber(ByRef number As String) Handles m_Checker.PassWord
            m_Number = number
        End Sub

        Private Sub OnVersion(ByRef version As Short) Handles m_Checker.CheckRegistration
            m_Version = version
        End Sub

        Private Sub OnError(ByRef code As PrintHelpers.ErrorCode) Handles m_Checker.RegistrationError
            m_Error = code
        End Sub

        Private Sub OnTitle(ByRef title As String) Handles m_Checker.RegisteredUserRequested
            m_Title = title
        End Sub

        <Fact>
        Public Sub AKeyForNoNameIsRefusedAndTheEventsCarryTheKey()
            ' With a name the key goes on to the validation, which reads the absent string table.
            m_Checker = New LicenseChecker()

            ' The key has spaces at both ends and the name is empty. The number expected in
            ' m_Number has the spaces trimmed.
            m_Checker.CheckRegInfo(" 0001-0002-0A1F-0004-DEADBEEF ", "")

            Assert.Equal("0001-0002-0A1F-0004-DEADBEEF", m_Number)
            Assert.Equal(10S, m_Version)
            ' ErrorCode and ErrorKind are different enum types, so both sides are compared as
            ' integers.
            Assert.Equal(CInt(PrintHelpers.ErrorKind.Unregistered), CInt(m_Error))
            Assert.Equal("", m_Title)
        End Sub

        <Fact>
        Public Sub AnEmptyKeyIsRefusedAndTheEventsSaySo()
            Dim key As String = ""
            m_Checker = New LicenseChecker()

            ' The same empty key goes to Verify and then to WriteKeys. Each call raises its own
            ' event, which is checked right after that call.
            m_Checker.Verify("Jane Doe", key)
            Assert.Equal(key, m_Key)
            Assert.Equal(CInt(PrintHelpers.ErrorKind.Unregistered), CInt(m_Code))

            m_Checker.WriteKeys("Jane Doe", key)
            Assert.Equal(PrintHelpers.ErrorKind.Unregistered, m_Result)
        End Sub

    End Class

End Namespace
