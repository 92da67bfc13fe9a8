' Hosts a print preview window that restores its last position and zoom, drives the embedded
' preview control from toolbar buttons and a zoom combo box, and saves those settings on close.
' ContentRendered fills the zoom combo and syncs it to the stored zoom through SetZoomCombo.
' Changes raised by the preview pane flow back into PrintHelpers.Config and the combo, while user
' picks in the combo flow into the control. The flag m_bOnPageChanging keeps those two paths from
' feeding each other. Closing is refused until the PreviewReady handler has set
' PrintHelpers.IsCancelled, and while the pane is busy.
#Region "Imports..."

Imports System.ComponentModel
Imports C1.Win.C1Preview
Imports CodePrinting
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
#End Region

Namespace VBAcodePrint

Partial Friend Class winPrintPreview
	Inherits System.Windows.Window
	Implements System.IDisposable

	Private Const COMPONENT_NAME As String = "winPrintPreview"

	Private WithEvents m_S1PrintPreviewControl As BelveNex.PrintPreview.S1PrintPreviewControl
	Private WithEvents _printPreviewPane As C1PreviewPane
	''' <summary>
	''' True only while the pane's PropertyChanged handler runs, so combo selections made by
	''' SetZoomCombo there are not applied back to the preview control.
	''' </summary>
	Private m_bOnPageChanging As Boolean

	Friend Delegate Sub ReadyHandler()
	''' <summary>
	''' Raised once the preview control reports PreviewReady, after the navigation buttons have been
	''' enabled for the current page.
	''' </summary>
	Friend Event Ready As ReadyHandler

	Friend Sub New()
		InitializeComponent()
	End Sub

