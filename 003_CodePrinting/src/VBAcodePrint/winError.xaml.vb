Namespace VBAcodePrint
Partial Class ErrorReportWindow
End Class
End Namespace
