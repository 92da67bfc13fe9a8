Imports CodePrinting

Namespace VBAcodePrint
Class ErrorReportWindow
    Inherits System.Windows.Window

#Region "Used for dragging the window (when no title bar)"
    'Used For dragging the window (when no title bar)
    Private Const WM_NCLBUTTONDOWN = &HA1
    Private Const HT_CAPTION = &H2

    Friend Declare Function SendMessage Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Friend Declare Function ReleaseCapture Lib "user32.dll" Alias "ReleaseCapture" () As Boolean

#End Region

    Dim mstrEmailbody As String = ""

    Friend Sub New()

        InitializeComponent()

    End Sub

    Private Sub Window_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
            ReleaseCapture()
            Dim wpfWindow As System.Windows.Interop.HwndSource = System.Windows.PresentationSource.FromVisual(Me)
            Dim win32Handle As System.IntPtr = wpfWindow.Handle
            ' WM_NCLBUTTONDOWN with HT_CAPTION makes Windows treat the click as a press on a title
            ' bar, so it moves the window while the button stays down. ReleaseCapture must run
            ' first, because WPF holds the mouse capture from this press.
            SendMessage(win32Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If

    End Sub

    Private Sub winError_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub FindFilesInFolder()

    End Sub

    Private Function ShellExecute(ByVal fileName As String) As Boolean
        'Wrapper fucntion for executing files without command window popping up

        Dim Process As New Process()
        Process.StartInfo.FileName = fileName
        ' The built string is handed to the shell and opened by the program registered for it.
        ' With UseShellExecute True, RedirectStandardOutput must stay False or Start throws.
        Process.StartInfo.UseShellExecute = True
        Process.StartInfo.RedirectStandardOutput = False
        Process.Start()
        Process.Dispose()
        Return True

    End Function

    Private Sub btnSend_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        'send the bug report message

        Dim subject As String = ""

        Try

            'open dialog and send email
            subject = My.Resources.error_topic & UrlEncode(My.Resources.error_address) & My.Resources.error_subject_param & UrlEncode(txtSubject.Text)
            ' The address, subject and body are encoded so spaces, ampersands and line breaks
            ' cannot split the URL.
            subject = subject & My.Resources.error_body & UrlEncode(txtBody.Text)


            ShellExecute(subject)
        Catch ex As Exception
            PrintHelpers.ShowMessage(String.Format(My.Resources.error_sending_message, ex.Message), "", MsgBoxStyle.Critical)

        End Try

        ' This runs even when sending failed, so the dialog will not appear again.
        PrintHelpers.IsPrintingActive = True

        'close the form when send button clicked
        Me.Close()

    End Sub

    Friend Function UrlEncode(ByVal body As String) As String
        'function to encode a string to escape url char
        Dim i As Integer
        Dim szURLEncoding As String = ""
        Dim char1 As String = ""
        Dim sz As String = ""

        szURLEncoding = Trim(body)
        ' Only ASCII letters and digits pass through; a single-digit hex code is padded, so a tab
        ' becomes "%09" and CR LF becomes "%0D%0A".
        For i = 1 To Len(szURLEncoding)
            char1 = Mid$(szURLEncoding, i, 1)
            Select Case Asc(char1)
                Case Asc("0") To Asc("9"), Asc("a") To Asc("z"), Asc("A") To Asc("Z")
                    ' leave literally
                    sz = sz & char1
                Case 34
                    ' 34 represents a double quote, which is skipped
                Case Else
                    ' change to hexadecimal, one code for each UTF-8 byte of the character
                    For Each utf8Byte As Byte In System.Text.Encoding.UTF8.GetBytes(char1)
                        Dim hexVal As String = Hex(utf8Byte)
                        If hexVal.Length = 1 Then
                            hexVal = "0" & hexVal
                        End If
                        sz = sz & "%" & hexVal
                    Next
            End Select
        Next i

        UrlEncode = sz


    End Function

    Friend Sub ReportError(ByVal objEx As System.Exception, ByVal strAdditional As String)
        'Display a dialog to the user to ask the if they want to send an bug report

        Dim assem As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())

        Dim title As String = ""


        ' After Send has been clicked, IsPrintingActive stays True, so any later call returns here
        ' without logging or showing the dialog.
        If PrintHelpers.IsPrintingActive Then Exit Sub

        If strAdditional Is Nothing Then strAdditional = ""

        'use title not description and check lenght
        If assem.Title.Length > 0 Then
            title = assem.Title
        Else
            title = System.IO.Path.GetFileNameWithoutExtension(assem.AssemblyName)
        End If
        PrintHelpers.TempFolder = assem.AssemblyName

        PrintHelpers.ReportTitle = String.Format("{0}.{1}.{2}.{3}", assem.Version.Major, assem.Version.Minor, assem.Version.Build, assem.Version.Revision)
        Me.ucWindowTitle.Version = PrintHelpers.ReportTitle

        'set the data in the top section
        txtSubject.Text = My.Resources.error_subject & PrintHelpers.TempFolder & My.Resources.error_subject_version & PrintHelpers.ReportTitle

        'now add header detials
        mstrEmailbody = txtSubject.Text & vbNewLine

        'add what we already have in error handler
        If Not objEx Is Nothing Then mstrEmailbody = mstrEmailbody & vbNewLine & My.Resources.error_message & objEx.Message & vbNewLine

        'to take over and add detials
        mstrEmailbody = mstrEmailbody & vbNewLine & My.Resources.error_additional & strAdditional & vbNewLine

        'add stack now if first time
        If Not objEx Is Nothing Then mstrEmailbody = mstrEmailbody & vbNewLine & My.Resources.error_stack & objEx.StackTrace

        txtBody.Text = mstrEmailbody

        ' A logging failure is ignored so the dialog still opens.
        Try
            PrintHelpers.Log.WriteToFile(mstrEmailbody)
        Catch
        End Try

        Dim result As Nullable(Of Boolean) = Me.ShowDialog()


    End Sub

End Class
End Namespace
