' Stand-in for the VBA editor's object model (BelveNexTools.Interop.*), which can't be had here.
Namespace BelveNexTools.Interop.VBAExtensibility
End Namespace
