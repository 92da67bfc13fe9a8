Imports System.Runtime.CompilerServices
Imports BelveNexTools.Interop.VBAExtensibility

Namespace BelveNex.VBEditor

''' <summary>
''' The program that hosts the VBA editor.
''' </summary>
Public Interface IHostApplication
    ''' <summary>The host's product name and version, separated by a space.</summary>
    Function Version() As String
End Interface

''' <summary>
''' The host is the process the editor runs in; its name and version come from its main module.
''' </summary>
Friend Class ProcessHostApplication
    Implements IHostApplication

    Public Function Version() As String Implements IHostApplication.Version
        Dim info As FileVersionInfo = Process.GetCurrentProcess().MainModule.FileVersionInfo
        Return Trim(info.ProductName & " " & info.ProductVersion)
    End Function
End Class

End Namespace

Namespace BelveNex.VBEditor.Extensions

Public Module VBEExtensions
    ''' <summary>The program that hosts this editor.</summary>
    <Extension()>
    Public Function HostApplication(ByVal vbe As VBE) As IHostApplication
        Return New ProcessHostApplication()
    End Function
End Module

End Namespace
