' Collects the dive editor's field values into a Logbook table row and saves it, then updates the
' dive list to match. It also reloads the dropdown sources and handles deleting and copying dives.
' SaveDive loads or creates the row through LogDB and fills every column, converting feet, cubic
' feet, psi, pounds and Fahrenheit input to metre, litre, bar, kilogram and Celsius values. It
' then calls UpdateDiveList for the list entry and, if the form is open, LoadComboItems and
' LoadDive to show what was stored. The form state NewDiveAdded, DataChanged, LogIndex and LogID
' ties these steps together, and SaveDive resets both flags before it reloads.
Option Explicit On
Imports System.Data
Imports System.Windows
Imports Alrevo.Common
Imports Alrevo.Tools
Imports Alrevo.Controls
Imports Alrevo.Logbook
Namespace Alrevo
Partial Public Class frmLogbook

#Region " Save data "

    ''' <summary>
    ''' Fills every column of one Logbook row from the editor controls and writes it back through
    ''' LogDB.UpdateData. Once the row is stored, the same DiveID is passed to the photo,
    ''' user-defined-field and signature-stamp saves, so for a new dive all of them use the ID the
    ''' row was given.
    ''' </summary>
    Private Sub SaveDive(ByVal DiveID As Integer)
        'DiveID is only used when updating - when creating, the ID field will be filled automatically

        Dim tempID As Integer
        Dim Filter As String
        Dim cRow As DataRow
        ' If the ID matches no stored dive, the query returns no rows and the else branch below
        ' builds a new row.
        Filter = String.Format("SELECT * FROM Logbook WHERE ID={0}", DiveID)
        LogDB.LoadData(Filter, "Logbook")
        ' NewDiveAdded takes precedence: even when a row with this ID exists, a fresh row is built
        ' while the flag is set.
        If (LogDB.DBTable.Rows.Count = 1 AndAlso NewDiveAdded = False) Then
            'dive already logged so just edit that row
            cRow = LogDB.DBTable.Rows(0)
        Else
            'dive hasn't been logged yet, so create new row
            cRow = LogDB.DBTable.NewRow
            ' This ID later replaces DiveID for a new dive, so the list item, photos and other
            ' follow-up saves are keyed to it.
            cRow.Item("ID") = LogDB.GetNextID("Logbook")
        End If

        'now fill the data

        cRow.Item("Number") = Alrevo.Converter.Format.ToDBNullOrInteger(txtNumber.Text)
        ' Date, entry time and dive time go through the Converter.Format helpers instead of being
        ' stored as raw text.
        cRow.Item("Divedate") = Converter.Format.ToDBNullOrDate(cmbDivedate.EditValue) '-> CONVERTER.VB
        cRow.Item("Entrytime") = Converter.Format.ToDBNullOrTime(txtEntrytime.Text)
        cRow.Item("Divetime") = Converter.Format.ToDBNullOrDiveTime(txtDivetime.Text)

        ' These columns store the combo's position, not its text, so their meaning depends on the
        ' item order returned by GetSupplyList and GetTankTypeList. With nothing selected, WPF
        ' reports -1 and that value is stored.
        cRow.Item("SupplyType") = cmbSupplyType.SelectedIndex
        cRow.Item("Tanktype") = cmbTanktype.SelectedIndex

        ' Weather, suit and altitude keep whatever text is in the editable combo, so free text not
        ' in the list is saved as typed.
        cRow.Item("Weather") = cmbWeather.Text
        cRow.Item("Divesuit") = cmbDivesuit.Text
        cRow.Item("Altitude") = Me.cmbAltitude.Text

        cRow.Item("Computer") = Me.cmbComputer.Text
        ' Entry, visibility and water type are also stored as positions, tied to the order of
        ' their lists in LoadComboItems.
        cRow.Item("Entry") = cmbEntry.SelectedIndex
        cRow.Item("Visibility") = Me.cmbVisibility.SelectedIndex
        cRow.Item("Water") = Me.cmbWater.SelectedIndex

        ' Surface interval, deco and gas details are copied as raw text without parsing.
        cRow.Item("Surfint") = txtSurfint.Text
        cRow.Item("Decostops") = Me.txtDecoDetails.Text
        cRow.Item("Gas") = Me.txtGasDetails.Text

        cRow.Item("Surface") = Me.cmbSurface.Text
        cRow.Item("UWCurrent") = Me.cmbUWCurrent.Text

        ' The double-tank flag comes from the tank-size control itself, not from a separate field.
        cRow.Item("DblTank") = cmbTanksize.IsDoubleTank

        cRow.Item("O2") = Converter.Format.ToDBNullOrDouble(cmbO2.Text)
        cRow.Item("He") = Converter.Format.ToDBNullOrDouble(cmbHe.Text)
        cRow.Item("MinPPO2") = Converter.Format.ToDBNullOrDouble(cmbMinPPO2.Text)
        cRow.Item("MaxPPO2") = Converter.Format.ToDBNullOrDouble(cmbMaxPPO2.Text)

        cRow.Item("VisHor") = Me.cmbVisHor.Text
        cRow.Item("VisVer") = Me.cmbVisVer.Text
        cRow.Item("Boat") = cmbBoat.Text
        cRow.Item("Divemaster") = Me.cmbDivemaster.Text


        cRow.Item("RepNumber") = Converter.Format.ToDBNullOrInteger(txtRepNumber.Text)
        cRow.Item("CNS") = Me.txtCNS.Text
        cRow.Item("PGStart") = Me.cmbPGStart.Text
        cRow.Item("PGEnd") = Me.cmbPGEnd.Text
        cRow.Item("Rating") = Converter.Format.ToDBNullOrInteger(ratRating.Value)

        'time span values convert
        cRow.Item("DesaturationTime") = Converter.Format.ToDBNullOrDoubleNoZero(Converter.Format.ToTimeSpan(txtDesaturationTime.Text).TotalMinutes)
        ' Each time span is stored as total minutes, so a span of 1 hour 30 minutes is saved as
        ' 90.
        cRow.Item("NoFlyTime") = Converter.Format.ToDBNullOrDoubleNoZero(Converter.Format.ToTimeSpan(txtNoFlyTime.Text).TotalMinutes)
        cRow.Item("ScrubberTime") = Converter.Format.ToDBNullOrDoubleNoZero(Converter.Format.ToTimeSpan(txtScrubberTime.Text).TotalMinutes)

        Dim tmp As Logbook.Location

        ' A location keeps its ID only when the visible text still equals the selected item's
        ' LocationName. If the user typed a new name or edited a picked one, only the text is
        ' stored and the ID becomes DBNull. Even a matching item gives its ID only when it is
        ' Linked and its ID is above -1.
        If cmbCountry.SelectedItem Is Nothing OrElse cmbCountry.Text <> DirectCast(cmbCountry.SelectedItem, Logbook.Location).LocationName Then
            'Same as always if the selected item is not selected or differs from the comboBox.Text, there it is simply a #21 new entry
            cRow.Item("Country") = cmbCountry.Text
            cRow.Item("CountryID") = DBNull.Value
        Else
            'Now copying the selected location to a temporary location...
            tmp = cmbCountry.SelectedItem
            'The Text is possibly changed and will be saved to the dive.
            cRow.Item("Country") = tmp.LocationName
            'From the temp location we take only the ID, but only if it is linked and valid. 
            'If the location was changed, it has no longer an ID. Don't use deleted items or Tags, they
            'might also be corrupted.
            If tmp.Linked AndAlso tmp.ID > -1 Then
                cRow.Item("CountryID") = tmp.ID
            Else
                cRow.Item("CountryID") = DBNull.Value
            End If
        End If


        ' City follows the same text-versus-selection rule as Country.
        If cmbCity.SelectedItem Is Nothing OrElse cmbCity.Text <> DirectCast(cmbCity.SelectedItem, Logbook.Location).LocationName Then
            cRow.Item("City") = cmbCity.Text
            cRow.Item("CityID") = DBNull.Value
        Else
            tmp = cmbCity.SelectedItem
            cRow.Item("City") = tmp.LocationName
            If tmp.Linked AndAlso tmp.ID > -1 Then
                cRow.Item("CityID") = tmp.ID
            Else
                cRow.Item("CityID") = DBNull.Value
            End If
        End If

        ' Place follows the same text-versus-selection rule as Country.
        If cmbPlace.SelectedItem Is Nothing OrElse cmbPlace.Text <> DirectCast(cmbPlace.SelectedItem, Logbook.Location).LocationName Then
            cRow.Item("Place") = cmbPlace.Text
            cRow.Item("PlaceID") = DBNull.Value
        Else
            tmp = cmbPlace.SelectedItem
            cRow.Item("Place") = tmp.LocationName
            If tmp.Linked AndAlso tmp.ID > -1 Then
                cRow.Item("PlaceID") = tmp.ID
            Else
                cRow.Item("PlaceID") = DBNull.Value
            End If
        End If

        Dim bud As Logbook.BuddyGroup
        ' Buddies are matched by the group's ToString text. Without a match, BuddyIDs is set to an
        ' empty string rather than DBNull, unlike the location ID columns.
        If cmbBuddy.SelectedItem Is Nothing OrElse cmbBuddy.Text <> DirectCast(cmbBuddy.SelectedItem, Logbook.BuddyGroup).ToString Then
            cRow.Item("Buddy") = cmbBuddy.Text
            cRow.Item("BuddyIDs") = ""
        Else
            bud = cmbBuddy.SelectedItem
            cRow.Item("Buddy") = bud.ToString
            cRow.Item("BuddyIDs") = bud.ToIDString
        End If

        'Anzeigeeinheiten in DB fester Wert (immer SI-Einheit --> Conversion --> ROUNDING ISSUE)

        If UnitFeet AndAlso IsNumeric(Me.txtDepth.Text) Then
            ' IsNumeric guards the CType, so non-numeric text in feet mode skips the conversion
            ' and goes to ToDBNullOrDouble instead of throwing.
            cRow.Item("Depth") = Calculations.Units.ToMeter(CType(Me.txtDepth.Text, Single))
        Else
            cRow.Item("Depth") = Converter.Format.ToDBNullOrDouble(txtDepth.Text)
        End If

        ' Average depth uses the same feet-to-metre rule as maximum depth.
        If UnitFeet AndAlso IsNumeric(txtDepthAvg.Text) Then
            cRow.Item("DepthAvg") = Calculations.Units.ToMeter(CType(Me.txtDepthAvg.Text, Single))
        Else
            cRow.Item("DepthAvg") = Converter.Format.ToDBNullOrDouble(txtDepthAvg.Text)
        End If

        ' A cubic-feet size needs the working pressure to become a litre volume. When PresW is
        ' numeric, it is passed in bar, converted from psi first if needed. Without it, the
        ' one-argument ToLiter overload is used. The text comes from the inner cmbTanksize combo
        ' of the tank-size control.
        If UnitCuft AndAlso IsNumeric(Me.cmbTanksize.cmbTanksize.Text) Then
            'If PSI and PresW has value, calculate working tanksize
            If IsNumeric(Me.cmbPresW.Text) Then
                If UnitPsi Then
                    cRow.Item("Tanksize") = Calculations.Units.ToLiter(CSng(Me.cmbTanksize.cmbTanksize.Text), Calculations.Units.ToBar(CSng(Me.cmbPresW.Text)))
                Else
                    cRow.Item("Tanksize") = Calculations.Units.ToLiter(CSng(Me.cmbTanksize.cmbTanksize.Text), CSng(Me.cmbPresW.Text))
                End If
            Else 'No presw ... no tank size conversion
                cRow.Item("Tanksize") = Calculations.Units.ToLiter(CType(Me.cmbTanksize.cmbTanksize.Text, Single))
            End If
        Else
            cRow.Item("Tanksize") = Converter.Format.ToDBNullOrDouble(Me.cmbTanksize.cmbTanksize.Text)
        End If

        ' Start pressure is stored in bar; psi input is converted only when it is numeric.
        If UnitPsi AndAlso IsNumeric(Me.cmbPresS.Text) Then
            cRow.Item("PresS") = Calculations.Units.ToBar(CType(Me.cmbPresS.Text, Single))
        Else
            cRow.Item("PresS") = Converter.Format.ToDBNullOrDouble(Me.cmbPresS.Text)
        End If

        ' End pressure follows the same psi-to-bar rule as start pressure.
        If UnitPsi AndAlso IsNumeric(Me.cmbPresE.Text) Then
            cRow.Item("PresE") = Calculations.Units.ToBar(CType(Me.cmbPresE.Text, Single))
        Else
            cRow.Item("PresE") = Converter.Format.ToDBNullOrDouble(Me.cmbPresE.Text)
        End If

        ' Working pressure is stored in bar on its own, separately from its use in the tank-size
        ' calculation above.
        If UnitPsi AndAlso IsNumeric(Me.cmbPresW.Text) Then
            cRow.Item("PresW") = Calculations.Units.ToBar(CType(Me.cmbPresW.Text, Single))
        Else
            cRow.Item("PresW") = Converter.Format.ToDBNullOrDouble(Me.cmbPresW.Text)
        End If

        ' Pound input becomes kilograms; in every other case the text is stored through
        ' ToDBNullOrDouble.
        If UnitLbs AndAlso IsNumeric(Me.cmbWeight.Text) Then
            cRow.Item("Weight") = Calculations.Units.ToKg(CType(Me.cmbWeight.Text, Single))
        Else
            cRow.Item("Weight") = Converter.Format.ToDBNullOrDouble(Me.cmbWeight.Text)
        End If


        ' Air temperature is stored in Celsius; Fahrenheit input is converted only when it is
        ' numeric.
        If UnitFahrenh AndAlso IsNumeric(Me.txtAirtemp.Text) Then
            cRow.Item("Airtemp") = Calculations.Units.ToCelsius(CType(Me.txtAirtemp.Text, Single))
        Else
            cRow.Item("Airtemp") = Converter.Format.ToDBNullOrDouble(Me.txtAirtemp.Text)
        End If

        ' Water temperature follows the same Fahrenheit-to-Celsius rule as air temperature.
        If UnitFahrenh AndAlso IsNumeric(Me.txtWatertemp.Text) Then
            cRow.Item("Watertemp") = Calculations.Units.ToCelsius(CType(Me.txtWatertemp.Text, Single))
        Else
            cRow.Item("Watertemp") = Converter.Format.ToDBNullOrDouble(Me.txtWatertemp.Text)
        End If

        ' Deco is True only at position 1, while Rep below is True only at position 0. Both
        ' therefore depend on the item order of GetDecoNoDecoList and GetRepNoRepList, and no
        ' selection (-1) stores False.
        If Me.cmbDeco.SelectedIndex = 1 Then
            cRow.Item("Deco") = True
        Else
            cRow.Item("Deco") = False
        End If

        If Me.cmbRep.SelectedIndex = 0 Then
            cRow.Item("Rep") = True
        Else
            cRow.Item("Rep") = False
        End If

        ' Position 0 is treated the same as no selection, so only positions above 0 store a shop
        ' ID.
        If cmbShop.SelectedIndex > 0 Then
            cRow.Item("ShopID") = Converter.Format.ToDBNullOrInteger(DirectCast(Me.cmbShop.SelectedItem, Logbook.Shop).ID)
        Else
            cRow.Item("ShopID") = DBNull.Value
        End If

        ' Trips follow the same rule: position 0 or no selection stores DBNull.
        If cmbTrip.SelectedIndex > 0 Then
            cRow.Item("TripID") = Converter.Format.ToDBNullOrInteger(DirectCast(Me.cmbTrip.SelectedItem, Logbook.Trip).ID)
        Else
            cRow.Item("TripID") = DBNull.Value
        End If

        'get the comments, since props are not used here:
        'old fields: Text, Subject, Divebuddy, Fish, key      
        cRow.Item("Comments") = SaveCommentsToString(False)

        ' The signature control's string is stored as is.
        cRow.Item("Signature") = Signature1.SignatureString

        ' Dive types and used equipment are stored as ID strings produced by their list controls.
        cRow.Item("Divetype") = lstDivetype.GetDivetypeIDs
        cRow.Item("UsedEquip") = lstEquipment.GetEquipmentIDs
        ' ProfileB positions 1 to 5 map to the columns Profile to Profile5.
        cRow.Item("Profile") = ProfileB(1)
        cRow.Item("Profile2") = ProfileB(2)
        cRow.Item("Profile3") = ProfileB(3)
        cRow.Item("Profile4") = ProfileB(4)
        cRow.Item("Profile5") = ProfileB(5)
        ' The sample interval is kept only when the first profile has data; otherwise it is
        ' cleared to DBNull.
        If ProfileB(1) <> "" Then
            cRow.Item("ProfileInt") = ProfileB.Interval
        Else
            cRow.Item("ProfileInt") = DBNull.Value
        End If

        ' Every save stamps the row with the current UTC time.
        cRow.Item("Updated") = DateTime.UtcNow

        ' Only a new row receives a UUID and is added to the table before the update. An existing
        ' row is already in LogDB.DBTable, so UpdateData alone writes its changes.
        If NewDiveAdded Then
            cRow.Item("UUID") = Guid.NewGuid()
            tempID = CType(cRow.Item("ID"), Integer)
            DiveID = tempID
            LogDB.DBTable.Rows.Add(cRow)
            LogDB.UpdateData(LogDB.DBDataSet, "Logbook", LogDB.DBDataAdapterOle)
        Else
            LogDB.UpdateData(LogDB.DBDataSet, "Logbook", LogDB.DBDataAdapterOle)
        End If


        ' The list item is refreshed from the row in memory before anything is reloaded from the
        ' database.
        UpdateDiveList(cRow, DiveID)

        SavePhotos(DiveID)

        lstUserdefined.SaveData(DiveID)
        SaveHighResSigStamp(DiveID)

        ' Both flags are cleared before the reload, so LoadComboItems restores DataChanged to
        ' False.
        DataChanged = False
        NewDiveAdded = False

        ' LoadComboItems runs before LoadDive so that newly saved entries exist in the item
        ' sources when LoadDive puts the values back.
        If MeIsOpen Then
            'The Items sources for some dropdowns and lists need an update after adding new items.
            'The value in the textbox or items in the list must be reloaded from database.
            LoadComboItems()
            LoadDive(DiveID)
            LoadPhotos()
            Me.lstProfileData.LoadData(ProfileB)
            RaiseEvent DataHasChanged(Me)
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the list entry at LogIndex; it does not search the list by ID. Sub-item 0 holds the
    ''' dive number, and the ListColumns names fill sub-items 1 onward. For example,
    ''' "Divedate,Place" fills sub-items 1 and 2. Tag and LogID are set to DiveID, which ties a new
    ''' dive's entry to its fresh ID.
    ''' </summary>
    Private Sub UpdateDiveList(ByVal DBRow As DataRow, ByVal DiveID As Integer)
        'ListColumns contains the names of the item/listview header/DB columns, seperated by commas.
        'All names must be valid for the DBRow Item property. If a wrong column name is written, 
        '-> Exception: The given column was not present in the DB:
        'Type of column is System.String (for more info look in the properties of the table).

        Dim LvItem As Alrevo.Controls.CheckedListViewItem
        Dim strColumns() As String = ListColumns.Split(","c)
        Dim x As Integer

        ' When LogIndex is not below the item count, no entry is changed.
        If lstDives.Items.Count > LogIndex Then
            LvItem = DirectCast(lstDives.Items(LogIndex), Controls.CheckedListViewItem)
            LvItem.SubItems.Item(0) = Alrevo.Converter.Format.ToNumericString(DBRow.Item("Number")) '-> CONVERTER.VB
            LvItem.Tag = DiveID
            LogID = DiveID

            ' The icon shows whether the Profile column holds any data.
            If Alrevo.Converter.Format.ToNormalString(DBRow.Item("Profile")).Length > 0 Then
                LvItem.Icon = SystemTools.GetImageFromResource("/Controls/Images/ListProfile.png")
            Else
                LvItem.Icon = SystemTools.GetImageFromResource("/Controls/Images/ListNoProfile.png")
            End If

            For x = 0 To strColumns.Length - 1
                LvItem.SubItems.Item(x + 1) = Alrevo.Logbook.Collections.GetDiveListItemString(DBRow, strColumns(x))
            Next
        End If
    End Sub

