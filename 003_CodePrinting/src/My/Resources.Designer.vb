Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>The plain strings of My/Resources.resx (the error report's mail parts).</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("VBAcodePrint.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property error_topic() As String
            Get
                Return ResourceManager.GetString("error_topic")
            End Get
        End Property

        Friend ReadOnly Property error_address() As String
            Get
                Return ResourceManager.GetString("error_address")
            End Get
        End Property

        Friend ReadOnly Property error_subject_param() As String
            Get
                Return ResourceManager.GetString("error_subject_param")
            End Get
        End Property

        Friend ReadOnly Property error_body() As String
            Get
                Return ResourceManager.GetString("error_body")
            End Get
        End Property

        Friend ReadOnly Property error_sending_message() As String
            Get
                Return ResourceManager.GetString("error_sending_message")
            End Get
        End Property

        Friend ReadOnly Property error_subject() As String
            Get
                Return ResourceManager.GetString("error_subject")
            End Get
        End Property

        Friend ReadOnly Property error_subject_version() As String
            Get
                Return ResourceManager.GetString("error_subject_version")
            End Get
        End Property

        Friend ReadOnly Property error_message() As String
            Get
                Return ResourceManager.GetString("error_message")
            End Get
        End Property

        Friend ReadOnly Property error_additional() As String
            Get
                Return ResourceManager.GetString("error_additional")
            End Get
        End Property

        Friend ReadOnly Property error_stack() As String
            Get
                Return ResourceManager.GetString("error_stack")
            End Get
        End Property

    End Module
End Namespace
