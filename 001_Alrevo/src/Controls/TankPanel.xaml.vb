' Shows the gas supplies of one logbook entry in the list lstTank and lets the user add, edit,
' delete and reorder them. LoadData(DiveID) stores the entry ID, and the private LoadData then
' rebuilds the list, so the public overload must run before any toolbar action. The first row
' always comes from the Logbook record itself, and the following rows come from the Tank table in
' SortOrd order. Each toolbar handler calls into Logbook.Data, then reloads or raises DataChanged
' so the owner can refresh.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Alrevo.Calculations.Units
Imports Alrevo.Converter

Namespace Alrevo.Controls
	Public Class TankPanel
		''' <summary>
		''' FirstTankUpdated tells listeners whether the Logbook-level first row may have changed.
		''' Delete always passes True.
		''' </summary>
		Public Event DataChanged(FirstTankUpdated As Boolean)
		''' <summary>
		''' Entry ID shared by every query and toolbar handler; it is set only through the public
		''' LoadData overload.
		''' </summary>
		Private m_DiveID As Integer

#Region "Properties"
		''' <summary>
		''' The four properties below forward directly to lstTank, so outside code sees the same
		''' items and selection as the panel.
		''' </summary>
		Public Property SelectedItem As Object
			Set(ByVal value As Object)
				Me.lstTank.SelectedItem = value
			End Set
			Get
				Return Me.lstTank.SelectedItem
			End Get
		End Property
		Public Property SelectedIndex As Integer
			Set(ByVal value As Integer)
				Me.lstTank.SelectedIndex = value
			End Set
			Get
				Return Me.lstTank.SelectedIndex
			End Get
		End Property
		Public Property ItemsSource As IEnumerable
			Set(ByVal value As IEnumerable)
				Me.lstTank.ItemsSource = value
			End Set
			Get
				Return Me.lstTank.ItemsSource
			End Get
		End Property
		Public ReadOnly Property Items As ItemCollection
			Get
				Return Me.lstTank.Items
			End Get
		End Property
