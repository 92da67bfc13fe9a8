Option Strict On
Option Explicit On


Namespace VBAcodePrint
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "15.9.0.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property SolutionExplorerWindowPlacement() As SolutionExplorerWindow.WINDOWPLACEMENT
        Get
            Return CType(Me("SolutionExplorerWindowPlacement"), SolutionExplorerWindow.WINDOWPLACEMENT)
        End Get
        Set(value As SolutionExplorerWindow.WINDOWPLACEMENT)
            Me("SolutionExplorerWindowPlacement") = value
        End Set
    End Property
End Class
End Namespace
