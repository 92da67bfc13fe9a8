' A plain record of one VBA component's name, type, display name and VBComponent object.
Imports BelveNexTools.Interop.VBAExtensibility

Namespace CodePrinting
Friend Class ComponentInfo
    Friend ComponentName As String
    Friend ComponentType As vbext_ComponentType
    Friend DisplayName As String
    Friend Component As VBComponent
End Class
End Namespace
