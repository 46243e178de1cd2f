' Edits the gas tanks of one dive: the list shows the dive's own tank, read from its Logbook row,
' followed by the rows of the Tank table for that dive, and the panel edits the selected entry.
' Selecting an entry runs LoadTank, which fills the fields and builds an info text with SAC, MOD,
' EAD/END and pressure delta. Edits set DataChanged through handlers wired in AddHandlers, and
' PromptToSave runs before any selection change, reload or close. SaveTank writes the fields back
' in litres and bar, then refreshes the list entry and the panel. Every query replaces
' LogDB.DBTable, so the dive row is kept apart in LogRow.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alrevo.Tools
Imports Alrevo.Controls

Namespace Alrevo
Public Class frmTank
#Region "Properties"
  ''' <summary>
  ''' Tank ID that LoadTanks selects after filling the list; zero or less selects the dive's own
  ''' tank at index 0.
  ''' </summary>
  Public Property SelectedTankID As Integer = 0

  ''' <summary>
  ''' Dive whose tanks are shown; it must be set before the window loads, because Loaded queries the
  ''' Logbook row by this ID.
  ''' </summary>
  Public Property DiveID As Integer
    Get
      Return m_DiveID
    End Get
    Set(value As Integer)
      m_DiveID = value
    End Set
  End Property

  ''' <summary>
  ''' True once SaveTank has written the dive's own tank, which is stored in the Logbook row rather
  ''' than the Tank table.
  ''' </summary>
  Public ReadOnly Property FirstTankUpdated As Boolean
    Get
      Return m_FirstTankUpdated
    End Get
  End Property

#End Region

#Region "Member"
  ''' <summary>
  ''' Guards Closing so the save prompt and the autosave setting run only on the first Closing
  ''' event.
  ''' </summary>
  Private MeIsOpen As Boolean
  Private strTankInfo As String
  ''' <summary>
  ''' Logbook row of the dive, kept because later LoadData calls replace LogDB.DBTable; LoadTank
  ''' reads its Water and Gas columns.
  ''' </summary>
  Private LogRow As DataRow
  ''' <summary>
  ''' Set by the field handlers and cleared after each load or save, so PromptToSave asks only about
  ''' real edits.
  ''' </summary>
  Private DataChanged As Boolean
  ''' <summary>
  ''' List Tag of the tank in the panel: -1 for the dive's own tank in the Logbook row, otherwise a
  ''' Tank row ID.
  ''' </summary>
  Private ID As Integer
  ''' <summary>
  ''' Key used to look the tank up in the SAC results, read from the row's TankID column and 0 for
  ''' the dive's own tank; it is not the same as ID.
  ''' </summary>
  Private TankID As Integer
  Private m_DiveID As Integer
  Private m_FirstTankUpdated As Boolean = False
#End Region

