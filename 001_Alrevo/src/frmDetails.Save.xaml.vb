' Writes the edited fields of the current detail record back to the database and then refreshes
' the form. SaveData picks the table from m_DataType and reloads the row by ID into LogDB's
' "Details" table. It copies the control values into that row, converting units and thumbnailing
' images, and writes it back through the OLE adapter. When a country, city, place or buddy name
' changes, UpdateLogbookTable also rewrites the name copies stored in Logbook rows. The view is
' then reloaded and the previous selection restored.
Imports System.Windows
Imports Alrevo.Logbook
Imports Alrevo.Logbook.Tank.eCylinderSize
Imports Alrevo.Logbook.Equipment.eType
Imports Alrevo.Logbook.Equipment.eGearType
Imports Alrevo.Logbook.BuddyGroup.eRelation
Imports Alrevo.Tools
Imports Alrevo.Calculations
Imports Alrevo.Converter
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl


Namespace Alrevo
Partial Public Class frmDetails
    Inherits Window

#Region "Functions.Save"

    ''' <summary>
    ''' Saves modified data back to the database
    ''' </summary>
    ''' <param name="ID">ID of the data to update</param>
    Private Sub SaveData(ID As Integer)
        'Variables
        Dim sSQL As String
        Dim DT As DataRow
        Dim Thumb As System.Drawing.Image
        Dim RenameLocations As Boolean = False
        Dim NewName As String = ""
        ' SelectedIDs is read here because LoadData at the end rebuilds the list; the saved
        ' comma-separated string is fed back to SelectItem afterwards.
        Dim SelectedItems As String = SelectedIDs 'Remember the selected items before reloading the view
        Dim Photo As Photo
        Dim NewTripBuddies As String
        Dim bDateChanged As Boolean = False
        Dim TimeSpan As TimeSpan

        'Update the database
        Select Case m_DataType

            ' Each case below follows the same sequence: load the single row by ID, copy the
            ' control values into it, stamp Updated with UTC time, and call UpdateData. If the
            ' query does not return exactly one row, nothing is written for that case.
            Case eDataType.Country
                'Update the country table
                sSQL = String.Format("SELECT * FROM Country WHERE ID={0}", ID)
                LogDB.LoadData(sSQL, "Details")
                ' The row count must be exactly 1; a missing ID or duplicate rows skip the update,
                ' but the combo reload, event and view reload below still run.
                If LogDB.DBTable.Rows.Count = 1 Then
                    DT = LogDB.DBTable.Rows(0)
                    ' The old name is compared before it is overwritten. Only a real change sets
                    ' RenameLocations, which later triggers UpdateLogbookTable with NewName.
                    If Format.ToNormalString(DT.Item("Country")) <> txtCtryName.Text Then
                        RenameLocations = True
                    End If
                    NewName = txtCtryName.Text
                    DT.Item("Country") = txtCtryName.Text
                    DT.Item("Currency") = txtCtryCurrency.Text
                    DT.Item("CurFactor") = Format.ToDBNullOrDouble(txtCtryCurFactor.Text)
                    'Timezone
                    If TypeOf cmbCtryGmt.SelectedItem Is TimeZoneInfo Then
                        ' A selected TimeZoneInfo gives its base offset without daylight saving.
                        ' The sign is flipped before formatting, so a zone at +2 hours is stored
                        ' as -2 hours.
                        TimeSpan = DirectCast(cmbCtryGmt.SelectedItem, TimeZoneInfo).BaseUtcOffset
                        DT.Item("Gmt") = Format.ToDBNullOrTimeZone(Format.ToTimeZoneString(TimeSpan.Negate))
                    Else
                        ' Anything other than a TimeZoneInfo, for example text typed into the
                        ' combo, is passed to ToDBNullOrTimeZone as entered.
                        DT.Item("Gmt") = Format.ToDBNullOrTimeZone(cmbCtryGmt.Text)
                    End If
                    ' The file path in the image control's Tag is stored relative when
                    ' IsRelativePath is set, otherwise as given. The same pattern is used for
                    ' every image column below.
                    DT.Item("FlagPath") = IIf(IsRelativePath, Photo.GetRelativePath(picCtryFlag.Tag.ToString), picCtryFlag.Tag.ToString)
                    Photo = New Photo(picCtryFlag.Tag.ToString, picCtryFlag.Source)
                    ' There are three outcomes for the picture blob. An existing file is reduced
                    ' to a thumbnail and stored. An empty image control clears the column. A
                    ' control that shows an image whose file does not exist leaves the stored blob
                    ' untouched.
                    If Photo.Exists Then 'Cover photo
                        ' The image is fetched at 1000 and reduced to a 430 by 320 thumbnail
                        ' before being turned into a blob. The blob size is therefore bounded no
                        ' matter how large the source file is.
                        Thumb = Graphic.GenerateThumbnail(Photo.GetImage("TempPhoto", 1000), 430, 320, True)
                        DT.Item("FlagPic") = Database.ImageToBlob(Thumb, Nothing)
                    ElseIf picCtryFlag.Source Is Nothing Then
                        DT.Item("FlagPic") = DBNull.Value
                    End If
                    DT.Item("Comments") = txtCtryComments.Text
                    DT.Item("Updated") = DateTime.UtcNow
                    ' UpdateData pushes the changed "Details" row through the OLE data adapter.
                    ' Every field must be set before this call, because later edits to DT are not
                    ' saved.
                    LogDB.UpdateData(LogDB.DBDataSet, "Details", LogDB.DBDataAdapterOle)
                End If

            Case eDataType.City
                'Update the city table
                sSQL = String.Format("SELECT * FROM City WHERE ID={0}", ID)
                LogDB.LoadData(sSQL, "Details")
                If LogDB.DBTable.Rows.Count = 1 Then
                    DT = LogDB.DBTable.Rows(0)
                    If Format.ToNormalString(DT.Item("City")) <> txtCityName.Text Then
                        RenameLocations = True
                    End If
                    NewName = txtCityName.Text
                    DT.Item("City") = txtCityName.Text
                    ' The city type is stored as the combo's SelectedIndex, so the order of the
                    ' combo items decides the stored value. An empty selection stores -1.
                    DT.Item("Type") = cmbCityType.SelectedIndex
                    DT.Item("Comments") = txtCityComments.Text
                    DT.Item("MapPath") = IIf(IsRelativePath, Photo.GetRelativePath(picCityMap.Tag.ToString), picCityMap.Tag.ToString)
                    Photo = New Photo(picCityMap.Tag.ToString, picCityMap.Source)
                    If Photo.Exists Then 'Cover photo
                        Thumb = Graphic.GenerateThumbnail(Photo.GetImage("TempPhoto", 1000), 430, 320, True)
                        DT.Item("Map") = Database.ImageToBlob(Thumb, Nothing)
                    ElseIf picCityMap.Source Is Nothing Then
                        DT.Item("Map") = DBNull.Value
                    End If
                    DT.Item("Updated") = DateTime.UtcNow
                    LogDB.UpdateData(LogDB.DBDataSet, "Details", LogDB.DBDataAdapterOle)
                End If

            Case eDataType.Place
                'Update the place table
                sSQL = String.Format("SELECT * FROM Place WHERE ID={0}", ID)
                LogDB.LoadData(sSQL, "Details")
                If LogDB.DBTable.Rows.Count = 1 Then
                    DT = LogDB.DBTable.Rows(0)
                    If Format.ToNormalString(DT.Item("Place")) <> txtPlaceName.Text Then
                        RenameLocations = True
                    End If
                    NewName = txtPlaceName.Text
                    DT.Item("Place") = txtPlaceName.Text
                    ' The location panel's change handler runs first, so Lat and Lon are read only
                    ' after it has executed.
                    LocPanel_ValueChanged()
                    DT.Item("Lat") = LocPanel.Lat
                    DT.Item("Lon") = LocPanel.Lon
                    ' When feet are the display unit, a numeric depth is converted to metres.
                    ' Non-numeric text skips the conversion and goes through ToDBNullOrDouble
                    ' unconverted.
                    If UnitFeet AndAlso IsNumeric(txtPlaceDepth.Text) Then
                        'Save in meter
                        DT.Item("MaxDepth") = Units.ToMeter(CSng(txtPlaceDepth.Text))
                    Else
                        DT.Item("MaxDepth") = Format.ToDBNullOrDouble(txtPlaceDepth.Text)
                    End If
                    ' Rating, water type and the other combos follow the same rules as in the
                    ' other cases: the rating passes through ToDBNullOrInteger and the water type
                    ' is stored as an index.
                    DT.Item("Rating") = Format.ToDBNullOrInteger(ratPlace.Value)
                    DT.Item("Water") = cmbPlaceWaterType.SelectedIndex
                    DT.Item("WaterName") = cmbPlaceWaterName.Text
                    DT.Item("Altitude") = cmbPlaceAltitude.Text
                    DT.Item("Difficulty") = cmbPlaceDifficulty.Text
                    DT.Item("Comments") = txtPlaceComments.Text
                    DT.Item("MapPath") = IIf(IsRelativePath, Photo.GetRelativePath(picPlaceMap.Tag.ToString), picPlaceMap.Tag.ToString)
                    Photo = New Photo(picPlaceMap.Tag.ToString, picPlaceMap.Source)
                    If Photo.Exists Then 'Cover photo
                        Thumb = Graphic.GenerateThumbnail(Photo.GetImage("TempPhoto", 1000), 430, 320, True)
                        DT.Item("Map") = Database.ImageToBlob(Thumb, Nothing)
                    ElseIf picPlaceMap.Source Is Nothing Then
                        DT.Item("Map") = DBNull.Value
                    End If
                    DT.Item("Updated") = DateTime.UtcNow
                    LogDB.UpdateData(LogDB.DBDataSet, "Details", LogDB.DBDataAdapterOle)
                End If

            ' Buddies and shops share one set of address and photo controls. Only the name fields
            ' differ: a shop stores txtBuddyFirstname as ShopName and never sets RenameLocations.
            Case eDataType.Buddy, eDataType.Shop
                'Update the buddy or shop table
                If m_DataType = eDataType.Buddy Then
                    sSQL = String.Format("SELECT * FROM Buddy WHERE ID={0}", ID)
                Else
                    sSQL = String.Format("SELECT * FROM Shop WHERE ID={0}", ID)
                End If
                LogDB.LoadData(sSQL, "Details")
                If LogDB.DBTable.Rows.Count = 1 Then
                    DT = LogDB.DBTable.Rows(0)
                    If m_DataType = eDataType.Buddy Then
                        ' A change to either first or last name counts as a rename. NewName is
                        ' built here, but the Buddy branch of UpdateLogbookTable reads the text
                        ' boxes directly instead of using it.
                        If Format.ToNormalString(DT.Item("Firstname")) <> txtBuddyFirstname.Text OrElse Format.ToNormalString(DT.Item("Lastname")) <> txtBuddyLastname.Text Then
                            RenameLocations = True
                        End If
                        NewName = Buddy.BuddyToString(txtBuddyFirstname.Text, txtBuddyLastname.Text)
                        DT.Item("Firstname") = txtBuddyFirstname.Text
                        DT.Item("Lastname") = txtBuddyLastname.Text
                        Dim dBirthdate As Date
                        ' Text that parses as a date takes priority over the picker's
                        ' SelectedDate. If neither holds a date, ToDBNullOrDate receives the
                        ' picker value, which may be Nothing.
                        DT.Item("Birthdate") = Format.ToDBNullOrDate(IIf(Date.TryParse(cmbBuddyBirthdate.Text, dBirthdate), dBirthdate, cmbBuddyBirthdate.SelectedDate))
                    Else
                        DT.Item("ShopName") = txtBuddyFirstname.Text
                        DT.Item("ShopType") = cmbShopType.Text
                        DT.Item("Rating") = Format.ToDBNullOrInteger(ratShop.Value)
                    End If
                    DT.Item("Street") = txtBuddyStreet.Text
                    DT.Item("Zip") = txtBuddyZip.Text
                    DT.Item("City") = txtBuddyCity.Text
                    DT.Item("State") = cmbBuddyState.Text
                    DT.Item("Country") = cmbBuddyCountry.Text
                    DT.Item("Phone") = txtBuddyPhone.Text
                    DT.Item("Mobile") = txtBuddyMobile.Text
                    DT.Item("Fax") = txtBuddyFax.Text
                    DT.Item("Email") = txtBuddyEmail.Text
                    DT.Item("Url") = txtBuddyUrl.Text
                    DT.Item("Comments") = txtBuddyComments.Text
                    DT.Item("PhotoPath") = IIf(IsRelativePath, Photo.GetRelativePath(picBuddyPhoto.Tag.ToString), picBuddyPhoto.Tag.ToString)
                    Photo = New Photo(picBuddyPhoto.Tag.ToString, picBuddyPhoto.Source)
                    If Photo.Exists Then 'Cover photo
                        Thumb = Graphic.GenerateThumbnail(Photo.GetImage("TempPhoto", 1000), 430, 320, True)
                        DT.Item("Photo") = Database.ImageToBlob(Thumb, Nothing)
                    ElseIf picBuddyPhoto.Source Is Nothing Then
                        DT.Item("Photo") = DBNull.Value
                    End If
                    DT.Item("Updated") = DateTime.UtcNow
                    LogDB.UpdateData(LogDB.DBDataSet, "Details", LogDB.DBDataAdapterOle)
                End If

            Case eDataType.Equipment
                'Update the equipment table
                sSQL = String.Format("SELECT * FROM Equipment WHERE ID={0}", ID)
                LogDB.LoadData(sSQL, "Details")
                If LogDB.DBTable.Rows.Count = 1 Then
                    DT = LogDB.DBTable.Rows(0)
                    DT.Item("Object") = txtEquipObject.Text
                    DT.Item("Manufacturer") = cmbEquipManufacturer.Text
                    ' The four service dates use the same order: parsed text first, then the
                    ' picker value. The DateRNO picker is saved into the O2ServiceDate column.
                    Dim dDateP, dDateR, dDateRN, dDateRNO As Date
                    DT.Item("DateP") = Format.ToDBNullOrDate(IIf(Date.TryParse(cmbEquipDateP.Text, dDateP), dDateP, cmbEquipDateP.SelectedDate))
                    DT.Item("DateR") = Format.ToDBNullOrDate(IIf(Date.TryParse(cmbEquipDateR.Text, dDateR), dDateR, cmbEquipDateR.SelectedDate))
                    DT.Item("DateRN") = Format.ToDBNullOrDate(IIf(Date.TryParse(cmbEquipDateRN.Text, dDateRN), dDateRN, cmbEquipDateRN.SelectedDate))
                    DT.Item("O2ServiceDate") = Format.ToDBNullOrDate(IIf(Date.TryParse(cmbEquipDateRNO.Text, dDateRNO), dDateRNO, cmbEquipDateRNO.SelectedDate))
                    DT.Item("Inactive") = chkEquipInactive.IsChecked
                    DT.Item("Serial") = txtEquipSerial.Text
                    DT.Item("Warranty") = txtEquipWarranty.Text
                    DT.Item("Shop") = cmbEquipShop.Text
                    DT.Item("Price") = Format.ToDBNullOrDouble(txtEquipPrice.Text)
                    ' When pounds are the display unit, a numeric weight is converted to kilograms
                    ' before storing. Non-numeric input is handled as in the depth case above.
                    If UnitLbs AndAlso IsNumeric(txtEquipWeight.Text) Then
                        'Save in kg
                        DT.Item("Weight") = Units.ToKg(CSng(txtEquipWeight.Text))
                    Else
                        DT.Item("Weight") = Format.ToDBNullOrDouble(txtEquipWeight.Text)
                    End If
                    DT.Item("Comments") = txtEquipComments.Text
                    DT.Item("PhotoPath") = IIf(IsRelativePath, Photo.GetRelativePath(picEquipPhoto.Tag.ToString), picEquipPhoto.Tag.ToString)
                    Photo = New Photo(picEquipPhoto.Tag.ToString, picEquipPhoto.Source)
                    If Photo.Exists Then 'Cover photo
                        Thumb = Graphic.GenerateThumbnail(Photo.GetImage("TempPhoto", 1000), 430, 320, True)
                        DT.Item("Photo") = Database.ImageToBlob(Thumb, Nothing)
                    ElseIf picEquipPhoto.Source Is Nothing Then
                        DT.Item("Photo") = DBNull.Value
                    End If
                    DT.Item("Updated") = DateTime.UtcNow
                    LogDB.UpdateData(LogDB.DBDataSet, "Details", LogDB.DBDataAdapterOle)
                    'Show the equipment revision warning
                    If SystemTools.RunsOnWin10(19041) Then
                        Equipment.ShowRevisionWarning()
                    End If
                End If

            Case eDataType.Trip
                'Update the trip table
                sSQL = String.Format("SELECT * FROM Trip WHERE ID={0}", ID)
                LogDB.LoadData(sSQL, "Details")
                If LogDB.DBTable.Rows.Count = 1 Then
                    DT = LogDB.DBTable.Rows(0)
                    DT.Item("TripName") = txtTripName.Text
                    ' Index 0 of the country and shop combos is treated as "none" and stores
                    ' DBNull. Any higher index must hold a Country or Shop object for the
                    ' DirectCast to succeed.
                    If cmbTripCountry.SelectedIndex > 0 Then
                        DT.Item("CountryID") = Format.ToDBNullOrInteger(DirectCast(cmbTripCountry.SelectedItem, Alrevo.Logbook.Country).ID)
                    Else
                        DT.Item("CountryID") = DBNull.Value
                    End If
                    If cmbTripShop.SelectedIndex > 0 Then
                        DT.Item("ShopID") = Format.ToDBNullOrInteger(DirectCast(cmbTripShop.SelectedItem, Alrevo.Logbook.Shop).ID)
                    Else
                        DT.Item("ShopID") = DBNull.Value
                    End If
                    Dim DateS As Date?
                    Dim DateE As Date?
                    Dim dDate As Date
                    ' DateS and DateE are nullable so that an empty field can be stored as DBNull.
                    ' ToDateOrEmptyDate is used for the comparison, so an empty old value and an
                    ' empty new value count as unchanged.
                    DateS = IIf(Date.TryParse(cmbTripDateS.Text, dDate), dDate, cmbTripDateS.SelectedDate)
                    'Check if the trip has moved
                    If Format.ToDateOrEmptyDate(DateS) <> Format.ToDateOrEmptyDate(DT.Item("StartDate")) Then
                        bDateChanged = True
                    End If
                    ' StartDate is written only after the comparison above, because the comparison
                    ' must read the old value from DT.
                    DT.Item("StartDate") = Format.ToDBNullOrDate(DateS)
                    DateE = IIf(Date.TryParse(cmbTripDateE.Text, dDate), dDate, cmbTripDateE.SelectedDate)
                    'Check if the trip has moved
                    If Format.ToDateOrEmptyDate(DateE) <> Format.ToDateOrEmptyDate(DT.Item("EndDate")) Then
                        bDateChanged = True
                    End If
                    DT.Item("EndDate") = Format.ToDBNullOrDate(DateE)
                    DT.Item("Rating") = Format.ToDBNullOrInteger(ratTrip.Value)
                    'Buddies - can be missing or arranged in different order
                    NewTripBuddies = ""
                    ' The list is rebuilt from scratch in display order, so removed or reordered
                    ' buddies are reflected. For example, buddies 3, 7 and 12 give "3,7,12,",
                    ' trimmed to "3,7,12". An empty list stores "".
                    For Each bud As Buddy In lstTripBuddies.Items
                        NewTripBuddies &= bud.ID.ToString & ","
                    Next
                    DT.Item("BuddyIDs") = NewTripBuddies.TrimEnd(","c)
                    DT.Item("Comments") = txtTripComments.Text
                    DT.Item("PhotoPath") = IIf(IsRelativePath, Photo.GetRelativePath(picTripPhoto.Tag.ToString), picTripPhoto.Tag.ToString)
                    Photo = New Photo(picTripPhoto.Tag.ToString, picTripPhoto.Source)
                    If Photo.Exists Then 'Cover photo
                        Thumb = Graphic.GenerateThumbnail(Photo.GetImage("TempPhoto", 1000), 430, 320, True)
                        DT.Item("Photo") = Database.ImageToBlob(Thumb, Nothing)
                    ElseIf picTripPhoto.Source Is Nothing Then
                        DT.Item("Photo") = DBNull.Value
                    End If
                    DT.Item("Updated") = DateTime.UtcNow
                    LogDB.UpdateData(LogDB.DBDataSet, "Details", LogDB.DBDataAdapterOle)
                    'Check if any dives need to be assigned to the updated trip
                    If bDateChanged Then
                        ' Dive reassignment is only offered when the dates changed and both date
                        ' fields hold text that IsDate accepts.
                        If IsDate(cmbTripDateS.Text) AndAlso IsDate(cmbTripDateE.Text) Then
                            'Check if any dives in the date range need to be assigned to this trip
                            If LogDB.SQLScalar(String.Format("SELECT Count(ID) FROM Logbook WHERE Divedate BETWEEN #{0:M\/d\/yyyy}# AND #{1:M\/d\/yyyy}#", DT.Item("StartDate"), DT.Item("EndDate")), 0) > 0 Then
                                ' The prompt defaults to Yes. Declining leaves the dives
                                ' unchanged, but the trip itself is already saved.
                                If MessageBox.Show(lngDLL.LoadText(4610, cmbTripDateS.Text, cmbTripDateE.Text), txtTripName.Text, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                                    'Yes, so update all dives found within this daterange
                                    TripAssignDives(ID, CDate(DT.Item("StartDate")), CDate(DT.Item("EndDate")))
                                End If
                            End If
                        End If
                    End If
                    ' bDateChanged is cleared so the flag never carries over past this case.
                    bDateChanged = False
                End If

            Case eDataType.Fish
                'Update the fish table
                sSQL = String.Format("SELECT * FROM Fish WHERE ID={0}", ID)
                LogDB.LoadData(sSQL, "Details")
                If LogDB.DBTable.Rows.Count = 1 Then
                    DT = LogDB.DBTable.Rows(0)
                    DT.Item("CommonName") = txtFishCommonName.Text
                    DT.Item("CommonCat") = cmbFishCommonCat.Text
                    DT.Item("ScientificName") = txtFishScientificName.Text
                    DT.Item("Kingdom") = cmbFishKingdom.Text
                    DT.Item("Phylum") = cmbFishPhylum.Text
                    DT.Item("Class") = cmbFishClass.Text
                    DT.Item("Ord") = cmbFishOrder.Text
                    DT.Item("Family") = cmbFishFamily.Text
                    DT.Item("Genus") = cmbFishGenus.Text
                    DT.Item("Comments") = txtFishComments.Text
                    ' The legal text comes from the photo control's ToolTip and passes through
                    ' ToDBNull.
                    DT.Item("Legal") = Format.ToDBNull(picFishPhoto.ToolTip)
                    DT.Item("PhotoPath") = IIf(IsRelativePath, Photo.GetRelativePath(picFishPhoto.Tag.ToString), picFishPhoto.Tag.ToString)
                    Photo = New Photo(picFishPhoto.Tag.ToString, picFishPhoto.Source)
                    If Photo.Exists Then 'Cover photo
                        Thumb = Graphic.GenerateThumbnail(Photo.GetImage("TempPhoto", 1000), 430, 320, True)
                        DT.Item("Photo") = Database.ImageToBlob(Thumb, Nothing)
                    ElseIf picFishPhoto.Source Is Nothing Then
                        DT.Item("Photo") = DBNull.Value
                    End If
                    DT.Item("Updated") = DateTime.UtcNow
                    LogDB.UpdateData(LogDB.DBDataSet, "Details", LogDB.DBDataAdapterOle)
                End If

        End Select
        'Reload the comboboxes
        LoadComboItems()

        'Update the logbook table if necessary 
        If RenameLocations Then UpdateLogbookTable(ID, NewName)

        ' Listeners are notified after all database writes, including the Logbook renames.
        ' DataChanged is then cleared so the form no longer treats the edits as pending.
        RaiseEvent DataHasChanged(Me)
        DataChanged = False

        'Reload the contents
        If txtSearch.Text <> txtSearch.TextHint Then
            ' When the search box holds real text rather than its hint, the filter is reapplied so
            ' the saved record appears in the same filtered view.
            LoadData(txtSearch.Text)
        Else
            LoadData()
        End If

        'Restore checkbox selection if applicable
        If ShowCheckboxes AndAlso SelectedItems <> "" Then SelectItem(SelectedItems.Split(","c))

        ' The saved record is selected last, after any checkbox selection has been restored.
        SelectItem(ID)
    End Sub

    ''' <summary>
    ''' Updates the name of a location/person in the database logbook table when name is changed
    ''' </summary>
    ''' <param name="ID">ID of the location in the logbook table to fix</param>
    ''' <param name="NewName">The new name</param>
    Private Sub UpdateLogbookTable(ID As Integer, NewName As String)
        ' Logbook rows keep their own copy of each location or buddy name, so a rename must be
        ' pushed into them here. Only the four cases that can set RenameLocations are handled;
        ' other data types fall through and nothing is changed.
        Dim sSQL As String = ""
        Dim Buddies() As String
        Dim b1 As Integer
        Dim Group As BuddyGroup

        'Update the location name in the logbook table
        Select Case m_DataType
            Case eDataType.Country
                ' Every Logbook row that points to this country by CountryID gets the new name.
                ' Its Updated column is set to the current UTC time. The name passes through
                ' SQL.ToSQLString before it is placed in the quoted literal.
                sSQL = String.Format("UPDATE Logbook SET Country='{0}', Updated='{1}' WHERE CountryID={2}", SQL.ToSQLString(NewName), DateTime.UtcNow, ID)
                LogDB.SQLQuery(sSQL)

            Case eDataType.City
                sSQL = String.Format("UPDATE Logbook SET City='{0}', Updated='{1}' WHERE CityID={2}", SQL.ToSQLString(NewName), DateTime.UtcNow, ID)
                LogDB.SQLQuery(sSQL)

            Case eDataType.Place
                sSQL = String.Format("UPDATE Logbook SET Place='{0}', Updated='{1}' WHERE PlaceID={2}", SQL.ToSQLString(NewName), DateTime.UtcNow, ID)
                LogDB.SQLQuery(sSQL)

            Case eDataType.Buddy
                ' LIKE selects candidate rows whose BuddyIDs text contains the ID's digits. The
                ' exact match is then checked per entry below, so a candidate such as 12 when
                ' looking for 1 is not updated.
                sSQL = String.Format("SELECT ID, Buddy, BuddyIDs, Updated FROM Logbook WHERE BuddyIDs LIKE '%{0}%'", ID)
                LogDB.LoadData(sSQL, "Logbook")
                If LogDB.DBTable.Rows.Count > 0 Then
                    'We work with ID's since name could occur more than once
                    For Each DR As DataRow In LogDB.DBTable.Rows
                        ' BuddyIDs is split on commas. Each entry must convert with CInt, and its
                        ' position is used as the index into the parsed Buddy group.
                        Buddies = Format.ToNormalString(DR.Item("BuddyIDs")).Split(","c)
                        For b1 = 0 To Buddies.Length - 1
                            ' The position of the ID in BuddyIDs selects which entry in the Buddy
                            ' text to rename. This relies on both lists being in the same order.
                            ' For example, with BuddyIDs "4,9" and ID 9, entry 1 of the group is
                            ' changed.
                            If CInt(Buddies(b1)) = ID Then
                                'This buddy name needs to be updated
                                Group = New BuddyGroup(Format.ToNormalString(DR.Item("Buddy")))
                                Group.Buddies(b1).FirstName = txtBuddyFirstname.Text
                                Group.Buddies(b1).LastName = txtBuddyLastname.Text
                                ' The whole group is written back as text using the group's
                                ' ToString, with the row's own ID as the key. Only that Logbook
                                ' row is touched.
                                sSQL = String.Format("UPDATE Logbook SET Buddy='{0}', Updated='{1}' WHERE ID={2}", SQL.ToSQLString(Group.ToString), DateTime.UtcNow, DR.Item("ID"))
                                LogDB.SQLQuery(sSQL)
                                ' The loop leaves a row after its first match, so a buddy listed
                                ' twice in one dive only has the first occurrence renamed.
                                Exit For
                            End If
                        Next
                    Next
                End If

        End Select

    End Sub

#End Region

End Class
End Namespace
