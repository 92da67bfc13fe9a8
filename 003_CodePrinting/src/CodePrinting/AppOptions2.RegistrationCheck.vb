' Handles the RegistrationChecked event by converting the ByRef code to an error kind, passing it
' to SetRegistrationState, and storing the converted kind back into Code.
Option Strict Off
Option Explicit On

Imports System.Windows

Namespace CodePrinting
Partial Friend Class AppOptions2
    Private Sub ProcessRefParameter(ByRef Code As PrintHelpers.ErrorCode) Handles CheckRegistration.RegistrationChecked
        Dim Kind As PrintHelpers.ErrorKind = CType(Code, PrintHelpers.ErrorKind)
        SetRegistrationState(Kind)
        Code = CType(Kind, PrintHelpers.ErrorCode)
    End Sub
End Class

End Namespace