#Region "Initialisation"
  ''' <summary>
  ''' Handlers for the edit fields are added last, after the first LoadTanks has filled the fields.
  ''' </summary>
  Private Sub frmTank_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    If Not (SystemTools.RunsOnVista() AndAlso SystemTools.AppIsThemed()) Then
      ModifyForXP()
    End If
    MeIsOpen = True
    tbbAutosave.IsChecked = Converter.Format.ToBoolean(Settings.GetString("Logbook", "TankAutosave", "1"))
    Translate()
    LoadComboItems()
    LoadTanks()
    AddHandlers()
  End Sub


  ''' <summary>
  ''' Ctrl+S saves, Ctrl+N adds a tank, Delete removes the selected tank only while the list has
  ''' focus, and Escape closes the window; closing still goes through the save prompt.
  ''' </summary>
  Private Sub frmTank_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
    If Keyboard.Modifiers = ModifierKeys.Control AndAlso e.Key = Key.S Then
      SaveTank()
    End If
    If Keyboard.Modifiers = ModifierKeys.Control AndAlso e.Key = Key.N Then
      AddTank()
    End If
    If lstTank.IsKeyboardFocusWithin AndAlso e.Key = Key.Delete Then
      DeleteTank()
    End If
    If e.Key = Key.Escape Then
      Me.Close()
    End If
  End Sub

  ''' <summary>
  ''' Pending edits are saved or dropped first, then the autosave toggle is stored as "1" or "0"
  ''' under Logbook/TankAutosave.
  ''' </summary>
  Private Sub frmTank_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    If MeIsOpen Then
      MeIsOpen = False
      PromptToSave()
      Settings.SaveString("Logbook", "TankAutosave", Converter.Format.ToBooleanString(tbbAutosave.IsChecked, "1", "0"))
    End If
  End Sub

  Private Sub lstTank_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstTank.SelectionChanged
    ' PromptToSave must run before LoadTank, since LoadTank overwrites the fields and clears
    ' DataChanged.
    PromptToSave()
    If lstTank.SelectedItems.Count = 0 Then
      tbbDelete.IsEnabled = False
      tbbUp.IsEnabled = False
      tbbDown.IsEnabled = False
      tbbSave.IsEnabled = False
      panContent.IsEnabled = False
      ' With nothing selected the panel is disabled and loaded with -2; if that query returns no
      ' rows, LoadTank shows a blank row and the "No tank selected" text.
      LoadTank(-2)
    Else
      tbbSave.IsEnabled = True
      ' Index 0 is the dive's own tank, which can be saved but not deleted or moved.
      If lstTank.SelectedIndex = 0 Then
        tbbDelete.IsEnabled = False
        tbbUp.IsEnabled = False
        tbbDown.IsEnabled = False
      Else
        tbbDelete.IsEnabled = True
        tbbUp.IsEnabled = True
        tbbDown.IsEnabled = True
      End If
      panContent.IsEnabled = True
      LoadTank(lstTank.SelectedItems(0).Tag)
    End If
  End Sub

  ''' <summary>
  ''' Keeps the N2 field in step with every O2 or He edit.
  ''' </summary>
  Private Sub cmbO2He_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles cmbO2.TextChanged, cmbHe.TextChanged
    CalcN2()
  End Sub

  Private Sub ModifyForXP()
    panContent.Background = SystemColors.ControlBrush
    panContent.BorderBrush = SystemColors.ControlDarkBrush
    panSidebar.Background = SystemColors.ControlBrush
    panSidebar.BorderBrush = SystemColors.ControlDarkBrush
  End Sub

  ''' <summary>
  ''' Labels take their unit suffix from UnitCuft and UnitPsi, so the headers match the units
  ''' GetTanksize and GetPres display; the ppO2 labels switch between atm and bar on UnitPsi.
  ''' </summary>
  Private Sub Translate()
    With lngDLL
      Title = .LoadText(18270)
      tbbSave.Text = .LoadText(4555)
      tbbSave.ToolTip = SystemTools.GetShortcutString(.LoadText(4555), System.Windows.Forms.Shortcut.CtrlS)
      tbbAutosave.Text = .LoadText(18211)
      tbbAdd.Text = .LoadText(4554)
      tbbAdd.ToolTip = SystemTools.GetShortcutString(.LoadText(4554), System.Windows.Forms.Shortcut.CtrlN)
      tbbDelete.Text = .LoadText(4556)
      tbbDelete.ToolTip = SystemTools.GetShortcutString(.LoadText(4556), System.Windows.Forms.Shortcut.Del)
      tbbUp.ToolTip = .LoadText(18300)
      tbbDown.ToolTip = .LoadText(18301)
      lblTanktype.Text = .LoadText(18016)
      lblTanksize.Text = Converter.Format.AddUnitString(.LoadText(18017), Calculations.Units.GetVolumeString(UnitCuft))
      lblPresS.Text = Converter.Format.AddUnitString(.LoadText(18020), Calculations.Units.GetPressureString(UnitPsi))
      lblPresE.Text = Converter.Format.AddUnitString(.LoadText(18021), Calculations.Units.GetPressureString(UnitPsi))
      lblPresW.Text = Converter.Format.AddUnitString(.LoadText(18210), Calculations.Units.GetPressureString(UnitPsi))
      lblMinPPO2.Text = Converter.Format.AddUnitString("min ppO2:", IIf(UnitPsi, "atm", "bar"))
      lblMaxPPO2.Text = Converter.Format.AddUnitString("max ppO2:", IIf(UnitPsi, "atm", "bar"))
      'grid
      colTank2.Header = .LoadText(18016, True)
      colTank1.Header = .LoadText(18017, True)
      colTank4.Header = .LoadText(18020, True)
      colTank5.Header = .LoadText(18021, True)
    End With
  End Sub

  ''' <summary>
  ''' These handlers also fire when LoadTank writes the fields, which is why LoadTank clears
  ''' DataChanged as its last step.
  ''' </summary>
  Private Sub AddHandlers()
    AddHandler cmbTanktype.SelectionChanged, AddressOf SetDataChanged
    AddHandler cmbTanksize.ValueChanged, AddressOf SetDataChanged
    AddHandler cmbPresS.TextChanged, AddressOf SetDataChanged
    AddHandler cmbPresE.TextChanged, AddressOf SetDataChanged
    AddHandler cmbPresW.TextChanged, AddressOf SetDataChanged

    AddHandler cmbMinPPO2.TextChanged, AddressOf SetDataChanged
    AddHandler cmbMaxPPO2.TextChanged, AddressOf SetDataChanged
    AddHandler cmbO2.TextChanged, AddressOf SetDataChanged
    AddHandler cmbHe.TextChanged, AddressOf SetDataChanged
    AddHandler txtScrubberTime.TextChanged, AddressOf SetDataChanged
  End Sub

  ''' <summary>
  ''' cmbSupplyType is left out here; LoadComboItems reassigns its source directly.
  ''' </summary>
  Private Sub ClearComboItems()
    cmbTanktype.ItemsSource = Nothing
    cmbTanksize.ItemsSource = Nothing
    cmbPresS.ItemsSource = Nothing
    cmbPresE.ItemsSource = Nothing
    cmbPresW.ItemsSource = Nothing
    cmbO2.ItemsSource = Nothing
    cmbHe.ItemsSource = Nothing
    cmbMinPPO2.ItemsSource = Nothing
    cmbMaxPPO2.ItemsSource = Nothing
  End Sub

  ''' <summary>
  ''' Called on load and again after each save, so every list is rebuilt from Logbook.Collections;
  ''' the tank size list includes the defaults only when the ShowDefault setting is on.
  ''' </summary>
  Private Sub LoadComboItems()
    ClearComboItems()
    cmbSupplyType.ItemsSource = Logbook.Collections.GetSupplyList()
    cmbTanktype.ItemsSource = Logbook.Collections.GetTankTypeList()
    cmbTanksize.ItemsSource = Logbook.Collections.GetTanksizeList(Converter.Format.ToBoolean(Settings.GetString("Logbook", "ShowDefault", "1")))
    cmbPresS.ItemsSource = Logbook.Collections.GetPressureList(Logbook.Collections.ePressureType.Startpressure)
    cmbPresE.ItemsSource = Logbook.Collections.GetPressureList(Logbook.Collections.ePressureType.Endpressure)
    cmbPresW.ItemsSource = Logbook.Collections.GetPressureList(Logbook.Collections.ePressureType.Workpressure)
    cmbO2.ItemsSource = Logbook.Collections.GetO2List()
    cmbHe.ItemsSource = Logbook.Collections.GetHeList()
    cmbMinPPO2.ItemsSource = Logbook.Collections.GetMinPPO2List()
    cmbMaxPPO2.ItemsSource = Logbook.Collections.GetMaxPPO2List()
  End Sub

#End Region

#Region "Load"

  ''' <summary>
  ''' Rebuilds the whole list: first the dive's own tank from the Logbook row with Tag -1, then each
  ''' Tank row of this dive in SortOrd order with its ID as Tag. If the dive ID is not found it
  ''' shows an error and stops with an empty list.
  ''' </summary>
  Private Sub LoadTanks()
    PromptToSave()
    lstTank.Items.Clear()
    LogDB.LoadData("SELECT * FROM Logbook WHERE ID=" & m_DiveID, "Logbook")
    If LogDB.DBTable.Rows.Count = 0 Then
      MessageBox.Show("Invalid Dive ID", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
      Exit Sub
    Else
      LogRow = LogDB.DBTable.Rows(0)
    End If

    ' The header shows the dive's Number column from the Logbook row.
    lblHeader.Text = lngDLL.LoadText(13273) & " " & LogRow("Number")

    'Boot-Tank
    Dim item As New CheckedListViewItem(GetTanksize(LogRow))
    item.Tag = -1
    item.Icon = GetTankIcon(Converter.Format.ToNumericInt(LogRow("SupplyType")), Converter.Format.ToBoolean(LogRow("DblTank")))
    item.SubItems.Add(GetTanktype(LogRow))
    item.SubItems.Add(Logbook.Tank.ToGasString(Converter.Format.ToNumericDbl(LogRow("O2")), Converter.Format.ToNumericDbl(LogRow("He"))))
    item.SubItems.Add(GetPres(LogRow("PresS")))
    item.SubItems.Add(GetPres(LogRow("PresE")))
    lstTank.Items.Add(item)

    'Tanks
    LogDB.LoadData($"SELECT * FROM Tank WHERE LogID={m_DiveID} ORDER BY SortOrd", "Tanks")
    Dim drRow As DataRow
    For Each drRow In LogDB.DBTable.Rows
      item = New CheckedListViewItem(GetTanksize(drRow))
      item.Tag = CInt(drRow("ID"))
      item.Icon = GetTankIcon(Converter.Format.ToNumericInt(drRow("SupplyType")), Converter.Format.ToBoolean(drRow("DblTank")))
      item.SubItems.Add(GetTanktype(drRow))
      item.SubItems.Add(Logbook.Tank.ToGasString(Converter.Format.ToNumericDbl(drRow("O2")), Converter.Format.ToNumericDbl(drRow("He"))))
      item.SubItems.Add(GetPres(drRow("PresS")))
      item.SubItems.Add(GetPres(drRow("PresE")))
      lstTank.Items.Add(item)

      ' Selecting the item here raises SelectionChanged, which loads that tank into the panel.
      If SelectedTankID = item.Tag Then
        lstTank.SelectedItem = item
      End If
    Next

    If SelectedTankID <= 0 Then
      lstTank.SelectedIndex = 0
    End If

    ' Loading sets fields that fire the change handlers, so the flag is cleared when the list is
    ' built.
    DataChanged = False

  End Sub

  ''' <summary>
  ''' Selects and scrolls to the list item whose Tag equals ItemID and returns True when one was
  ''' found; -1, the dive's own tank, always returns False and leaves the selection as it was.
  ''' </summary>
  Public Function SelectItem(ItemID As Integer) As Boolean
    Dim Result As Boolean = False
    If Not ItemID = -1 Then
      lstTank.SelectedItems.Clear()

      For Each item As CheckedListViewItem In lstTank.Items
        If item.Tag = ItemID Then
          lstTank.SelectedItem = item
          lstTank.ScrollIntoView(item)
          Result = True
          Exit For
        End If
      Next
    End If
    Return Result
  End Function

  ''' <summary>
  ''' Fills the panel from the Logbook row when pID is -1, otherwise from the Tank row with that ID.
  ''' When the query returns no rows, a new blank row supplies the values.
  ''' </summary>
  Private Sub LoadTank(pID As Integer)
    'Set my ID
    ID = pID

    'Get data
    If pID = -1 Then
      LogDB.LoadData($"SELECT * FROM Logbook WHERE ID={m_DiveID} ", "Tanks")
    Else
      LogDB.LoadData($"SELECT * FROM Tank WHERE ID={ pID} ", "Tanks")
    End If

    Dim mRow As DataRow
    If LogDB.DBTable.Rows.Count = 0 Then
      mRow = LogDB.DBTable.NewRow
    Else
      mRow = LogDB.DBTable.Rows(0)
    End If

    ' Setting the supply type can fire cmbSupplyType_SelectionChanged, which sets
    ' cmbTanksize.IsRebreather; the check below reads that flag to cover the case where the index
    ' did not change.
    cmbSupplyType.SelectedIndex = Converter.Format.ToNumericInt(mRow("SupplyType"))

    If cmbTanksize.IsRebreather Then
      txtN2.Visibility = Visibility.Collapsed
      txtScrubberTime.Visibility = Visibility.Visible
      lblN2.Text = lngDLL.LoadText(18328) & ":"
    Else
      txtN2.Visibility = Visibility.Visible
      txtScrubberTime.Visibility = Visibility.Collapsed
      lblN2.Text = "N2 [%]:"
    End If

    'Tanktype
    cmbTanktype.SelectedIndex = Converter.Format.ToNumericInt(mRow("Tanktype"))

    'Tanksize
    cmbTanksize.Text = GetTanksize(mRow)
    cmbTanksize.IsDoubleTank = Converter.Format.ToBoolean(mRow("DblTank"))

    'Pressures
    cmbPresS.Text = GetPres(mRow("PresS"))
    cmbPresE.Text = GetPres(mRow("PresE"))
    cmbPresW.Text = GetPres(mRow("PresW"))
    cmbO2.Text = Converter.Format.ToNumericString(mRow("O2"), 1)
    cmbHe.Text = Converter.Format.ToNumericString(mRow("He"), 1)
    cmbMinPPO2.Text = Converter.Format.ToNumericString(mRow("MinPPO2"), 2)
    cmbMaxPPO2.Text = Converter.Format.ToNumericString(mRow("MaxPPO2"), 2)
    ' The scrubber time is stored in minutes and shown as a time span; for example, a stored 90
    ' becomes a 1:30 duration.
    txtScrubberTime.Text = Converter.Format.ToSurfaceInterval(TimeSpan.FromMinutes(Converter.Format.ToNumericDbl(mRow("ScrubberTime"))))

    'Info
    If LogDB.DBTable.Rows.Count = 0 Then
      strTankInfo = "No tank selected"
    Else
      If pID = -1 Then
        TankID = 0
      Else
        TankID = Converter.Format.ToNumericInt(mRow("TankID"))
      End If
      If lstTank.SelectedItems.Count > 0 Then
        strTankInfo = lstTank.SelectedItems(0).SubItems(2) & vbNewLine
      Else
        strTankInfo = ""
      End If
      ' SAC comes from GetSAC, which looks up TankID among all tanks of the dive.
      strTankInfo = strTankInfo & vbNewLine & String.Format(lngDLL.LoadText(18160) & ":{0}{1}", vbTab, GetSAC(m_DiveID))
      Dim Mod02 As Double
      If Not cmbTanksize.IsRebreather Then
        ' MOD is computed from the max ppO2 and O2 fields in the displayed depth unit and is left
        ' blank for rebreathers.
        Mod02 = Calculations.Nitrox.GetMOD(Converter.Format.ToNumericDbl(cmbMaxPPO2.Text), Converter.Format.ToNumericDbl(cmbO2.Text))
        strTankInfo = strTankInfo & vbNewLine & String.Format("MOD:{0}{1} {2}", vbTab, Math.Round(Mod02, 1), Calculations.Units.GetDepthString(UnitFeet))
      Else
        Mod02 = 0
        strTankInfo = strTankInfo & vbNewLine & "MOD:"
      End If

      If Mod02 > 0 Then
        Dim dO2 As Double = Converter.Format.ToNumericDbl(cmbO2.Text)
        Dim dHe As Double = Converter.Format.ToNumericDbl(cmbHe.Text)
        Dim dN2 As Double = Converter.Format.ToNumericDbl(txtN2.Text)

        ' The circuit mode comes from the dive's Water column in LogRow and is passed to GetEND.
        Dim isOpenCircuit As Boolean = Not (Converter.Format.ToNumericInt(LogRow("Water")) = 2)

        If UnitFeet Then
          ' MOD is converted to metres before the EAD/END calls; only the result is labelled with
          ' the displayed depth unit.
          Mod02 = Calculations.Units.ToMeter(Mod02)
        End If

        ' Air and pure oxygen get no equivalent depth, nitrox gets EAD, and trimix gets END and
        ' EAD from GetEND with helium left out or taken into account.
        If Not (Logbook.Tank.IsAir(dO2, dHe) OrElse Logbook.Tank.IsOxygen(dO2)) Then
          If Logbook.Tank.IsNitrox(dO2, dHe) Then
            strTankInfo = strTankInfo & vbNewLine & String.Format("EAD:{0}{1} {2}", vbTab, Math.Round(Calculations.Nitrox.GetEAD(Mod02, dO2), 1), Calculations.Units.GetDepthString(UnitFeet))
          ElseIf Logbook.Tank.IsTrimix(dO2, dHe) Then
            strTankInfo = strTankInfo & vbNewLine & String.Format("END:{0}{1} {2}", vbTab, Math.Round(Calculations.Nitrox.GetEND(Mod02, dN2, 0, False, isOpenCircuit), 1), Calculations.Units.GetDepthString(UnitFeet))
            strTankInfo = strTankInfo & vbNewLine & String.Format("EAD:{0}{1} {2}", vbTab, Math.Round(Calculations.Nitrox.GetEND(Mod02, dN2, dHe, True, isOpenCircuit), 1), Calculations.Units.GetDepthString(UnitFeet))
          End If
        End If

      End If

      ' Delta is the start pressure minus the end pressure, both as shown, from GetConsumption.
      strTankInfo = strTankInfo & vbNewLine & String.Format("Delta:{0}{1} {2}", vbTab, GetConsumption(), Calculations.Units.GetPressureString(UnitPsi))
      ' The dive's Gas note from the Logbook row is appended under its own heading when it is not
      ' empty.
      Dim strGas As String = Converter.Format.ToNormalString(LogRow("Gas"))
      If Not strGas = "" Then
        strTankInfo = strTankInfo & vbNewLine & vbNewLine & vbNewLine & lngDLL.LoadText(18174)
        strTankInfo = strTankInfo & vbNewLine & vbNewLine & strGas
      End If
    End If
    lblInfo.Text = strTankInfo

    'Data changed
    DataChanged = False
  End Sub

  Private Sub SetDataChanged(sender As Object, e As EventArgs)
    DataChanged = True
  End Sub

#End Region

#Region "Save/Prompt"
  ''' <summary>
  ''' With autosave on, changes are saved without asking; otherwise a Yes/No box (default Yes)
  ''' decides, and No drops the flag so the edits are lost when the panel reloads.
  ''' </summary>
  Private Sub PromptToSave()
    If DataChanged = True Then
      If tbbAutosave.IsChecked OrElse MessageBox.Show(lngDLL.LoadText(18109), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
        SaveTank()
      Else
        DataChanged = False
      End If
    Else
      DataChanged = False
    End If
  End Sub

  ''' <summary>
  ''' Reloads the row for ID into LogDB.DBTable, copies the fields into it and writes it back. The
  ''' save runs only when exactly one row comes back.
  ''' </summary>
  Private Sub SaveTank()
    Dim item As CheckedListViewItem = Nothing

    If ID = -1 Then
      LogDB.LoadData($"SELECT * FROM Logbook WHERE ID={m_DiveID} ", "Tanks")
      m_FirstTankUpdated = True
    Else
      LogDB.LoadData($"SELECT * FROM Tank WHERE ID={ID} ", "Tanks")
    End If

    If LogDB.DBTable.Rows.Count = 1 Then

      Dim mRow As DataRow = LogDB.DBTable.Rows(0)
      'Daten zuweisen

      mRow("SupplyType") = cmbSupplyType.SelectedIndex

      mRow("Tanktype") = cmbTanktype.SelectedIndex
      mRow("DblTank") = cmbTanksize.IsDoubleTank
      mRow("O2") = Converter.Format.ToDBNullOrDouble(cmbO2.Text)
      mRow("He") = Converter.Format.ToDBNullOrDouble(cmbHe.Text)
      mRow("MinPPO2") = Converter.Format.ToDBNullOrDouble(cmbMinPPO2.Text)
      mRow("MaxPPO2") = Converter.Format.ToDBNullOrDouble(cmbMaxPPO2.Text)
      mRow("ScrubberTime") = Converter.Format.ToDBNullOrDoubleNoZero(Converter.Format.ToTimeSpan(txtScrubberTime.Text).TotalMinutes)

      'convert to metric system
      If UnitCuft AndAlso IsNumeric(cmbTanksize.Text) Then
        If IsNumeric(cmbPresW.Text) Then
          If UnitPsi Then
            mRow("Tanksize") = Calculations.Units.ToLiter(cmbTanksize.Text, Calculations.Units.ToBar(cmbPresW.Text))
          Else
            mRow("Tanksize") = Calculations.Units.ToLiter(cmbTanksize.Text, cmbPresW.Text)
          End If
        Else
          mRow("Tanksize") = Calculations.Units.ToLiter(cmbTanksize.Text)
        End If
      Else
        mRow("Tanksize") = Converter.Format.ToDBNullOrDouble(cmbTanksize.Text)
      End If

      ' Each pressure is converted from psi to bar only when its text is numeric; any other text
      ' is stored through ToDBNullOrDouble.
      If UnitPsi AndAlso IsNumeric(cmbPresS.Text) Then
        mRow("PresS") = Calculations.Units.ToBar(cmbPresS.Text)
      Else
        mRow("PresS") = Converter.Format.ToDBNullOrDouble(cmbPresS.Text)
      End If
      If UnitPsi AndAlso IsNumeric(cmbPresE.Text) Then
        mRow("PresE") = Calculations.Units.ToBar(cmbPresE.Text)
      Else
        mRow("PresE") = Converter.Format.ToDBNullOrDouble(cmbPresE.Text)
      End If
      If UnitPsi AndAlso IsNumeric(cmbPresW.Text) Then
        mRow("PresW") = Calculations.Units.ToBar(cmbPresW.Text)
      Else
        mRow("PresW") = Converter.Format.ToDBNullOrDouble(cmbPresW.Text)
      End If

      LogDB.UpdateData(LogDB.DBTable)
      DataChanged = False

      'List-Item update
      For Each item In lstTank.Items
        If CInt(item.Tag) = ID Then Exit For
      Next
      If item IsNot Nothing Then
        item.Icon = GetTankIcon(Converter.Format.ToNumericInt(mRow("SupplyType")), Converter.Format.ToBoolean(mRow("DblTank")))
        item.SubItems(0) = GetTanksize(mRow)
        item.SubItems(1) = GetTanktype(mRow)
        item.SubItems(2) = Logbook.Tank.ToGasString(Converter.Format.ToNumericDbl(mRow("O2")), Converter.Format.ToNumericDbl(mRow("He")))
        item.SubItems(3) = GetPres(mRow("PresS"))
        item.SubItems(4) = GetPres(mRow("PresE"))
      End If

      ' Rebuilds the combo lists and reloads the panel from the saved row, which also recomputes
      ' the info text.
      LoadComboItems()
      LoadTank(ID)
    End If
  End Sub
#End Region

#Region "Funktionen"
  ''' <summary>
  ''' After the data layer adds a tank, the list is rebuilt and the last entry selected.
  ''' </summary>
  Private Sub AddTank()
    If Logbook.Data.AddTank(m_DiveID) Then
      LoadTanks()
      lstTank.SelectedIndex = lstTank.Items.Count - 1
    End If
  End Sub

  Private Sub DeleteTank()
    'Aktuellen Tank löschen
    If lstTank.SelectedIndex = 0 Then Exit Sub
    If lstTank.SelectedItems.Count = 0 Then
      MessageBox.Show(lngDLL.LoadText(4561), Me.Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
    Else
      If Logbook.Data.DeleteTank(lstTank.SelectedItems(0).Tag) Then
        LoadTanks()
      End If
    End If
  End Sub

  ''' <summary>
  ''' N2 is the rest of 100 percent: O2 32 and He 0 give 68, O2 21 and He 35 give 44. Only when both
  ''' fields are empty is N2 cleared; one empty field counts as 0.
  ''' </summary>
  Private Sub CalcN2()
    Dim mN2 As Single
    Dim mO2, mHe As Single

    If cmbO2.Text = "" AndAlso cmbHe.Text = "" Then
      txtN2.Text = ""
      Exit Sub
    Else
      mO2 = Converter.Format.ToNumericSng(cmbO2.Text)
      mHe = Converter.Format.ToNumericSng(cmbHe.Text)
    End If

    mN2 = 100 - mO2 - mHe
    txtN2.Text = Math.Round(mN2, 1)
  End Sub

  ''' <summary>
  ''' Maps the stored tank type index to its list text and returns "" when the index is outside the
  ''' list.
  ''' </summary>
  Private Function GetTanktype(DBRow As DataRow) As String
    Dim mTmp As Integer = Converter.Format.ToListIndex(DBRow("Tanktype"))
    Dim List As List(Of String) = Logbook.Collections.GetTankTypeList()
    If mTmp >= 0 AndAlso mTmp < List.Count Then
      Return List(mTmp)
    End If
    Return ""
  End Function

  ''' <summary>
  ''' Stored sizes are litres; in cuft mode they are converted with the working pressure when one is
  ''' stored, and shown to one decimal.
  ''' </summary>
  Private Function GetTanksize(DBRow As DataRow) As String
    If UnitCuft AndAlso Not Converter.Format.IsNull(DBRow("Tanksize")) Then
      If Converter.Format.IsNull(DBRow("PresW")) Then
        Return Converter.Format.ToNumericString(Calculations.Units.ToCuFt(DBRow("Tanksize")), 1)
      Else
        Return Converter.Format.ToNumericString(Calculations.Units.ToCuFt(DBRow("Tanksize"), DBRow("PresW")), 1)
      End If
    Else
      Return Converter.Format.ToNumericString(DBRow("Tanksize"), 1)
    End If
  End Function

  ''' <summary>
  ''' Computes SAC for every tank of the dive and returns the value for TankID with its unit. It
  ''' returns "" when TankID is missing or its SAC is zero or below.
  ''' </summary>
  Private Function GetSAC(DiveID As Integer) As String
    Dim items As Dictionary(Of Integer, Logbook.Tank) = Calculations.SAC.GetMultipleTankSAC(DiveID, Not UnitCuft)
    If items.ContainsKey(TankID) AndAlso items(TankID).SAC > 0 Then
      Return $"{Converter.Format.ToNumericString(items(TankID).SAC, 2)} {Calculations.Units.GetSACString(UnitCuft)}"
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' Pressures are stored in bar; in psi mode a non-null value is converted to psi for display.
  ''' </summary>
  Private Function GetPres(DBItem As Object) As String
    If UnitPsi AndAlso Not Converter.Format.IsNull(DBItem) Then
      Return Converter.Format.ToNumericString(Calculations.Units.ToPSI(DBItem))
    Else
      Return Converter.Format.ToNumericString(DBItem)
    End If
  End Function

  ''' <summary>
  ''' Works on the displayed texts: 200 and 50 give "150" in the shown pressure unit; if either text
  ''' is not numeric it returns "0".
  ''' </summary>
  Private Function GetConsumption() As String
    If IsNumeric(cmbPresS.Text) AndAlso IsNumeric(cmbPresE.Text) Then
      Return (Math.Round(CSng(cmbPresS.Text) - CSng(cmbPresE.Text), 1))
    Else
      Return "0"
    End If
  End Function

  ''' <summary>
  ''' OC and bailout use the single or double icon, sidemount and surface supply have their own
  ''' icons, and every other supply type gets the rebreather icon.
  ''' </summary>
  Private Function GetTankIcon(SupplyType As Logbook.eSupplyType, DoubleTank As Boolean) As ImageSource
    Select Case SupplyType
      Case Logbook.eSupplyType.OC, Logbook.eSupplyType.Bailout
        If DoubleTank Then
          Return SystemTools.GetImageFromResource("Controls\Images\TankDouble16x16.png")
        Else
          Return SystemTools.GetImageFromResource("Controls\Images\TankSingle16x16.png")
        End If
      Case Logbook.eSupplyType.Sidemount
        Return SystemTools.GetImageFromResource("Controls\Images\TankSidemount16x16.png")
      Case Logbook.eSupplyType.Surface
        Return SystemTools.GetImageFromResource("Controls\Images\TankSurface16x16.png")
      Case Else
        Return SystemTools.GetImageFromResource("Controls\Images\TankRebreather16x16.png")
    End Select
  End Function
#End Region

#Region "Buttons"

  Private Sub tbbAdd_Click(sender As Object, e As RoutedEventArgs) Handles tbbAdd.Click
    AddTank()
  End Sub

  Private Sub tbbDelete_Click(sender As Object, e As RoutedEventArgs) Handles tbbDelete.Click
    DeleteTank()
  End Sub

  Private Sub tbbUp_Click(sender As Object, e As RoutedEventArgs) Handles tbbUp.Click
    If Not lstTank.SelectedItem Is Nothing Then
      ' Index 0 is the dive's own tank and index 1 cannot move above it, so moving up starts at
      ' index 2. After the reload the selection follows the tank to its new index.
      If lstTank.SelectedIndex > 1 Then
        Dim SelIndex As Integer = lstTank.SelectedIndex
        Dim CurrentID As Integer = DirectCast(lstTank.SelectedItem, CheckedListViewItem).Tag
        Logbook.Data.TankMoveUp(DiveID, CurrentID)
        LoadTanks()
        lstTank.SelectedIndex = SelIndex - 1
      End If
    End If
  End Sub

  Private Sub tbbDown_Click(sender As Object, e As RoutedEventArgs) Handles tbbDown.Click
    If Not lstTank.SelectedItem Is Nothing Then
      ' Index 0 cannot move and the last entry has nothing below it.
      If lstTank.SelectedIndex > 0 AndAlso lstTank.SelectedIndex < lstTank.Items.Count - 1 Then
        Dim SelIndex As Integer = lstTank.SelectedIndex
        Dim CurrentID As Integer = DirectCast(lstTank.SelectedItem, CheckedListViewItem).Tag
        Logbook.Data.TankMoveDown(DiveID, CurrentID)
        LoadTanks()
        lstTank.SelectedIndex = SelIndex + 1
      End If
    End If
  End Sub

  Private Sub tbbSave_Click(sender As Object, e As RoutedEventArgs) Handles tbbSave.Click
    SaveTank()
  End Sub

  ''' <summary>
  ''' Switches the panel between the N2 field and the scrubber time field for the supply type and
  ''' marks the tank as changed; during LoadTank the flag is cleared again at the end.
  ''' </summary>
  Private Sub cmbSupplyType_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbSupplyType.SelectionChanged
    If Logbook.Tank.IsRebreather(cmbSupplyType.SelectedIndex) Then
      cmbTanksize.IsRebreather = True
      DataChanged = True
      txtN2.Visibility = Visibility.Collapsed
      txtScrubberTime.Visibility = Visibility.Visible
      lblN2.Text = lngDLL.LoadText(18328) & ":"
    Else
      cmbTanksize.IsRebreather = False
      DataChanged = True
      txtN2.Visibility = Visibility.Visible
      txtScrubberTime.Visibility = Visibility.Collapsed
      lblN2.Text = "N2 [%]:"
    End If
  End Sub


#End Region

End Class
End Namespace