#Region " Form Events..."

	Private Sub winPrintPreview_ContentRendered(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.ContentRendered

		Dim sProcName As String = "winPrintPreview_ContentRendered"

		Try

			PrintHelpers.Log.SetContext(EmbeddedStringTable.GetString(29411), EmbeddedStringTable.GetString(29442), "")

			PrintHelpers.IsPreviewActive = False
			'------------Read params here, setting window size
			Dim aList() As String = Split(PrintHelpers.Config.Preview.LastPreviewSize & EmbeddedStringTable.GetString(5212), EmbeddedStringTable.GetString(5212))
			If aList.Length > 3 Then
				Me.Left = Double.Parse(aList(0), System.Globalization.CultureInfo.InvariantCulture)
				Me.Top = Double.Parse(aList(1), System.Globalization.CultureInfo.InvariantCulture)
				Me.Height = Double.Parse(aList(2), System.Globalization.CultureInfo.InvariantCulture)
				Me.Width = Double.Parse(aList(3), System.Globalization.CultureInfo.InvariantCulture)
				'  Try to force the window on the screen, since in some cases (save from windowed modus with printing setup from external monitor, Me.Left and Me.Top may be way off
				If Me.Left < 0 Then Me.Left = 0
				If Me.Top < 0 Then Me.Top = 0
				' A stored height or width under 200 is replaced by a default rather than kept, so
				' a collapsed window cannot be restored.
				If Me.Height < 200 Then Me.Height = 400
				If Me.Width < 200 Then Me.Width = 500
			End If

			' Both fields are WithEvents, so assigning them here hooks PreviewReady and the pane's
			' PropertyChanged handler; nothing is handled before this point.
			m_S1PrintPreviewControl = S1PrintPreviewControl
			_printPreviewPane = m_S1PrintPreviewControl.PreviewPane

			Dim cboItem As ComboBoxItem
			With cboZoom
				'  Manually set required zoom factors
				cboItem = New ComboBoxItem
				' Numeric tags are zoom factors, where 1 means 100 %. The zoom mode items further
				' down carry ZoomModeEnum tags, and SelectionChanged and SetZoomCombo tell the two
				' kinds apart by the tag type.
				cboItem.Tag = 4
				cboItem.Content = "400 %"
				.Items.Add(cboItem)
				'  Manually set required zoom factors
				cboItem = New ComboBoxItem
				cboItem.Tag = 2
				cboItem.Content = "200 %"
				.Items.Add(cboItem)
				'  Manually set required zoom factors
				cboItem = New ComboBoxItem
				cboItem.Tag = 1
				cboItem.Content = "100 %"
				.Items.Add(cboItem)
				cboItem = New ComboBoxItem
				cboItem.Tag = 0.75
				cboItem.Content = "75 %"
				.Items.Add(cboItem)
				'  Manually set required zoom factors
				cboItem = New ComboBoxItem
				cboItem.Tag = 0.5
				cboItem.Content = "50 %"
				.Items.Add(cboItem)
				'  Manually set required zoom factors
				cboItem = New ComboBoxItem
				cboItem.Tag = 0.25
				cboItem.Content = "25 %"
				.Items.Add(cboItem)
				'  Manually set required zoom modes: they may already be contained in the combobox
				cboItem = New ComboBoxItem
				cboItem.Tag = ZoomModeEnum.ActualSize
				cboItem.Content = "ActualSize"
				.Items.Add(cboItem)
				cboItem = New ComboBoxItem
				cboItem.Tag = ZoomModeEnum.FitToHeight
				cboItem.Content = "FitToHeight"
				.Items.Add(cboItem)
				cboItem = New ComboBoxItem
				cboItem.Tag = ZoomModeEnum.FitToPage
				cboItem.Content = "FitToPage"
				.Items.Add(cboItem)
				cboItem = New ComboBoxItem
				cboItem.Tag = ZoomModeEnum.FitToWidth
				cboItem.Content = "FitToWidth"
				.Items.Add(cboItem)
			End With
			' Saving and printing from the toolbar are enabled only in debug mode.
			tbSave.IsEnabled = PrintHelpers.IsDebugMode
			tbPrint.IsEnabled = PrintHelpers.IsDebugMode

			' Selects the combo entry matching the stored zoom, possibly adding a new factor
			' entry; the flag is false here, so the selection is also applied to the control.
			SetZoomCombo()
			m_bOnPageChanging = False

			Me.ucWindowTitle.Version = PrintHelpers.ReportTitle

		Catch ex As Exception
			PrintHelpers.ReportException(ex, sProcName)
		End Try
	End Sub

	Private Sub cboZoom_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboZoom.SelectionChanged

		Dim cbi As ComboBoxItem = CType(cboZoom.SelectedItem, ComboBoxItem)

		' Skipped while the pane's PropertyChanged handler is resyncing the combo, so the
		' control's own change is not applied again.
		If Not m_bOnPageChanging Then

			' Remember zoom on action
			If TypeOf cbi.Tag Is ZoomModeEnum Then
				m_S1PrintPreviewControl.ZoomMode = CType(cbi.Tag, ZoomModeEnum)
			Else
				' A numeric tag is converted to text and matched against the six preset factors. A
				' factor added later by SetZoomCombo matches none of them, so the control's zoom
				' is left as it is.
				Select Case CStr(cbi.Tag)
					Case 4
						m_S1PrintPreviewControl.ZoomMode = ZoomModeEnum.ZoomFactor
						m_S1PrintPreviewControl.ZoomFactor = 4
					Case 2
						m_S1PrintPreviewControl.ZoomMode = ZoomModeEnum.ZoomFactor
						m_S1PrintPreviewControl.ZoomFactor = 2
					Case 1
						m_S1PrintPreviewControl.ZoomMode = ZoomModeEnum.ZoomFactor
						m_S1PrintPreviewControl.ZoomFactor = 1
					Case 0.75
						m_S1PrintPreviewControl.ZoomMode = ZoomModeEnum.ZoomFactor
						m_S1PrintPreviewControl.ZoomFactor = 0.75
					Case 0.5
						m_S1PrintPreviewControl.ZoomMode = ZoomModeEnum.ZoomFactor
						m_S1PrintPreviewControl.ZoomFactor = 0.5
					Case 0.25
						m_S1PrintPreviewControl.ZoomMode = ZoomModeEnum.ZoomFactor
						m_S1PrintPreviewControl.ZoomFactor = 0.25
				End Select
			End If
			' Both branches store the control's current factor and mode, so the config mirrors the
			' control even when no case above matched.
			If m_S1PrintPreviewControl.ZoomMode = ZoomModeEnum.ZoomFactor Then
				PrintHelpers.Config.Preview.ZoomFactor = m_S1PrintPreviewControl.ZoomFactor
				PrintHelpers.Config.Preview.ZoomMode = ZoomModeEnum.ZoomFactor
			Else
				PrintHelpers.Config.Preview.ZoomFactor = m_S1PrintPreviewControl.ZoomFactor
				PrintHelpers.Config.Preview.ZoomMode = m_S1PrintPreviewControl.ZoomMode
			End If
		End If

	End Sub

	Private Sub winPrintPreview_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

		' Closing is cancelled while the pane is busy. It is also cancelled, with a beep, until
		' OnPreviewReady has set IsCancelled to True.
		If Not m_S1PrintPreviewControl Is Nothing Then
			If m_S1PrintPreviewControl.PreviewPane.Busy Then
				e.Cancel = True
			ElseIf PrintHelpers.IsCancelled Then

				' Remember last zoom settings
				PrintHelpers.Config.Preview.LastPreviewSize = Me.Left.ToString(System.Globalization.CultureInfo.InvariantCulture) & EmbeddedStringTable.GetString(5212) & Me.Top.ToString(System.Globalization.CultureInfo.InvariantCulture) & EmbeddedStringTable.GetString(5212) & Me.Height.ToString(System.Globalization.CultureInfo.InvariantCulture) & EmbeddedStringTable.GetString(5212) & Me.Width.ToString(System.Globalization.CultureInfo.InvariantCulture)

				PrintHelpers.Config.Preview.ZoomMode = m_S1PrintPreviewControl.ZoomMode
				PrintHelpers.Config.Preview.ZoomFactor = m_S1PrintPreviewControl.ZoomFactor
				PrintHelpers.Config.Preview.OutlineWidth = m_S1PrintPreviewControl.PreviewOutlineTabWidth

				' Detaches the document before the settings are written and the window goes away.
				m_S1PrintPreviewControl.Document = Nothing

				PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(29632))
				PrintHelpers.Config.SaveSettingsToFile("", "")
				PrintHelpers.Log.LogMessage(EmbeddedStringTable.GetString(29695))
			Else
				Beep()
				e.Cancel = True
			End If
		End If
	End Sub

	Private Sub tbPageLayoutFacing_click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		' Showing two (or more) pages on screen together, normaly side by side: comic strip 
		m_S1PrintPreviewControl.PreviewPane.PageLayout = PageLayoutEnum.Facing
		' Facing layout is combined with continuous scrolling.
		m_S1PrintPreviewControl.PreviewPane.Continuous = True
	End Sub

	Private Sub tbPageLayoutContinous_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		' Only switches scrolling mode; the current page layout, Normal or Facing, is kept.
		m_S1PrintPreviewControl.PreviewPane.Continuous = True
	End Sub

	Private Sub tbPageLayoutNormal_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		m_S1PrintPreviewControl.PreviewPane.PageLayout = PageLayoutEnum.Normal
		m_S1PrintPreviewControl.PreviewPane.Continuous = False
	End Sub

	Private Sub OnPreviewReady() Handles m_S1PrintPreviewControl.PreviewReady
		' Marks the preview as finished so the Closing handler will let the window close.
		PrintHelpers.IsCancelled = True

		' StartPageIdx is zero based. For example, index 0 of 3 pages gives page 1, which disables
		' First and Previous and enables Next and Last.
		Dim currPage As Integer = _printPreviewPane.StartPageIdx + 1
		Dim pagesCount As Integer = _printPreviewPane.Pages.Count

		tbFirstPage.IsEnabled = (currPage > 1)
		tbPreviousPage.IsEnabled = (currPage > 1)
		tbNextPage.IsEnabled = (currPage < pagesCount)
		tbLastPage.IsEnabled = (currPage < pagesCount)

		RaiseEvent Ready()
	End Sub

	Private Sub tbZoomIn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		' The returned Boolean is not used. The combo resync relies on the config having been
		' updated by the pane's PropertyChanged handler.
		Dim bGoOn As Boolean = m_S1PrintPreviewControl.PreviewPane.DoZoomIn
		SetZoomCombo()
	End Sub

	Private Sub tbZoomOut_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		Dim bGoOn As Boolean = m_S1PrintPreviewControl.PreviewPane.DoZoomOut
		SetZoomCombo()
	End Sub

	Private Sub tbSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		m_S1PrintPreviewControl.Save("")
	End Sub

	Private Sub tbPrint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		m_S1PrintPreviewControl.Print(True)
	End Sub

	Private Sub tbFirstPage_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
		m_S1PrintPreviewControl.PreviewPane.DoScrollTop()
	End Sub

	Private Sub tbPreviousPage_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
		Dim bGoOn As Boolean = m_S1PrintPreviewControl.PreviewPane.DoGoPreviousPage
		SetZoomCombo()
	End Sub

	Private Sub tbNextPage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		Dim bGoOn As Boolean = m_S1PrintPreviewControl.PreviewPane.DoGoNextPage
		SetZoomCombo()
	End Sub

	Private Sub tbLastPage_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
		m_S1PrintPreviewControl.PreviewPane.DoScrollBottom()
		SetZoomCombo()
	End Sub

	''' <summary>
	''' Set the zoom factor in the combobox, find it or add it in the combo
	''' </summary>
	''' <remarks></remarks>
	Private Sub SetZoomCombo()

		Dim bIsFound As Boolean = False
		Dim cbi As ComboBoxItem

		If PrintHelpers.Config.Preview.ZoomMode = ZoomModeEnum.ZoomFactor Then
			For Each cbi In cboZoom.Items
				If cbi.Tag = PrintHelpers.Config.Preview.ZoomFactor Then
					cboZoom.SelectedItem = cbi
					bIsFound = True
					Exit For
				End If
			Next cbi

			If Not bIsFound Then
				Dim cbiList As New SortedList(Of String, ComboBoxItem)
				Dim cbiNew As New ComboBoxItem

				cbiNew.Tag = PrintHelpers.Config.Preview.ZoomFactor
				' For example, a factor of 1.5 gets the label "150 %".
				cbiNew.Content = (CStr(PrintHelpers.Config.Preview.ZoomFactor * 100) & " %")
				cbi = cbiNew
				cboZoom.Items.Add(cbi)

				' Build sorted list
				For Each cbi In cboZoom.Items
					If TypeOf cbi.Tag Is ZoomModeEnum Then
						If cbi.Tag = ZoomModeEnum.ActualSize Then
							cbiList.Add("ActualSize", cbi)
						ElseIf cbi.Tag = ZoomModeEnum.FitToHeight Then
							cbiList.Add("FitToHeight", cbi)
						ElseIf cbi.Tag = ZoomModeEnum.FitToPage Then
							cbiList.Add("FitToPage", cbi)
						ElseIf cbi.Tag = ZoomModeEnum.FitToWidth Then
							cbiList.Add("FitToWidth", cbi)
						End If
					Else
						cbiList.Add(cbi.Tag.ToString, cbi)
					End If
				Next cbi

				' Clear and sort
				cboZoom.Items.Clear()
				For i As Integer = 0 To cbiList.Count - 1
					cbi = cbiList(cbiList.Keys(i))
					If TypeOf cbi.Tag Is ZoomModeEnum Then
						If cbi.Tag = ZoomModeEnum.ActualSize Then
							cbi.Content = "ActualSize"
						ElseIf cbi.Tag = ZoomModeEnum.FitToHeight Then
							cbi.Content = "FitToHeight"
						ElseIf cbi.Tag = ZoomModeEnum.FitToPage Then
							cbi.Content = "FitToPage"
						ElseIf cbi.Tag = ZoomModeEnum.FitToWidth Then
							cbi.Content = "FitToWidth"
						End If
					Else
						cbi.Content = cbi.Tag * 100 & " %"
					End If
					cboZoom.Items.Add(cbi)
				Next
				' Selects the newly added factor, not whatever item ended up first after the
				' rebuild.
				cboZoom.SelectedItem = cbiNew
			End If
		Else   ' zoommode
			For Each cbi In cboZoom.Items
				If cbi.Tag = PrintHelpers.Config.Preview.ZoomMode Then
					cboZoom.SelectedItem = cbi
					bIsFound = True
					Exit For
				End If
			Next cbi
		End If
	End Sub

	Private Sub m_PrintPreviewPane_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _printPreviewPane.PropertyChanged

		' Set for the whole handler so that SetZoomCombo's selection changes are ignored by
		' cboZoom_SelectionChanged; it is reset at the end.
		m_bOnPageChanging = True
		Select Case e.PropertyName

			Case "StartPageIdx", "EndPageIdx"
				Dim pageNo As Integer = _printPreviewPane.StartPageIdx + 1
				Dim pagesCount As Integer = _printPreviewPane.Pages.Count

				' The page caption format comes from the string table, filled with the one-based
				' page number and the page count.
				txtPage.Text = String.Format(EmbeddedStringTable.GetString(29790), pageNo, pagesCount)

				tbFirstPage.IsEnabled = (pageNo > 1)
				tbPreviousPage.IsEnabled = (pageNo > 1)
				tbNextPage.IsEnabled = (pageNo < pagesCount)
				tbLastPage.IsEnabled = (pageNo < pagesCount)

			Case "ZoomMode"
				' Mode and factor are both copied on either change, so the config always holds a
				' matching pair before the combo is synced.
				PrintHelpers.Config.Preview.ZoomMode = _printPreviewPane.ZoomMode
				PrintHelpers.Config.Preview.ZoomFactor = _printPreviewPane.ZoomFactor
				SetZoomCombo()

			Case "ZoomFactor"
				PrintHelpers.Config.Preview.ZoomMode = _printPreviewPane.ZoomMode
				PrintHelpers.Config.Preview.ZoomFactor = _printPreviewPane.ZoomFactor
				SetZoomCombo()

		End Select
		m_bOnPageChanging = False
	End Sub

#End Region

#Region " Disposing..."

	Private m_disposed As Boolean

	Protected Overridable Sub ReleaseResources(ByVal disposing As Boolean)

		' References are cleared only on the first call and only when disposing; the flag is set
		' on every call.
		If (Not Me.m_disposed) Then
			If (disposing) Then
				Me.m_S1PrintPreviewControl = Nothing
			End If
		End If
		Me.m_disposed = True
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		ReleaseResources(True)

	End Sub

#End Region

End Class

End Namespace
