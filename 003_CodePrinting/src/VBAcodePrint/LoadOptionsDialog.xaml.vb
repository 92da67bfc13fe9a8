' A small dialog that picks a file and applies it through an AttributeSynchronizer, copying it
' into the path that PrintHelpers.CreateDetailsPath returns. The Loaded handler localizes the
' controls, ticks the default-options box and creates the synchronizer, so Apply depends on the
' window having loaded first. Apply sets DialogResult to True only when SyncFiles reports success,
' and Close reports False. A left-button press anywhere on the window drags it through Win32
' messages, and Dispose drops the synchronizer reference.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.IO
Imports CodePrinting

#End Region

Namespace VBAcodePrint
  Partial Class LoadOptionsDialog
#Region "Implements"

    Implements IDisposable
#End Region

#Region "Win API Methods"

    ''' <summary>
    ''' WM_NCLBUTTONDOWN combined with HT_CAPTION tells Windows the left button went down on a title
    ''' bar, so the system runs its usual window drag.
    ''' </summary>
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const HT_CAPTION As Integer = &H2

    <DllImportAttribute("user32.dll")> _
    Friend Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    <DllImportAttribute("user32.dll")> _
    Friend Shared Function ReleaseCapture() As Boolean
    End Function

#End Region

#Region "Class Variables"

    Private _strWindowTitle As String = EmbeddedStringTable.GetString(13399)

#End Region

#Region "Constructor"

    Friend Sub New()

      ' This call is required by the designer.
      InitializeComponent()

      ' Add any initialization after the InitializeComponent() call.

    End Sub

#End Region

#Region "Properties"

    Private WithEvents _objRestoreOptions As AttributeSynchronizer

#End Region

#Region "Window Events"

    ''' <summary>
    ''' Releasing capture first lets the system take over the mouse, so a left press anywhere on the
    ''' window moves it; other buttons are ignored.
    ''' </summary>
    Private Sub Window_MouseDown(ByVal sender As System.Object, ByVal e As MouseButtonEventArgs) Handles MyBase.MouseDown
      If e.LeftButton = MouseButtonState.Pressed Then
        ReleaseCapture()
        ' The HwndSource supplies the native handle that SendMessage needs.
        Dim currentWindow As HwndSource = CType(PresentationSource.FromVisual(Me), HwndSource)
        SendMessage(currentWindow.Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
      End If
    End Sub

    Friend WithEvents picFormTitle As System.Windows.Forms.PictureBox

    Private Sub LocalizeControls()

      ' Only the controls in this array are passed to the shared label helper.
      PrintHelpers.Labels.ApplyToControls(Me, New Object() {grpLoadOptions, lblFilename, chkLoadDefaultOptions, btnBrowse, btnApply, btnClose})

    End Sub

    Private Sub win_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Loaded
      ' get options for users to restore

      LocalizeControls()

      chkLoadDefaultOptions.IsChecked = True

      ' The synchronizer is created here rather than in the constructor, so Apply relies on Loaded
      ' having already run.
      _objRestoreOptions = New AttributeSynchronizer()

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
      ' This reports cancellation to the code that called ShowDialog.
      Me.DialogResult = False

      Me.Close()

    End Sub

    Private Sub btnApply_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
      ' `And` evaluates both sides; a blank, whitespace-only or missing path goes to the error
      ' message in the Else branch.
      If txtFilename.Text.Trim <> "" And File.Exists(txtFilename.Text) Then
        Try
          If txtFilename.Text.Trim = "" Then
            PrintHelpers.ShowMessage(EmbeddedStringTable.GetString(28287), EmbeddedStringTable.GetString(28300), MsgBoxStyle.Information)
            txtFilename.Focus()
          Else
            ' The chosen file is the source and the details path is the target; when SyncFiles
            ' returns False the dialog stays open with no message.
            If _objRestoreOptions.SyncFiles(txtFilename.Text, PrintHelpers.CreateDetailsPath()) Then
              Me.DialogResult = True
            End If
          End If
        Catch ex As Exception
          ' The message includes the typed path and the full exception text, then focus returns to
          ' the path box so it can be corrected.
          PrintHelpers.ShowMessage(String.Format(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.Common, EmbeddedStringTable.GetString(28397)), txtFilename.Text, ex.ToString), "", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground)
          txtFilename.Focus()
        End Try
      Else
        PrintHelpers.ShowMessage(String.Format(PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.Common, EmbeddedStringTable.GetString(28410)), txtFilename.Text), "", MsgBoxStyle.Critical)
        txtFilename.Focus()
      End If

    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As RoutedEventArgs)
      Dim strFilename As String = ""
      Dim objOFD As Microsoft.Win32.OpenFileDialog

      Try
        ' This sets the log context so any failure in the picker is reported against this window.
        PrintHelpers.Log.SetContext(_strWindowTitle, EmbeddedStringTable.GetString(28423), "")

        'Set Filters
        objOFD = New Microsoft.Win32.OpenFileDialog

        With objOFD
          .Filter = PrintHelpers.Labels.ReadText(PrintHelpers.LabelKey.Common, EmbeddedStringTable.GetString(28454))
          ' FilterIndex is 1-based, so 2 selects the second description/pattern pair in the filter
          ' string.
          .FilterIndex = 2
          .DefaultExt = EmbeddedStringTable.GetString(25610)
          .CheckFileExists = True
          .FileName = EmbeddedStringTable.GetString(28467)
          ' ShowDialog returns a nullable Boolean; the path box is updated only when the user
          ' confirms, and cancelling leaves it unchanged.
          If .ShowDialog Then
            txtFilename.Text = .FileName
          End If
        End With

      Catch ex As Exception
        PrintHelpers.ReportException(ex, strFilename)
      End Try

    End Sub

    Private Sub chkLoadDefaultOptions_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
      ' When ticked, the path box is filled from CreateSourcePath; when unticked, it is cleared,
      ' so the user must type or browse for a file.
      If chkLoadDefaultOptions.IsChecked Then
        txtFilename.Text = PrintHelpers.CreateSourcePath()
        txtFilename.IsEnabled = True
        btnBrowse.IsEnabled = True
      Else
        txtFilename.Text = ""
        txtFilename.IsEnabled = True
        btnBrowse.IsEnabled = True
      End If
    End Sub

#End Region

#Region "Supporting IDisposable"

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub ReleaseResources(ByVal disposing As Boolean)
      ' Only the first call clears the reference; later calls just set the flag again.
      If Not Me.disposedValue Then
        If disposing Then
          _objRestoreOptions = Nothing
        End If
      End If
      Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    Public Sub Dispose() Implements IDisposable.Dispose
      ' No finalizer calls ReleaseResources, so disposing is True here.
      ReleaseResources(True)
    End Sub

#End Region

#End Region

  End Class
End Namespace