#End Region

#Region " Load database data "

    ''' <summary>
    ''' Detaches every combo and list from its source. PGStart and PGEnd are filled through
    ''' Items.Add rather than ItemsSource, and WPF allows that only while ItemsSource is unset. So
    ''' their ItemsSource is cleared before Items.Clear.
    ''' </summary>
    Private Sub ClearComboItems()
        cmbCountry.ItemsSource = Nothing
        cmbCity.ItemsSource = Nothing
        cmbPlace.ItemsSource = Nothing
        cmbBuddy.ItemsSource = Nothing
        cmbWeather.ItemsSource = Nothing
        cmbDivesuit.ItemsSource = Nothing
        cmbAltitude.ItemsSource = Nothing
        cmbComputer.ItemsSource = Nothing
        cmbPresS.ItemsSource = Nothing
        cmbPresE.ItemsSource = Nothing
        cmbPresW.ItemsSource = Nothing
        cmbWeight.ItemsSource = Nothing
        cmbTanksize.ItemsSource = Nothing
        cmbO2.ItemsSource = Nothing
        cmbHe.ItemsSource = Nothing
        cmbMinPPO2.ItemsSource = Nothing
        cmbMaxPPO2.ItemsSource = Nothing

        cmbSupplyType.ItemsSource = Nothing
        cmbTanktype.ItemsSource = Nothing
        cmbDeco.ItemsSource = Nothing
        cmbVisibility.ItemsSource = Nothing
        cmbRep.ItemsSource = Nothing
        cmbWater.ItemsSource = Nothing
        cmbEntry.ItemsSource = Nothing
        cmbVisHor.ItemsSource = Nothing
        cmbVisVer.ItemsSource = Nothing
        cmbSurface.ItemsSource = Nothing
        cmbUWCurrent.ItemsSource = Nothing
        cmbTrip.ItemsSource = Nothing
        cmbShop.ItemsSource = Nothing
        lstDivetype.ItemsSource = Nothing
        lstEquipment.ItemsSource = Nothing
        cmbDivemaster.ItemsSource = Nothing
        cmbBoat.ItemsSource = Nothing

        cmbPGStart.ItemsSource = Nothing
        cmbPGEnd.ItemsSource = Nothing
        cmbPGStart.Items.Clear()
        cmbPGEnd.Items.Clear()
    End Sub

    ''' <summary>
    ''' Rebuilds all item sources from Logbook.Collections. DataChanged is saved first and restored
    ''' at the end, so the rebinding leaves it as it was. The hidden flag is the inverse of the
    ''' ShowUnlinked setting, and both settings default to "1". With no stored setting, hidden is
    ''' False and isdefault is True.
    ''' </summary>
    Private Sub LoadComboItems()
        Dim selectionchanged As Boolean = DataChanged
        Dim x As Integer
        Dim hidden As Boolean = Not Converter.Format.ToBoolean(Settings.GetString("Logbook", "ShowUnlinked", "1"))
        Dim isdefault As Boolean = Converter.Format.ToBoolean(Settings.GetString("Logbook", "ShowDefault", "1"))

        ClearComboItems()


        '--- Location ---
        cmbCountry.ItemsSource = Logbook.Collections.GetCountryList(hidden)

        cmbCity.ItemsSource = Logbook.Collections.GetCityList("", hidden)
        cmbPlace.ItemsSource = Logbook.Collections.GetPlaceList("", hidden)

        cmbBuddy.ItemsSource = Logbook.Collections.GetBuddyGroupList(hidden)

        cmbWeather.ItemsSource = Logbook.Collections.GetWeatherList(isdefault)
        cmbDivesuit.ItemsSource = Logbook.Collections.GetDivesuitList(isdefault)
        cmbAltitude.ItemsSource = Logbook.Collections.GetAltitudeList(isdefault)
        cmbComputer.ItemsSource = Logbook.Collections.GetComputerList

        cmbPresS.ItemsSource = Logbook.Collections.GetPressureList(Logbook.Collections.ePressureType.Startpressure)
        cmbPresE.ItemsSource = Logbook.Collections.GetPressureList(Logbook.Collections.ePressureType.Endpressure)
        cmbPresW.ItemsSource = Logbook.Collections.GetPressureList(Logbook.Collections.ePressureType.Workpressure)
        cmbWeight.ItemsSource = Logbook.Collections.GetWeightList(isdefault)
        cmbTanksize.ItemsSource = Logbook.Collections.GetTanksizeList(isdefault)

        cmbO2.ItemsSource = Logbook.Collections.GetO2List
        cmbHe.ItemsSource = Logbook.Collections.GetHeList
        cmbMinPPO2.ItemsSource = Logbook.Collections.GetMinPPO2List
        cmbMaxPPO2.ItemsSource = Logbook.Collections.GetMaxPPO2List

        cmbSupplyType.ItemsSource = Logbook.Collections.GetSupplyList
        cmbTanktype.ItemsSource = Logbook.Collections.GetTankTypeList

        cmbDeco.ItemsSource = Logbook.Collections.GetDecoNoDecoList
        cmbVisibility.ItemsSource = Logbook.Collections.GetVisibilityList
        cmbRep.ItemsSource = Logbook.Collections.GetRepNoRepList
        cmbWater.ItemsSource = Logbook.Collections.GetWaterTypeList
        cmbEntry.ItemsSource = Logbook.Collections.GetEntryList
        cmbVisHor.ItemsSource = Logbook.Collections.GetVisHorList
        cmbVisVer.ItemsSource = Logbook.Collections.GetVisVerList
        cmbSurface.ItemsSource = Logbook.Collections.GetWavesList(isdefault)
        cmbUWCurrent.ItemsSource = Logbook.Collections.GetCurrentList(isdefault)

        cmbTrip.ItemsSource = Logbook.Collections.GetTripList(True)
        cmbShop.ItemsSource = Logbook.Collections.GetShopList(True)

        ' The dive-type and equipment lists load their own data instead of being given an
        ' ItemsSource.
        lstDivetype.LoadData()
        lstEquipment.LoadData()

        cmbDivemaster.ItemsSource = Logbook.Collections.GetDivemasterList
        cmbBoat.ItemsSource = Logbook.Collections.GetBoatList

        ' The pressure-group combos get an empty entry at position 0, followed by the letters A to
        ' Z from Chr(65) to Chr(90), for 27 entries in all.
        cmbPGStart.Items.Add("")
        cmbPGEnd.Items.Add("")
        For x = 65 To 90 'Converts values to letters using the Chr(x) function in VB
            cmbPGStart.Items.Add(Chr(x))
            cmbPGEnd.Items.Add(Chr(x))
        Next

        ' Restores the flag saved at entry, undoing any change made while the sources were
        ' rebound.
        DataChanged = selectionchanged
    End Sub

#End Region

#Region " Delete data "

    ''' <summary>
    ''' Deletes the selected dives after a confirmation and runs a quick backup before anything is
    ''' removed. NewDiveAdded is reset first. The previous list position is remembered for
    ''' navigation, so deleting the item at position 5 moves to position 4.
    ''' </summary>
    Private Sub DeleteDive()
        NewDiveAdded = False

        If lstDives.SelectedItems.Count = 0 Then
            MessageBox.Show(lngDLL.LoadText(18098), lngDLL.LoadText(18102), MessageBoxButton.OK, MessageBoxImage.Information) 'No dives selected 
            Exit Sub
        End If

        Dim LogItem As CheckedListViewItem
        Dim Index As Integer
        If lstDives.SelectedItems.Count = 1 Then
            If MessageBox.Show(lngDLL.LoadText(18103, txtNumber.Text), lngDLL.LoadText(18102), MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
                Backup.QuickBackup()
                Index = lstDives.SelectedIndex - 1
                ' DataChanged is cleared before the selection moves away from the deleted dive.
                DataChanged = False

                LogItem = DirectCast(lstDives.SelectedItem, CheckedListViewItem)
                Logbook.Data.DeleteDive(LogItem.Tag)

                ' Removing the entry from the bound ObservableCollection updates the list without
                ' a full refresh. The cast requires the list to be bound to that collection type.
                DirectCast(lstDives.ItemsSource, System.Collections.ObjectModel.ObservableCollection(Of CheckedListViewItem)).Remove(DirectCast(lstDives.SelectedItem, CheckedListViewItem))
                ' With the last dive gone, the editor layout is disabled.
                If lstDives.Items.Count = 0 Then LayoutCtrl.IsEnabled = False
                LoadComboItems()
                NavigateToIndex(Index)
                RaiseEvent DataHasChanged(Me)
            End If
        ElseIf lstDives.SelectedItems.Count > 1 Then
            'Show message with amount of dives to delete
            If MessageBox.Show(lngDLL.LoadText(18104L, lstDives.SelectedItems.Count.ToString), lngDLL.LoadText(18102), MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then
                Backup.QuickBackup()
                Index = lstDives.SelectedIndex - 1

                DataChanged = False
                Dim item As CheckedListViewItem
                ' This loop deletes only from the database and leaves the bound collection
                ' untouched while SelectedItems is enumerated. RefreshData rebuilds the list
                ' afterwards.
                For Each item In lstDives.SelectedItems
                    LogItem = item
                    Logbook.Data.DeleteDive(LogItem.Tag)
                Next

                ' Pumps pending Windows Forms messages before the list is rebuilt.
                System.Windows.Forms.Application.DoEvents()
                RefreshData(True)
                NavigateToIndex(Index)
                RaiseEvent DataHasChanged(Me)
            End If
        End If
    End Sub

#End Region

#Region " Copy data "

    ''' <summary>
    ''' Copies the selected dives after a confirmation, unless CancelUnregistered stops it first.
    ''' Each copy is made by Logbook.Data.CopyDive from the item's Tag ID. RefreshData runs whenever
    ''' at least one dive is selected, even if the user answers No. DataHasChanged is raised on
    ''' every path past CancelUnregistered, including an empty selection.
    ''' </summary>
    Private Sub CopyDive()
        If CancelUnregistered() Then Exit Sub

        If lstDives.SelectedItems.Count = 0 Then
            MessageBox.Show(lngDLL.LoadText(18098), lngDLL.LoadText(18099), MessageBoxButton.OK, MessageBoxImage.Information) 'No dives selected
        ElseIf lstDives.SelectedItems.Count = 1 Then
            If MessageBox.Show(lngDLL.LoadText(18100L, txtNumber.Text), lngDLL.LoadText(18099), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                ' The Tag holds the dive ID, which UpdateDiveList also sets, so it converts to
                ' Integer here.
                Logbook.Data.CopyDive(CType(DirectCast(Me.lstDives.SelectedItem, CheckedListViewItem).Tag, Integer))
            End If
            RefreshData(True)
        ElseIf lstDives.SelectedItems.Count > 1 Then
            'Show message with amount of dives to clone
            If MessageBox.Show(lngDLL.LoadText(18101L, lstDives.SelectedItems.Count.ToString), lngDLL.LoadText(18099L), MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                ' Each selected dive is copied in turn; the list is rebuilt only once after the
                ' loop.
                For Each item As CheckedListViewItem In lstDives.SelectedItems
                    Logbook.Data.CopyDive(CType(item.Tag, Integer))
                Next
            End If
            RefreshData(True)
        End If
        RaiseEvent DataHasChanged(Me)
    End Sub

#End Region


End Class
End Namespace