#End Region

		Public Sub Translate()
			With Common.lngDLL
				Me.colTank2.Header = .LoadText(18016, True)
				Me.colTank1.Header = .LoadText(18017, True)
				Me.colTank4.Header = .LoadText(18020, True)
				Me.colTank5.Header = .LoadText(18021, True)

				Me.tbbAdd.ToolTip = .LoadText(4554)		' Add
				Me.tbbEdit.ToolTip = .LoadText(2058)	' Edit
				Me.tbbDelete.ToolTip = .LoadText(4556)	' Delete
				Me.tbbUp.ToolTip = .LoadText(18300)		' Tank Up
				Me.tbbDown.ToolTip = .LoadText(18301)	' Tank down
			End With
		End Sub
		''' <summary>
		''' Keeps the current selection position across the rebuild. For example, with row 3
		''' selected and only 2 rows reloaded, index clamps to 1. If the Logbook row is missing, the
		''' list stays empty and no selection is set.
		''' </summary>
		Private Overloads Sub LoadData()
			Dim row, dr As DataRow
			Dim item As CheckedListViewItem
			Dim index As Integer

			index = Me.lstTank.SelectedIndex
			If index = -1 Then index = 0

			Me.lstTank.Items.Clear()

			LogDB.LoadData("SELECT * FROM Logbook WHERE ID=" & m_DiveID, "Logbook")
			If LogDB.DBTable.Rows.Count > 0 Then
				dr = LogDB.DBTable.Rows(0)

				item = New CheckedListViewItem(GetTanksize(dr))
				AddHandler item.MouseDoubleClick, AddressOf Me.lstTank_MouseDoubleClick
				' Tag -1 marks the row built from the Logbook record, so frmTank receives -1 as
				' the tank ID for it.
				item.Tag = -1
				item.Icon = GetTankIcon(Format.ToNumericInt(dr("SupplyType")), Format.ToBoolean(dr("DblTank")))
				item.SubItems.Add(GetTanktype(dr))
				item.SubItems.Add(Logbook.Tank.ToGasString(Format.ToNumericDbl(dr("O2")), Format.ToNumericDbl(dr("He"))))
				item.SubItems.Add(GetPres(dr("PresS")))
				item.SubItems.Add(GetPres(dr("PresE")))
				Me.lstTank.Items.Add(item)

				LogDB.LoadData(String.Format("SELECT * FROM Tank WHERE LogID={0} ORDER BY SortOrd", m_DiveID), "Tanks")
				For Each row In LogDB.DBTable.Rows
					item = New CheckedListViewItem(GetTanksize(row))
					AddHandler item.MouseDoubleClick, AddressOf Me.lstTank_MouseDoubleClick
					' Later rows carry their Tank table ID, which edit, delete and move pass to
					' Logbook.Data.
					item.Tag = CInt(row("ID"))
					item.Icon = GetTankIcon(Format.ToNumericInt(row("SupplyType")), Format.ToBoolean(row("DblTank")))
					item.SubItems.Add(GetTanktype(row))
					item.SubItems.Add(Logbook.Tank.ToGasString(Format.ToNumericDbl(row("O2")), Format.ToNumericDbl(row("He"))))
					item.SubItems.Add(GetPres(row("PresS")))
					item.SubItems.Add(GetPres(row("PresE")))
					Me.lstTank.Items.Add(item)
				Next
				' Index can only be 0 or higher here, so this line matters only if the earlier
				' default changes. The next line clamps to the last row.
				If index < 0 Then index = 0
				If index >= Me.lstTank.Items.Count Then index = Me.lstTank.Items.Count - 1
				Me.lstTank.SelectedIndex = index
			End If
		End Sub
		Public Overloads Sub LoadData(DiveID As Integer)
			m_DiveID = DiveID
			LoadData()
		End Sub
		''' <summary>
		''' Row 0, the Logbook row, can be edited but never deleted or moved. Add turns off only
		''' when nothing is selected and the list is empty, so a lost selection on a filled list
		''' leaves Add as it was.
		''' </summary>
		Private Sub lstTank_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstTank.SelectionChanged
			If Me.lstTank.SelectedItems.Count = 0 Then
				If Me.lstTank.Items.Count = 0 Then Me.tbbAdd.IsEnabled = False
				Me.tbbEdit.IsEnabled = False
				Me.tbbDelete.IsEnabled = False
				Me.tbbUp.IsEnabled = False
				Me.tbbDown.IsEnabled = False
			Else
				If Me.lstTank.SelectedIndex = 0 Then
					Me.tbbAdd.IsEnabled = True
					Me.tbbEdit.IsEnabled = True
					Me.tbbDelete.IsEnabled = False
					Me.tbbUp.IsEnabled = False
					Me.tbbDown.IsEnabled = False
				Else
					Me.tbbAdd.IsEnabled = True
					Me.tbbEdit.IsEnabled = True
					Me.tbbDelete.IsEnabled = True
					Me.tbbUp.IsEnabled = True
					Me.tbbDown.IsEnabled = True
				End If
			End If
		End Sub
		Private Sub lstTank_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
			Me.tbbEdit.PerformClick()
		End Sub


		''' <summary>
		''' After a successful add, the reload places the new tank last, and the handler selects it
		''' and opens the editor on it.
		''' </summary>
		Private Sub tbbAdd_Click(sender As Object, e As RoutedEventArgs) Handles tbbAdd.Click
			If Logbook.Data.AddTank(m_DiveID) Then
				LoadData()
				Me.lstTank.SelectedIndex = Me.lstTank.Items.Count - 1
				Me.tbbEdit.PerformClick()
			End If
		End Sub
		Private Sub tbbEdit_Click(sender As Object, e As RoutedEventArgs) Handles tbbEdit.Click
			Dim form As frmTank
			form = New frmTank()
			' The dialog is owned by whatever FormIsOpen returns for frmLogbook. DataChanged fires
			' after the dialog closes, whether or not anything was saved.
			form.Owner = Tools.SystemTools.FormIsOpen(GetType(frmLogbook))
			form.DiveID = m_DiveID
			form.SelectedTankID = CInt(Me.lstTank.SelectedItems.Item(0).Tag)
			form.ShowDialog()
			RaiseEvent DataChanged(form.FirstTankUpdated)
		End Sub
		Private Sub tbbDelete_Click(sender As Object, e As RoutedEventArgs) Handles tbbDelete.Click
			' Repeats the toolbar rule so the Logbook row cannot be deleted even if the button is
			' triggered another way.
			If Me.lstTank.SelectedIndex = 0 Then Exit Sub

			If Me.lstTank.SelectedItems.Count = 0 Then
				MessageBox.Show(Common.lngDLL.LoadText(4561), Common.lngDLL.LoadText(18270), MessageBoxButton.OK, MessageBoxImage.Exclamation)
			ElseIf Logbook.Data.DeleteTank(CInt(Me.lstTank.SelectedItems.Item(0).Tag)) Then
				RaiseEvent DataChanged(True)
			End If
		End Sub
		Private Sub tbbUp_Click(sender As Object, e As RoutedEventArgs) Handles tbbUp.Click
			If Me.lstTank.SelectedItem IsNot Nothing Then
				' Requires index above 1 because row 1 is the first Tank row and cannot move above
				' the fixed Logbook row at 0.
				If Me.lstTank.SelectedIndex > 1 Then
					Dim index, tankid As Integer
					index = Me.lstTank.SelectedIndex
					tankid = CInt(DirectCast(Me.lstTank.SelectedItem, CheckedListViewItem).Tag)

					Logbook.Data.TankMoveUp(m_DiveID, tankid)
					LoadData()

					' The reload restores the old index, so the selection is then moved to follow
					' the tank to its new position.
					Me.lstTank.SelectedIndex = index - 1
				End If
			End If
		End Sub
		Private Sub tbbDown_Click(sender As Object, e As RoutedEventArgs) Handles tbbDown.Click
			If Me.lstTank.SelectedItem IsNot Nothing Then
				' Excludes the Logbook row and the last row, which has nothing below it to swap
				' with.
				If Me.lstTank.SelectedIndex > 0 AndAlso Me.lstTank.SelectedIndex < Me.lstTank.Items.Count - 1 Then
					Dim index, tankid As Integer
					index = Me.lstTank.SelectedIndex
					tankid = CInt(DirectCast(Me.lstTank.SelectedItem, CheckedListViewItem).Tag)

					Logbook.Data.TankMoveDown(m_DiveID, tankid)
					LoadData()

					Me.lstTank.SelectedIndex = index + 1
				End If
			End If
		End Sub

		Private Function GetTanktype(DBRow As DataRow) As String
			Dim index As Integer

			' Tanktype stores a position in the shared tank-type list. Values outside that list
			' show as an empty string instead of failing.
			index = Format.ToListIndex(DBRow("Tanktype"))
			Dim tanktypes As List(Of String) = Logbook.Collections.GetTankTypeList
			If index >= 0 AndAlso index < tanktypes.Count Then
				Return tanktypes.Item(index)
			Else
				Return ""
			End If
		End Function
		Private Function GetTanksize(DBRow As DataRow) As String
			' In cubic-feet mode the size is converted, using the working pressure PresW when it
			' is present. Otherwise the stored value is shown as is, with one decimal.
			If Common.UnitCuft AndAlso Not Format.IsNull(DBRow("Tanksize")) Then
				If Format.IsNull(DBRow("PresW")) Then
					Return Format.ToNumericString(ToCuFt(CType(DBRow("Tanksize"), Single)), 1)
				Else
					Return Format.ToNumericString(ToCuFt(CType(DBRow("Tanksize"), Single), CType(DBRow("PresW"), Single)), 1)
				End If
			Else
				Return Format.ToNumericString(DBRow("Tanksize"), 1)
			End If
		End Function
		Private Function GetPres(DBItem As Object) As String
			' Null pressures skip the PSI conversion and go straight to the formatter.
			If Common.UnitPsi AndAlso Not Format.IsNull(DBItem) Then
				Return Format.ToNumericString(ToPSI(CType(DBItem, Single)))
			Else
				Return Format.ToNumericString(DBItem)
			End If
		End Function

		Private Function GetTankIcon(SupplyType As Logbook.eSupplyType, DoubleTank As Boolean) As ImageSource
			' OC and Bailout share the single and double tank icons. Any supply type not listed
			' here, rebreathers included, falls to the rebreather icon.
			Select Case SupplyType
				Case Logbook.eSupplyType.OC, Logbook.eSupplyType.Bailout
					If DoubleTank Then
						Return Tools.SystemTools.GetImageFromResource("Controls\Images\TankDouble16x16.png")
					Else
						Return Tools.SystemTools.GetImageFromResource("Controls\Images\TankSingle16x16.png")
					End If
				Case Logbook.eSupplyType.Sidemount
					Return Tools.SystemTools.GetImageFromResource("Controls\Images\TankSidemount16x16.png")
				Case Logbook.eSupplyType.Surface
					Return Tools.SystemTools.GetImageFromResource("Controls\Images\TankSurface16x16.png")
				Case Else
					Return Tools.SystemTools.GetImageFromResource("Controls\Images\TankRebreather16x16.png")
			End Select
		End Function

	End Class
End Namespace
