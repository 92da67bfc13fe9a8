' Implements a COM add-in for the VBA editor that prepares the shared CodePrinting state when the
' host connects and releases it when the host disconnects. OnConnection creates the shared logger
' and stores the VBE reference in PrintHelpers, then calls startup for startup and after-startup
' loads. Startup builds the options, localizer and culture switcher, makes sure the details file
' exists or matches the source, loads the print settings and starts the resource manager.
' OnDisconnection releases the same PrintHelpers members. Both handlers expect PrintHelpers.Log to
' have been created first, since they write to it throughout.
#Region "Imports statements"
Imports BelveNexTools.Interop.Extensibility
Imports BelveNexTools.Interop.Office
Imports InteropVBA = BelveNexTools.Interop.VBAExtensibility
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.IO
Imports CodePrinting
#End Region

Namespace VBAcodePrint
	''' <summary>
	''' The ProgId and Guid identify this class to COM so the host can create it by name, and
	''' ComVisible exposes it to COM.
	''' </summary>
	<ProgId("VBAcodePrint.Connect"), Guid("1D0BC2AE-C5AD-47F5-959C-D97C489EED9A"), ComVisible(True)> _
	Public Class Connect
		Implements IDTExtensibility2

#Region " Variable Declaration "

		''' <summary>
		''' Read once in the constructor and passed as the context name to every SetContext call.
		''' </summary>
		Private ReadOnly addInName As String
		''' <summary>
		''' Created in startup and released on disconnection, but only when the user closes the
		''' add-in or the host shuts down.
		''' </summary>
		Private resourceManager As CodePrinting.PrintAddIn
		Private window As CodePrinting.PrintHelpers.ErrorKind
		Private filename As String

#End Region

		Public Sub New()
			addInName = EmbeddedStringTable.GetString(7130)
		End Sub

		''' <summary>
		''' Left empty because the interface requires all five handlers; only connection and
		''' disconnection do any work here.
		''' </summary>
		Sub OnBeginShutdown(ByRef custom As Array) Implements IDTExtensibility2.OnBeginShutdown
		End Sub

		Sub OnAddInsUpdate(ByRef custom As Array) Implements IDTExtensibility2.OnAddInsUpdate
		End Sub

		Sub OnStartupComplete(ByRef custom As Array) Implements IDTExtensibility2.OnStartupComplete
		End Sub

		''' <summary> The general connection to the VBA/VBE environment </summary>
		''' <param name="application"></param>
		''' <param name="connectMode"></param>
		''' <param name="addInInst"></param>
		''' <param name="custom"></param>
		Sub OnConnection(
				ByVal application As Object,
				ByVal connectMode As BelveNexTools.Interop.Extensibility.ext_ConnectMode,
				ByVal addInInst As Object,
				ByRef custom As Array) Implements IDTExtensibility2.OnConnection

			Dim msg As String = "Connection"
			Try
				' Configure the log instance
				PrintHelpers.Log = New CodePrinting.Logger        ' initiate new instance
				PrintHelpers.Log.WriteToFile("VBAcodePrint")  ' name of the AddIn
				PrintHelpers.Log.SetContext(addInName, EmbeddedStringTable.GetString(6192), "")

				' The general connection to the VBA/VBE environment
				PrintHelpers.CurrentTarget = application
				' DirectCast throws if the host object is not a VBE; that failure is caught below
				' like any other.
				PrintHelpers.VbeInstance = DirectCast(application, InteropVBA.VBE)

				' Only the startup and after-startup modes run startup; in any other mode only the
				' logger and the VBE reference are set.
				Select Case connectMode
					' ext_cm_Startup - Initial load
					' ext_cm_AfterStartup - Previously toggled off
					Case ext_ConnectMode.ext_cm_AfterStartup, ext_ConnectMode.ext_cm_Startup
						startup()
				End Select

				' Logging
				PrintHelpers.Log.WriteToFile(String.Format(EmbeddedStringTable.GetString(6217), PrintHelpers.IsRunning))

			Catch ex As Exception
				' The full exception text is shown in a message box and is not rethrown.
				System.Windows.MessageBox.Show(ex.ToString())
			End Try

		End Sub

		Private Sub OnDisconnection(
				RemoveMode As BelveNexTools.Interop.Extensibility.ext_DisconnectMode,
				ByRef custom As Array) Implements IDTExtensibility2.OnDisconnection

			Dim msg As String = "Connection"
			Try
				' Logging
				PrintHelpers.Log.SetContext(addInName, EmbeddedStringTable.GetString(6316), "")

				' For any other disconnect mode, PrintHelpers members other than Log keep their
				' values.
				Select Case RemoveMode

					Case ext_DisconnectMode.ext_dm_UserClosed, ext_DisconnectMode.ext_dm_HostShutdown

						' Each release step is guarded by a Nothing check, so disconnecting after
						' a startup that failed partway does not fail on objects that were never
						' created.
						If resourceManager IsNot Nothing Then
							PrintHelpers.Log.WriteToFile(String.Format(EmbeddedStringTable.GetString(6347), EmbeddedStringTable.GetString(6316)))

							resourceManager.Initialize()
							PrintHelpers.Log.WriteToFile(String.Format(EmbeddedStringTable.GetString(6382), EmbeddedStringTable.GetString(6316)))
							resourceManager = Nothing
						End If

						If PrintHelpers.Labels IsNot Nothing Then
							PrintHelpers.Log.WriteToFile(String.Format(EmbeddedStringTable.GetString(6419), EmbeddedStringTable.GetString(6316)))
							PrintHelpers.Labels.Dispose()
							PrintHelpers.Labels = Nothing
							PrintHelpers.Log.WriteToFile(String.Format(EmbeddedStringTable.GetString(6472), EmbeddedStringTable.GetString(6316)))
						End If

						' RestoreUiCulture reverses the ApplyCulture call made in startup before
						' the culture switcher is dropped.
						If PrintHelpers.Document IsNot Nothing Then
							PrintHelpers.Document.RestoreUiCulture()
							PrintHelpers.Document = Nothing
						End If
						PrintHelpers.Config = Nothing

				End Select

			Catch ex As Exception
				System.Windows.Forms.MessageBox.Show(ex.ToString())
			End Try

			' Cleared outside the Try, so it is released even when teardown throws; the next
			' OnConnection creates a new logger.
			PrintHelpers.Log = Nothing
		End Sub

