' A WPF user control for entering a latitude/longitude pair, with N/S and E/W pickers and a popup
' menu for layout, clearing, maps and QR codes. Setting InputStyle or SplitFields updates the menu
' check marks, rebuilds the grid through ArrangeControls, then raises FormatChanged; the menu
' handlers go through those setters. Text box focus loss and picker changes are passed on as
' ValueChanged and TextHasChanged, unless the Updating flag is set. SetAccuracy and ClearAccuracy
' colour the boxes and swap the menu button for a stop button. Lat and Lon are plain stored
' strings that the shown code never copies to or from the text boxes.
Imports DevExpress.Xpf.Core
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media


Namespace Alrevo.Controls
	''' <summary>
	''' DefaultEvent makes ValueChanged the event a designer wires up when the control is
	''' double-clicked.
	''' </summary>
	<DefaultEvent("ValueChanged")> Public Class LocationPanel

		''' <summary>
		''' In split mode this sets how many part boxes each coordinate shows: D shows one, DM shows
		''' two and DMS shows three.
		''' </summary>
		Public Enum eInputStyle
			D = 0
			DM = 1
			DMS = 2
		End Enum

		''' <summary>
		''' The control does nothing with these values except pass one out through MapClicked.
		''' </summary>
		Public Enum eMapType
			Google
			GoogleEarth
			Bing
			MapWindow
		End Enum

		''' <summary>
		''' Raised after every InputStyle or SplitFields assignment, even when the value did not
		''' change.
		''' </summary>
		Public Event FormatChanged(Style As eInputStyle, Split As Boolean)
		Public Event ValueChanged()
		Public Event TextHasChanged(sender As Object, e As EventArgs)
		Public Event MapClicked(MapType As eMapType)
		Public Event QRClicked()
		Public Event StopClicked()
		''' <summary>
		''' While True, the change events are suppressed. It is a plain flag, not a counter, so one
		''' EndUpdate re-enables events after any number of BeginUpdate calls.
		''' </summary>
		Private Updating As Boolean = False

		''' <summary>
		''' The constructor never calls the InputStyle or SplitFields setters, so the XAML decides
		''' the initial check marks and column widths until one of them is assigned.
		''' </summary>
		Private m_InputStyle As eInputStyle = eInputStyle.DMS
		Private m_SplitFields As Boolean = False
		Private m_FieldWidth As Integer = 0
		Private m_Lat As String = ""
		Private m_Lon As String = ""


		<DefaultValue(GetType(eInputStyle), "DMS")> Property InputStyle() As eInputStyle
			Get
				Return m_InputStyle
			End Get
			Set(ByVal Value As eInputStyle)
				m_InputStyle = Value
				' Keeps exactly one of the three style menu items checked.
				Select Case m_InputStyle
					Case eInputStyle.D
						Me.mnuDMS.IsChecked = False
						Me.mnuDM.IsChecked = False
						Me.mnuD.IsChecked = True
					Case eInputStyle.DM
						Me.mnuDMS.IsChecked = False
						Me.mnuDM.IsChecked = True
						Me.mnuD.IsChecked = False
					Case eInputStyle.DMS
						Me.mnuDMS.IsChecked = True
						Me.mnuDM.IsChecked = False
						Me.mnuD.IsChecked = False
				End Select
				' The layout is rebuilt before FormatChanged is raised, so handlers already see
				' the new arrangement.
				ArrangeControls()

				RaiseEvent FormatChanged(m_InputStyle, m_SplitFields)
			End Set
		End Property
		<DefaultValue(False)> Property SplitFields() As Boolean
			Get
				Return m_SplitFields
			End Get
			Set(ByVal Value As Boolean)
				m_SplitFields = Value
				Me.mnuSplit.IsChecked = Value
				ArrangeControls()

				RaiseEvent FormatChanged(m_InputStyle, m_SplitFields)
			End Set
		End Property
		<DefaultValue(0)> Property FieldWidth() As Integer
			Get
				Return m_FieldWidth
			End Get
			Set(ByVal Value As Integer)
				m_FieldWidth = Value
				ArrangeControls()
			End Set
		End Property
		''' <summary>
		''' The setter only stores the string. HasCoordinates reads it, and ClearLat resets it to
		''' "".
		''' </summary>
		Public Property Lat As String
			Set(value As String)
				m_Lat = value
			End Set
			Get
				Return m_Lat
			End Get
		End Property
		Public Property Lon As String
			Set(value As String)
				m_Lon = value
			End Set
			Get
				Return m_Lon
			End Get
		End Property

		Public Sub New()
			' This call is required by the designer.
			InitializeComponent()
			' Skipped in the designer so the design surface does not depend on the running
			' application's PopupStyle resource.
			If Not (DesignerProperties.GetIsInDesignMode(Me)) Then
				Me.popMenu.Style = CType(Application.Current.Resources("PopupStyle"), Style)
			End If
			' Index 0 (N, and E for cmbLon) is also what ClearLat and ClearLon restore, so a
			' cleared coordinate defaults to N/E.
			Me.cmbLat.Items.Add("N")
			Me.cmbLat.Items.Add("S")
			Me.cmbLat.SelectedIndex = 0
			Me.cmbLon.Items.Add("E")
			Me.cmbLon.Items.Add("W")
			Me.cmbLon.SelectedIndex = 0


			' Add any initialization after the InitializeComponent() call.

		End Sub

		''' <summary>
		''' Grid columns 1 to 6 are switched between zero width (hidden), Auto (sized to content)
		''' and Star (sharing the leftover width). For example, DM in split mode gives 1 Auto, 2
		''' Star, 3 Auto, 4 and 5 zero, and 6 Auto, with two text boxes per coordinate.
		''' </summary>
		Private Sub ArrangeControls()

			If Not m_SplitFields Then
				Me.grdMain.ColumnDefinitions(1).Width = New GridLength(0)
				Me.grdMain.ColumnDefinitions(2).Width = New GridLength(0)
				Me.grdMain.ColumnDefinitions(3).Width = New GridLength(0)
				Me.grdMain.ColumnDefinitions(4).Width = New GridLength(0)
				Me.grdMain.ColumnDefinitions(5).Width = New GridLength(0)
				Me.grdMain.ColumnDefinitions(6).Width = New GridLength(0)
				' Forces an immediate measure and arrange pass instead of waiting for the next
				' layout pass. Only the single-field branch does this.
				Me.grdMain.UpdateLayout()

				Me.txtLat1.Visibility = Visibility.Visible
				Me.txtLat2.Visibility = Visibility.Collapsed
				Me.txtLat3.Visibility = Visibility.Collapsed
				Me.lblLat1.Visibility = Visibility.Collapsed
				Me.lblLat2.Visibility = Visibility.Collapsed
				Me.lblLat3.Visibility = Visibility.Collapsed
				Me.cmbLat.Visibility = Visibility.Collapsed

				Me.txtLon1.Visibility = Visibility.Visible
				Me.txtLon2.Visibility = Visibility.Collapsed
				Me.txtLon3.Visibility = Visibility.Collapsed
				Me.lblLon1.Visibility = Visibility.Collapsed
				Me.lblLon2.Visibility = Visibility.Collapsed
				Me.lblLon3.Visibility = Visibility.Collapsed
				Me.cmbLon.Visibility = Visibility.Collapsed

				' In single-field mode the input style is stored but has no effect on the layout.
				Return

			End If

			Select Case m_InputStyle
				Case eInputStyle.D
					Me.grdMain.ColumnDefinitions(1).Width = New GridLength(1, GridUnitType.Auto)
					Me.grdMain.ColumnDefinitions(2).Width = New GridLength(0)
					Me.grdMain.ColumnDefinitions(3).Width = New GridLength(0)
					Me.grdMain.ColumnDefinitions(4).Width = New GridLength(0)
					Me.grdMain.ColumnDefinitions(5).Width = New GridLength(0)
					' Column 6 stays Auto in every split style, and only the single-field branch
					' zeroes it.
					Me.grdMain.ColumnDefinitions(6).Width = New GridLength(1, GridUnitType.Auto)

					Me.txtLat1.Visibility = Visibility.Visible
					Me.txtLat2.Visibility = Visibility.Collapsed
					Me.txtLat3.Visibility = Visibility.Collapsed
					Me.lblLat1.Visibility = Visibility.Visible
					Me.lblLat2.Visibility = Visibility.Collapsed
					Me.lblLat3.Visibility = Visibility.Collapsed
					Me.cmbLat.Visibility = Visibility.Visible

					Me.txtLon1.Visibility = Visibility.Visible
					Me.txtLon2.Visibility = Visibility.Collapsed
					Me.txtLon3.Visibility = Visibility.Collapsed
					Me.lblLon1.Visibility = Visibility.Visible
					Me.lblLon2.Visibility = Visibility.Collapsed
					Me.lblLon3.Visibility = Visibility.Collapsed
					Me.cmbLon.Visibility = Visibility.Visible

				Case eInputStyle.DM
					Me.grdMain.ColumnDefinitions(1).Width = New GridLength(1, GridUnitType.Auto)
					Me.grdMain.ColumnDefinitions(2).Width = New GridLength(1, GridUnitType.Star)
					Me.grdMain.ColumnDefinitions(3).Width = New GridLength(1, GridUnitType.Auto)
					Me.grdMain.ColumnDefinitions(4).Width = New GridLength(0)
					Me.grdMain.ColumnDefinitions(5).Width = New GridLength(0)
					Me.grdMain.ColumnDefinitions(6).Width = New GridLength(1, GridUnitType.Auto)

					Me.txtLat1.Visibility = Visibility.Visible
					Me.txtLat2.Visibility = Visibility.Visible
					Me.txtLat3.Visibility = Visibility.Collapsed
					Me.lblLat1.Visibility = Visibility.Visible
					Me.lblLat2.Visibility = Visibility.Visible
					Me.lblLat3.Visibility = Visibility.Collapsed
					Me.cmbLat.Visibility = Visibility.Visible

					Me.txtLon1.Visibility = Visibility.Visible
					Me.txtLon2.Visibility = Visibility.Visible
					Me.txtLon3.Visibility = Visibility.Collapsed
					Me.lblLon1.Visibility = Visibility.Visible
					Me.lblLon2.Visibility = Visibility.Visible
					Me.lblLon3.Visibility = Visibility.Collapsed
					Me.cmbLon.Visibility = Visibility.Visible


				Case eInputStyle.DMS
					Me.grdMain.ColumnDefinitions(1).Width = New GridLength(1, GridUnitType.Auto)
					Me.grdMain.ColumnDefinitions(2).Width = New GridLength(1, GridUnitType.Star)
					Me.grdMain.ColumnDefinitions(3).Width = New GridLength(1, GridUnitType.Auto)
					Me.grdMain.ColumnDefinitions(4).Width = New GridLength(1, GridUnitType.Star)
					Me.grdMain.ColumnDefinitions(5).Width = New GridLength(1, GridUnitType.Auto)
					Me.grdMain.ColumnDefinitions(6).Width = New GridLength(1, GridUnitType.Auto)

					Me.txtLat1.Visibility = Visibility.Visible
					Me.txtLat2.Visibility = Visibility.Visible
					Me.txtLat3.Visibility = Visibility.Visible
					Me.lblLat1.Visibility = Visibility.Visible
					Me.lblLat2.Visibility = Visibility.Visible
					Me.lblLat3.Visibility = Visibility.Visible
					Me.cmbLat.Visibility = Visibility.Visible

					Me.txtLon1.Visibility = Visibility.Visible
					Me.txtLon2.Visibility = Visibility.Visible
					Me.txtLon3.Visibility = Visibility.Visible
					Me.lblLon1.Visibility = Visibility.Visible
					Me.lblLon2.Visibility = Visibility.Visible
					Me.lblLon3.Visibility = Visibility.Visible
					Me.cmbLon.Visibility = Visibility.Visible
			End Select
		End Sub


		''' <summary>
		''' Checks the stored strings, not the text boxes. VB treats Nothing as equal to "", so a
		''' Nothing value also counts as missing.
		''' </summary>
		Function HasCoordinates() As Boolean
			If m_Lat <> "" AndAlso m_Lon <> "" Then
				Return True
			Else
				Return False
			End If
		End Function

		Sub BeginUpdate()
			Updating = True
		End Sub

		Sub EndUpdate()
			Updating = False
		End Sub

		''' <summary>
		''' Wrapped in BeginUpdate/EndUpdate, so clearing raises no TextHasChanged for the boxes and
		''' no events for the picker reset; callers must refresh any dependent state themselves.
		''' </summary>
		Public Sub ClearLat()
			BeginUpdate()
			Me.txtLat1.Text = ""
			Me.txtLat2.Text = ""
			Me.txtLat3.Text = ""
			Me.cmbLat.SelectedIndex = 0
			Me.Lat = ""
			EndUpdate()
		End Sub

		Public Sub ClearLon()
			BeginUpdate()
			Me.txtLon1.Text = ""
			Me.txtLon2.Text = ""
			Me.txtLon3.Text = ""
			Me.cmbLon.SelectedIndex = 0
			Me.Lon = ""
			EndUpdate()
		End Sub

		''' <summary>
		''' Accuracy is compared in the unit it arrives in, and the tooltip converts it with ToFeet
		''' only for display. For example, 40 gives yellow and " +- 40 m". Math.Round uses banker's
		''' rounding, so 12.5 shows as 12. NaN fails both comparisons and ends up red.
		''' </summary>
		Public Sub SetAccuracy(Accuracy As Double)
			Dim s As String
			Dim bg, bh, br As SolidColorBrush
			' Fresh brushes are created on every call, one each for the green, yellow and red
			' bands.
			bg = New SolidColorBrush(Color.FromArgb(255, 0, 190, 0))
			bh = New SolidColorBrush(Color.FromArgb(255, 255, 255, 0))
			br = New SolidColorBrush(Color.FromArgb(255, 255, 0, 0))

			If Common.UnitFeet Then
				s = " +- " & Math.Round(Alrevo.Calculations.Units.ToFeet(Accuracy)) & " ft"
			Else
				s = " +- " & Math.Round(Accuracy) & " m"
			End If
			Me.txtLat1.ToolTip = s
			Me.txtLat2.ToolTip = s
			Me.txtLat3.ToolTip = s
			Me.txtLon1.ToolTip = s
			Me.txtLon2.ToolTip = s
			Me.txtLon3.ToolTip = s
			' The bands are: up to 15 is green, above 15 up to 100 is yellow, and anything larger
			' is red.
			If Accuracy <= 15 Then
				Me.txtLat1.Background = bg
				Me.txtLat2.Background = bg
				Me.txtLat3.Background = bg
				Me.txtLon1.Background = bg
				Me.txtLon2.Background = bg
				Me.txtLon3.Background = bg
			ElseIf Accuracy > 15 And Accuracy <= 100 Then
				Me.txtLat1.Background = bh
				Me.txtLat2.Background = bh
				Me.txtLat3.Background = bh
				Me.txtLon1.Background = bh
				Me.txtLon2.Background = bh
				Me.txtLon3.Background = bh
			Else
				Me.txtLat1.Background = br
				Me.txtLat2.Background = br
				Me.txtLat3.Background = br
				Me.txtLon1.Background = br
				Me.txtLon2.Background = br
				Me.txtLon3.Background = br
			End If
			' While accuracy is shown, the menu is unreachable until ClearAccuracy runs, either
			' directly or through the stop button.
			Me.btnMenu.Visibility = Visibility.Collapsed
			Me.btnStop.Visibility = Visibility.Visible
		End Sub

		''' <summary>
		''' ClearValue removes the local brush so the background falls back to the style or XAML
		''' value, rather than being set to a fixed colour.
		''' </summary>
		Public Sub ClearAccuracy()
			Me.txtLat1.ClearValue(Control.BackgroundProperty)
			Me.txtLat2.ClearValue(Control.BackgroundProperty)
			Me.txtLat3.ClearValue(Control.BackgroundProperty)
			Me.txtLon1.ClearValue(Control.BackgroundProperty)
			Me.txtLon2.ClearValue(Control.BackgroundProperty)
			Me.txtLon3.ClearValue(Control.BackgroundProperty)
			Me.txtLat1.ToolTip = Nothing
			Me.txtLat2.ToolTip = Nothing
			Me.txtLat3.ToolTip = Nothing
			Me.txtLon1.ToolTip = Nothing
			Me.txtLon2.ToolTip = Nothing
			Me.txtLon3.ToolTip = Nothing
			Me.btnMenu.Visibility = Visibility.Visible
			Me.btnStop.Visibility = Visibility.Collapsed
		End Sub

		''' <summary>
		''' Focus loss, not typing, raises ValueChanged. It fires once whenever any of the six boxes
		''' loses focus, even if its text is unchanged.
		''' </summary>
		Private Sub txtLatLon_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtLat1.LostFocus, txtLat2.LostFocus, txtLat3.LostFocus, txtLon1.LostFocus, txtLon2.LostFocus, txtLon3.LostFocus
			If Not Updating Then RaiseEvent ValueChanged()
		End Sub

		''' <summary>
		''' Fires on every keystroke, with the edited text box passed through as sender.
		''' </summary>
		Private Sub txtLatLon_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtLat1.TextChanged, txtLat2.TextChanged, txtLat3.TextChanged, txtLon1.TextChanged, txtLon2.TextChanged, txtLon3.TextChanged
			If Not Updating Then RaiseEvent TextHasChanged(sender, e)
		End Sub

		''' <summary>
		''' A hemisphere change counts as both a committed value change and a text change, so both
		''' events are raised.
		''' </summary>
		Private Sub cmbLatLon_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbLat.SelectionChanged, cmbLon.SelectionChanged
			If Not Updating Then RaiseEvent ValueChanged()
			If Not Updating Then RaiseEvent TextHasChanged(sender, e)
		End Sub

		Private Sub btnMenu_Click(sender As Object, e As RoutedEventArgs) Handles btnMenu.Click
			' Anchors the popup to whichever button was clicked before opening it.
			Me.popMenu.PlacementTarget = CType(sender, UIElement)
			Me.popMenu.IsOpen = True
		End Sub

		Private Sub btnStop_Click(sender As Object, e As RoutedEventArgs) Handles btnStop.Click
			ClearAccuracy()
			RaiseEvent StopClicked()
		End Sub

		''' <summary>
		''' The style items go through the InputStyle property so the layout and FormatChanged
		''' follow; unlike the map items, they leave the popup open.
		''' </summary>
		Private Sub mnuDMS_Click(sender As Object, e As RoutedEventArgs) Handles mnuDMS.Click
			Me.InputStyle = eInputStyle.DMS
			Me.mnuDMS.IsChecked = True
			Me.mnuDM.IsChecked = False
			Me.mnuD.IsChecked = False
		End Sub

		Private Sub mnuDM_Click(sender As Object, e As RoutedEventArgs) Handles mnuDM.Click
			Me.InputStyle = eInputStyle.DM
			Me.mnuDMS.IsChecked = False
			Me.mnuDM.IsChecked = True
			Me.mnuD.IsChecked = False
		End Sub

		Private Sub mnuD_Click(sender As Object, e As RoutedEventArgs) Handles mnuD.Click
			Me.InputStyle = eInputStyle.D
			Me.mnuDMS.IsChecked = False
			Me.mnuDM.IsChecked = False
			Me.mnuD.IsChecked = True
		End Sub

		''' <summary>
		''' Toggles through the property so the layout, the menu check and FormatChanged all update.
		''' </summary>
		Private Sub mnuSplit_Click(sender As Object, e As RoutedEventArgs) Handles mnuSplit.Click
			Me.SplitFields = Not Me.SplitFields
		End Sub

		''' <summary>
		''' Clears both coordinates silently, raising no change events, and leaves the popup open.
		''' </summary>
		Private Sub mnuClear_Click(sender As Object, e As RoutedEventArgs) Handles mnuClear.Click
			Me.ClearLat()
			Me.ClearLon()
		End Sub

		''' <summary>
		''' Closes the popup and only reports the choice; opening any map is left to the MapClicked
		''' handler.
		''' </summary>
		Private Sub mnuMap_Click(sender As Object, e As RoutedEventArgs) Handles mnuMap.Click
			Me.popMenu.IsOpen = False
			RaiseEvent MapClicked(eMapType.MapWindow)
		End Sub

		Private Sub mnuGoogle_Click(sender As Object, e As RoutedEventArgs) Handles mnuGoogle.Click
			Me.popMenu.IsOpen = False
			RaiseEvent MapClicked(eMapType.Google)
		End Sub

		Private Sub mnuGoogleEarth_Click(sender As Object, e As RoutedEventArgs) Handles mnuGoogleEarth.Click
			Me.popMenu.IsOpen = False
			RaiseEvent MapClicked(eMapType.GoogleEarth)
		End Sub

		Private Sub mnuBing_Click(sender As Object, e As RoutedEventArgs) Handles mnuBing.Click
			Me.popMenu.IsOpen = False
			RaiseEvent MapClicked(eMapType.Bing)
		End Sub

		''' <summary>
		''' Same pattern as the map items, with QRClicked carrying no data.
		''' </summary>
		Private Sub mnuQRCode_Click(sender As Object, e As RoutedEventArgs) Handles mnuQRCode.Click
			Me.popMenu.IsOpen = False
			RaiseEvent QRClicked()
		End Sub
	End Class
End Namespace
