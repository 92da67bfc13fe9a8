' Writes timestamped trace lines to a text file in the temp folder, joining a module name, title
' and description, but only while a boolean switch is on. Configure stores the name and title and
' logs the first description. Later Log calls or Message sets reuse them and replace the stored
' description. Dispose closes the listener.
Namespace ResourceHelpers
Friend Class TraceLogger
    Implements IDisposable

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in ReleaseResources(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        ReleaseResources(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ' declare fields
    Dim m_Switch As BooleanSwitch
    Dim m_ErrorReportingSwitch As TraceSwitch
    Dim m_ModuleName As String
    Dim m_ModuleTitle As String
    Dim m_ModuleDescription As String
    Dim m_Listener As TextWriterTraceListener

    Friend Sub New()
        ' The file name is the assembly name plus a resource suffix, so instances in one
        ' application share this path.
        m_Listener = New TextWriterTraceListener( _
            System.IO.Path.Combine(System.IO.Path.GetTempPath, _
                                   My.Application.Info.AssemblyName & StringResources.GetString(3372)))
        m_Switch = New BooleanSwitch(StringResources.GetString(3381), _
                StringResources.GetString(3392))
        m_ErrorReportingSwitch = New TraceSwitch(StringResources.GetString(3477), _
                StringResources.GetString(3498))
    End Sub

    Friend Sub Configure(ByVal a_ModuleName As String, ByVal a_ModuleTitle As String, Optional ByVal a_ModuleDescription As String = "")
        m_ModuleName = a_ModuleName
        m_ModuleTitle = a_ModuleTitle
        m_ModuleDescription = a_ModuleDescription
        ' Run Configure before Log; otherwise name and title are Nothing and concatenate as empty
        ' text.
        Log(a_ModuleDescription)
    End Sub
    Friend Sub Log(ByVal a_ModuleDescription As String)
        m_ModuleDescription = a_ModuleDescription
        ' When the switch is off, the description is still stored but nothing is written.
        If m_Switch.Enabled Then
            m_Listener.WriteLine(Now & StringResources.GetString(2697) & m_ModuleName & StringResources.GetString(3362) & m_ModuleTitle & StringResources.GetString(3367) & a_ModuleDescription)

        End If
    End Sub
    Public WriteOnly Property LoggingEnabled() As Boolean
        Set(ByVal Value As Boolean)
            m_Switch.Enabled = Value
        End Set
    End Property
    Public Property Message() As String
        Get
            Return m_ModuleDescription
        End Get
        Set(ByVal Value As String)
            m_ModuleDescription = Value
            Log(Message)
        End Set
    End Property

    Protected Overridable Sub ReleaseResources(ByVal disposing As Boolean)
        ' Clearing the field lets a second Dispose skip closing the listener again.
        If disposing Then
            ' dispose managed resources
            If m_Listener IsNot Nothing Then
                m_Listener.Close()
                m_Listener.Dispose()
                m_Listener = Nothing
            End If
        End If
    End Sub
End Class
End Namespace