#Region " Helper Functions "

		''' <summary> Startup openings </summary>
		Private Sub startup()

			Dim msg As String = "Connection"
			Try
				' Logging
				PrintHelpers.Log.SetContext(addInName, EmbeddedStringTable.GetString(802), "")
				PrintHelpers.Log.WriteToFile(EmbeddedStringTable.GetString(6527))

				' The wait cursor is reset on every exit path: after a successful load, after a
				' failed localization and in each Catch.
				Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

				' Create the main resource manager of this Addin
				resourceManager = New CodePrinting.PrintAddIn(PrintHelpers.VbeInstance)
				PrintHelpers.IsInitialized = True

				Dim targetPath As String
				' Supplies the title, product name and version used further down for TempFolder
				' and ReportTitle.
				Dim assemblyInfo As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(
				System.Reflection.Assembly.GetExecutingAssembly())	' Re-Open the executing assembly just in case

				' Order matters: options are loaded, the culture is applied, and only then are the
				' labels loaded for that culture's name.
				PrintHelpers.Config = New CodePrinting.AppOptions2
				PrintHelpers.Labels = New CodePrinting.XmlLocalizer
				PrintHelpers.Document = New CodePrinting.CultureSwitcher
				PrintHelpers.Config.LoadOptions()

				PrintHelpers.Document.ApplyCulture(False)
				' If the labels for the current culture cannot be loaded, the user gets a critical
				' message, the add-in is marked not initialized and all later steps are skipped.
				If PrintHelpers.Labels.LoadDocument(PrintHelpers.Document.CultureName, False) Then

					' A missing details file is copied from the source file; an existing one is
					' kept and synchronized only when the root attributes of the two files differ.
					If File.Exists(PrintHelpers.CreateDetailsPath()) Then
						Dim synchronizer As New CodePrinting.AttributeSynchronizer
						Dim detailsAttribute As String = synchronizer.ReadRootAttribute(PrintHelpers.CreateDetailsPath())
						Dim sourceAttribute As String = synchronizer.ReadRootAttribute(PrintHelpers.CreateSourcePath())

						If detailsAttribute <> sourceAttribute Then
							synchronizer.SyncFiles(PrintHelpers.CreateDetailsPath(), PrintHelpers.CreateDetailsPath())
						End If

					Else
						File.Copy(PrintHelpers.CreateSourcePath(), PrintHelpers.CreateDetailsPath())
					End If

					If PrintHelpers.IsInitialized Then
						' When the print settings fail to load, the failure is logged, shown as a
						' critical message and the add-in is marked not initialized.
						If PrintHelpers.Config.LoadPrintSettings() Then

							targetPath = EmbeddedStringTable.GetString(6586)
							Dim title As String
							Dim msg2 As String = EmbeddedStringTable.GetString(6613)
							' Logging is switched on only when the configuration value read here
							' equals the expected string; otherwise Log.Active is left unchanged.
							If PrintHelpers.Config.ReadConfigValue(targetPath, msg2, 0, -1, -1).Equals(EmbeddedStringTable.GetString(6624)) Then PrintHelpers.Log.Active = True
							' IsRunning is True only from here until it is reset after the result
							' is logged.
							PrintHelpers.IsRunning = True
							PrintHelpers.Log.SetContext(addInName, EmbeddedStringTable.GetString(802), "")
							msg = EmbeddedStringTable.GetString(6627)
							' An empty assembly title falls back to the assembly name without its
							' extension.
							If (assemblyInfo.Title.Length > 0) Then

								title = assemblyInfo.Title
							Else

								title = System.IO.Path.GetFileNameWithoutExtension(assemblyInfo.AssemblyName)
							End If
							PrintHelpers.TempFolder = assemblyInfo.ProductName
							PrintHelpers.ReportTitle = (String.Format(EmbeddedStringTable.GetString(6666), assemblyInfo.Version.Major, assemblyInfo.Version.Minor, assemblyInfo.Version.Build,
							assemblyInfo.Version.Revision))
							PrintHelpers.OutputFolder = EmbeddedStringTable.GetString(6697)
							PrintHelpers.Log.LogMessage(PrintHelpers.TempFolder & EmbeddedStringTable.GetString(269) & PrintHelpers.ReportTitle)

							' If TryStartAddIn returns False, the add-in is marked not
							' initialized; either outcome is logged just below.
							If (resourceManager.TryStartAddIn()) Then

								PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(6722))
							Else
								PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(6771))
								PrintHelpers.IsInitialized = False
							End If

						Else
							PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(6828))
							MsgBox(EmbeddedStringTable.GetString(6873), MsgBoxStyle.Critical)
							PrintHelpers.IsInitialized = False
						End If
					End If
					PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(6966) & PrintHelpers.IsInitialized.ToString)

					PrintHelpers.IsRunning = False
					Mouse.OverrideCursor = Nothing

				Else

					PrintHelpers.ShowMessage(String.Format(EmbeddedStringTable.GetString(7033), PrintHelpers.Document.CultureName), "", MsgBoxStyle.Critical)
					PrintHelpers.IsInitialized = False
				End If

				Mouse.OverrideCursor = Nothing

			Catch ex As NullReferenceException
				PrintHelpers.ReportException(ex, PrintHelpers.Log.LastMessage)
				PrintHelpers.IsInitialized = False
				PrintHelpers.IsRunning = False
				Mouse.OverrideCursor = Nothing

			Catch ex As Exception
				PrintHelpers.ReportException(ex, msg)
				PrintHelpers.IsInitialized = False
				PrintHelpers.IsRunning = False
				Mouse.OverrideCursor = Nothing

			End Try

		End Sub
#End Region

	End Class

End Namespace
