Imports CodePrinting

Namespace CodePrintingTests

    Public Class LicenseCheckerTests

        Private WithEvents m_Checker As LicenseChecker
        Private m_Code As PrintHelpers.ErrorCode = PrintHelpers.ErrorCode.ErrorCodeSix006
        Private m_Result As PrintHelpers.ErrorKind = PrintHelpers.ErrorKind.ErrorSix006
        Private m_Key As String

        Private Sub OnChecked(ByRef code As PrintHelpers.ErrorCode) Handles m_Checker.RegistrationChecked
            m_Code = code
        End Sub

        Private Sub OnKey(ByRef key As String) Handles m_Checker.KeyNotification
            m_Key = key
        End Sub

        Private Sub OnResult(ByRef result As PrintHelpers.ErrorKind) Handles m_Checker.RegisteredResult
            m_Result = result
        End Sub

        <Fact>
        Public Sub AnEmptyKeyIsRefusedAndTheEventsSaySo()
            Dim key As String = ""
            m_Checker = New LicenseChecker()

            m_Checker.Verify("Jane Doe", key)
            Assert.Equal(key, m_Key)
            Assert.Equal(CInt(PrintHelpers.ErrorKind.Unregistered), CInt(m_Code))

            m_Checker.WriteKeys("Jane Doe", key)
            Assert.Equal(PrintHelpers.ErrorKind.Unregistered, m_Result)
        End Sub

    End Class

End Namespace
