' Fills the detail form with one record of the kind chosen by m_DataType: Country, City, Place,
' Buddy, Shop, Equipment, Trip or Fish. The record is read by ID through LogDB, and its columns
' are copied into that kind's controls. Each branch follows the same path: enable or disable the
' tab, take the loaded row or a blank one, format each column with the Converter.Format helpers,
' then show the record's picture from a file on disk or from a blob column and call the matching
' Toggle method. After the branch, the toolbar state, the DataChanged flag and the dive list are
' updated, and each picture step overwrites the form-level IsRelativePath field.
Imports System.Data.SQLite
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Navigation
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Grid.TreeList
Imports DevExpress.XtraScheduler.VCalendar
Imports Alrevo.Language.Tools
Imports Alrevo.Tools
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsPresentation
Imports ThoughtWorks.QRCode.Codec.Util
Imports Xceed.Wpf.Toolkit

Namespace Alrevo
Partial Public Class frmDetails
    Inherits Window

    ''' <summary>
    ''' Loads record ID for the current m_DataType. An ID of -1 stands for no record: it disables
    ''' the tab and the toolbar actions, and when its query finds no row the controls are filled
    ''' from a blank row.
    ''' </summary>
    Private Sub ShowData(ID As Integer)
        Dim _SqlQuery As String
        Dim rowCurrent As DataRow
        ' m_Cmd and m_Int are scratch values shared by several branches. m_Int holds the city type
        ' index, and for equipment first a dive count and then a minute total. m_Cmd builds the
        ' revision text and later holds the raw price text.
        Dim m_Cmd As String
        Dim m_Int As Integer
        Dim m_Photo As Logbook.Photo
        Select Case m_DataType
            Case eDataType.Country
                ' With ID -1 the tab is disabled so nothing can be edited, but the query below
                ' still runs and the controls are still overwritten.
                If ID = -1 Then
                    tabCountry.IsEnabled = False
                Else
                    tabCountry.IsEnabled = True
                End If
                ' ID is an Integer, so the formatted SQL gets only digits, with a leading minus
                ' for -1.
                _SqlQuery = String.Format("SELECT * FROM Country WHERE ID={0}", ID)
                LogDB.LoadData(_SqlQuery, "Details")
                ' The result is read back through LogDB.DBTable. Exactly one row is taken as the
                ' record; zero or several rows fall back to NewRow, a detached row whose columns
                ' hold their defaults (DBNull unless a column defines one), so every field below
                ' gets its empty form.
                If LogDB.DBTable.Rows.Count = 1 Then
                    rowCurrent = LogDB.DBTable.Rows(0)
                Else
                    rowCurrent = LogDB.DBTable.NewRow
                End If
                txtCtryName.Text = Converter.Format.ToNormalString(rowCurrent.Item("Country"))
                txtCtryCurrency.Text = Converter.Format.ToNormalString(rowCurrent.Item("Currency"))
                txtCtryCurFactor.Text = Converter.Format.ToNormalString(rowCurrent.Item("CurFactor"))
                cmbCtryGmt.Text = Converter.Format.ToTimeZoneString(rowCurrent.Item("Gmt"))
                txtCtryComments.Text = Converter.Format.ToNormalString(rowCurrent.Item("Comments"))
                ' The picture path is kept in the image's Tag so it stays with the control. A
                ' relative path is made absolute before the existence check, and the Tag keeps the
                ' absolute form.
                picCtryFlag.Tag = Converter.Format.ToNormalString(rowCurrent.Item("FlagPath"))
                IsRelativePath = Logbook.Photo.IsRelativePath(picCtryFlag.Tag)
                If IsRelativePath Then
                    picCtryFlag.Tag = Logbook.Photo.GetAbsolutePath(picCtryFlag.Tag)
                End If
                ' A file found on disk wins over the blob. GetImageSource is asked for size 1000,
                ' and an exception while loading leaves the image empty instead of falling back to
                ' FlagPic; only a missing file makes the FlagPic column the source.
                If Logbook.Photo.Exists(picCtryFlag.Tag.ToString) Then
                    Try
                        m_Photo = New Logbook.Photo With {.Path = picCtryFlag.Tag.ToString}
                        picCtryFlag.Source = m_Photo.GetImageSource(1000)
                    Catch ex As Exception
                        picCtryFlag.Source = Nothing
                    End Try
                Else
                    'Load file from database
                    picCtryFlag.Source = Tools.Database.ImageFromBlob(rowCurrent.Item("FlagPic"))
                End If
                ' Runs only after Source has its final value for this record.
                ToggleCountryFlag()
            Case eDataType.City
                If ID = -1 Then
                    tabCity.IsEnabled = False
                Else
                    tabCity.IsEnabled = True
                End If
                _SqlQuery = String.Format("SELECT * FROM City WHERE ID={0}", ID)
                LogDB.LoadData(_SqlQuery, "Details")
                If LogDB.DBTable.Rows.Count = 1 Then
                    rowCurrent = LogDB.DBTable.Rows(0)
                Else
                    rowCurrent = LogDB.DBTable.NewRow
                End If
                txtCityName.Text = Converter.Format.ToNormalString(rowCurrent.Item("City"))
                m_Int = Converter.Format.ToNumericInt(rowCurrent.Item("Type"))
                ' The stored type becomes a list index only inside the combo's range. With 4
                ' items, 0 to 3 select an item, while 4 or -1 leave SelectedIndex unchanged,
                ' possibly still showing the previous record's type.
                If m_Int >= 0 And m_Int < cmbCityType.Items.Count Then cmbCityType.SelectedIndex = m_Int
                txtCityComments.Text = Converter.Format.ToNormalString(rowCurrent.Item("Comments"))
                picCityMap.Tag = Converter.Format.ToNormalString(rowCurrent.Item("MapPath"))
                IsRelativePath = Logbook.Photo.IsRelativePath(picCityMap.Tag)
                If IsRelativePath Then
                    picCityMap.Tag = Logbook.Photo.GetAbsolutePath(picCityMap.Tag)
                End If
                If Logbook.Photo.Exists(picCityMap.Tag.ToString) Then
                    Try
                        m_Photo = New Logbook.Photo With {.Path = picCityMap.Tag.ToString}
                        picCityMap.Source = m_Photo.GetImageSource(1000)
                    Catch ex As Exception
                        picCityMap.Source = Nothing
                    End Try
                Else
                    'Load file from database
                    picCityMap.Source = Tools.Database.ImageFromBlob(rowCurrent.Item("Map"))
                End If
                ToggleCityMap()
            Case eDataType.Place
                If ID = -1 Then
                    tabPlace.IsEnabled = False
                Else
                    tabPlace.IsEnabled = True
                End If
                _SqlQuery = String.Format("SELECT * FROM Place WHERE ID={0}", ID)
                LogDB.LoadData(_SqlQuery, "Details")
                ' Handed over right after LoadData, while DBTable still holds this Place query
                ' result with zero or one row.
                clsGoogleEarth.DiveTable = LogDB.DBTable
                If LogDB.DBTable.Rows.Count = 1 Then
                    rowCurrent = LogDB.DBTable.Rows(0)
                Else
                    rowCurrent = LogDB.DBTable.NewRow
                End If
                txtPlaceName.Text = Converter.Format.ToNormalString(rowCurrent.Item("Place"))
                ' Latitude and longitude go to SetCoordinates as text, in that order.
                SetCoordinates(Converter.Format.ToNormalString(rowCurrent.Item("Lat")), Converter.Format.ToNormalString(rowCurrent.Item("Lon")))
                ' Depth is converted to feet only when the feet unit is on and a value exists, so
                ' a null depth is never converted. The result is rounded with Math.Round's default
                ' to-even rule: a converted 98.43 shows 98, and 98.5 also shows 98.
                If Common.UnitFeet AndAlso Not Converter.Format.IsNull(rowCurrent.Item("MaxDepth")) Then
                    txtPlaceDepth.Text = Math.Round(Calculations.Units.ToFeet(rowCurrent.Item("MaxDepth"))).ToString
                Else
                    txtPlaceDepth.Text = Converter.Format.ToNumericString(rowCurrent.Item("MaxDepth"))
                End If
                ratPlace.Value = Converter.Format.ToNumericSng(rowCurrent.Item("Rating"))
                cmbPlaceWaterType.SelectedIndex = Converter.Format.ToListIndex(rowCurrent.Item("Water"))
                cmbPlaceWaterName.Text = Converter.Format.ToNormalString(rowCurrent.Item("WaterName"))
                cmbPlaceAltitude.Text = Converter.Format.ToNormalString(rowCurrent.Item("Altitude"))
                cmbPlaceDifficulty.Text = Converter.Format.ToNormalString(rowCurrent.Item("Difficulty"))
                txtPlaceComments.Text = Converter.Format.ToNormalString(rowCurrent.Item("Comments"))
                picPlaceMap.Tag = Converter.Format.ToNormalString(rowCurrent.Item("MapPath"))
                IsRelativePath = Logbook.Photo.IsRelativePath(picPlaceMap.Tag)
                If IsRelativePath Then
                    picPlaceMap.Tag = Logbook.Photo.GetAbsolutePath(picPlaceMap.Tag)
                End If
                If Logbook.Photo.Exists(picPlaceMap.Tag.ToString) Then
                    Try
                        m_Photo = New Logbook.Photo With {.Path = picPlaceMap.Tag.ToString}
                        picPlaceMap.Source = m_Photo.GetImageSource(1000)
                    Catch ex As Exception
                        picPlaceMap.Source = Nothing
                    End Try
                Else
                    'Load file from database
                    picPlaceMap.Source = Tools.Database.ImageFromBlob(rowCurrent.Item("Map"))
                End If
                TogglePlaceMap()
                ' MapShowPlace runs last for this kind, after the coordinates and map picture are
                ' set, and receives the same ID, including -1.
                MapShowPlace(ID)
            ' Buddies and shops share one tab and one set of address controls; only the table name
            ' and the first few fields differ.
            Case eDataType.Buddy, eDataType.Shop
                If ID = -1 Then
                    tabBuddy.IsEnabled = False
                Else
                    tabBuddy.IsEnabled = True
                End If
                If m_DataType = eDataType.Buddy Then
                    _SqlQuery = String.Format("SELECT * FROM Buddy WHERE ID={0}", ID)
                Else
                    _SqlQuery = String.Format("SELECT * FROM Shop WHERE ID={0}", ID)
                End If
                LogDB.LoadData(_SqlQuery, "Details")
                If LogDB.DBTable.Rows.Count = 1 Then
                    rowCurrent = LogDB.DBTable.Rows(0)
                Else
                    rowCurrent = LogDB.DBTable.NewRow
                End If
                'Buddy
                If m_DataType = eDataType.Buddy Then
                    ' Birthdate is filled only for buddies. Shop records fill shop type and rating
                    ' instead, and the buddy path leaves those shop controls as they were.
                    txtBuddyFirstname.Text = Converter.Format.ToNormalString(rowCurrent.Item("Firstname"))
                    txtBuddyLastname.Text = Converter.Format.ToNormalString(rowCurrent.Item("Lastname"))
                    cmbBuddyBirthdate.SelectedDate = Converter.Format.ToNothingOrDate(rowCurrent.Item("Birthdate"))
                Else
                    ' For a shop the first-name box carries ShopName.
                    txtBuddyFirstname.Text = Converter.Format.ToNormalString(rowCurrent.Item("ShopName"))
                    cmbShopType.Text = Converter.Format.ToNormalString(rowCurrent.Item("ShopType"))
                    ratShop.Value = Converter.Format.ToNumericSng(rowCurrent.Item("Rating"))
                End If
                ' These columns are read for both kinds, so each of them must exist in both
                ' tables, or rowCurrent.Item throws for the missing name.
                txtBuddyStreet.Text = Converter.Format.ToNormalString(rowCurrent.Item("Street"))
                txtBuddyZip.Text = Converter.Format.ToNormalString(rowCurrent.Item("Zip"))
                txtBuddyCity.Text = Converter.Format.ToNormalString(rowCurrent.Item("City"))
                cmbBuddyState.Text = Converter.Format.ToNormalString(rowCurrent.Item("State"))
                cmbBuddyCountry.Text = Converter.Format.ToNormalString(rowCurrent.Item("Country"))
                txtBuddyPhone.Text = Converter.Format.ToNormalString(rowCurrent.Item("Phone"))
                txtBuddyMobile.Text = Converter.Format.ToNormalString(rowCurrent.Item("Mobile"))
                txtBuddyFax.Text = Converter.Format.ToNormalString(rowCurrent.Item("Fax"))
                txtBuddyEmail.Text = Converter.Format.ToNormalString(rowCurrent.Item("Email"))
                txtBuddyUrl.Text = Converter.Format.ToNormalString(rowCurrent.Item("Url"))
                txtBuddyComments.Text = Converter.Format.ToNormalString(rowCurrent.Item("Comments"))
                picBuddyPhoto.Tag = Converter.Format.ToNormalString(rowCurrent.Item("PhotoPath"))
                IsRelativePath = Logbook.Photo.IsRelativePath(picBuddyPhoto.Tag)
                If IsRelativePath Then
                    picBuddyPhoto.Tag = Logbook.Photo.GetAbsolutePath(picBuddyPhoto.Tag)
                End If
                If Logbook.Photo.Exists(picBuddyPhoto.Tag.ToString) Then
                    Try
                        m_Photo = New Logbook.Photo With {.Path = picBuddyPhoto.Tag.ToString}
                        picBuddyPhoto.Source = m_Photo.GetImageSource(1000)
                    Catch ex As Exception
                        picBuddyPhoto.Source = Nothing
                    End Try
                Else
                    'Load file from database
                    picBuddyPhoto.Source = Tools.Database.ImageFromBlob(rowCurrent.Item("Photo"))
                End If
                ToggleBuddyPhoto()
            Case eDataType.Equipment
                If ID = -1 Then
                    tabEquipment.IsEnabled = False
                Else
                    tabEquipment.IsEnabled = True
                End If
                _SqlQuery = String.Format("SELECT * FROM Equipment WHERE ID={0}", ID)
                LogDB.LoadData(_SqlQuery, "Details")
                If LogDB.DBTable.Rows.Count = 1 Then
                    rowCurrent = LogDB.DBTable.Rows(0)
                Else
                    rowCurrent = LogDB.DBTable.NewRow
                End If
                txtEquipObject.Text = Converter.Format.ToNormalString(rowCurrent.Item("Object"))
                cmbEquipManufacturer.Text = Converter.Format.ToNormalString(rowCurrent.Item("Manufacturer"))
                cmbEquipDateP.SelectedDate = Converter.Format.ToNothingOrDate(rowCurrent.Item("DateP"))
                cmbEquipDateR.SelectedDate = Converter.Format.ToNothingOrDate(rowCurrent.Item("DateR"))
                chkEquipInactive.IsChecked = Converter.Format.ToBoolean(rowCurrent.Item("Inactive"))
                'Calculate info on revision
                lblEquipRevision.Text = ""
                ' The revision summary is built only when a revision date is set and the item is
                ' not marked inactive. IsChecked is a nullable Boolean: Not on an unset value
                ' gives Nothing, which the If treats as false, so the label stays empty.
                If cmbEquipDateR.SelectedDate.HasValue AndAlso Not chkEquipInactive.IsChecked Then
                    ' Dives after the revision date are counted using a #...# date literal. The
                    ' escaped slashes in M\/d\/yyyy keep a literal slash whatever the current
                    ' culture's separator is, giving month/day/year without leading zeros.
                    m_Int = Converter.Format.ToNumericInt(LogDB.SQLScalar(String.Format("SELECT Count(ID) FROM Logbook WHERE Divedate > #{0}#", cmbEquipDateR.SelectedDate.Value.ToString("M\/d\/yyyy")), 0))
                    ' With no later dives the label stays empty and the time sum is not queried.
                    If m_Int > 0 Then 'Write info
                        ' The count is followed by a localized label from lngDLL, and the time
                        ' part below is appended to the same text.
                        m_Cmd = m_Int & " " & Common.lngDLL.LoadText(2114) 'dives
                        'Calculate the divetime
                        m_Int = Converter.Format.ToNumericInt(LogDB.SQLScalar(String.Format("SELECT Sum(Divetime) FROM Logbook WHERE Divedate > #{0}#", cmbEquipDateR.SelectedDate.Value.ToString("M\/d\/yyyy")), 0))
                        If m_Int > 0 Then
                            ' Divetime is summed as minutes. TotalHours is floored instead of
                            ' reading Hours so totals past one day do not wrap: 1505 minutes gives
                            ' TotalHours 25.08 and Minutes 5, which appends " (25h:05m)".
                            Dim l_time As New TimeSpan(0, m_Int, 0)
                            m_Cmd &= " (" & Math.Floor(l_time.TotalHours).ToString & "h:" & l_time.Minutes.ToString("00") & "m)"
                        End If
                        lblEquipRevision.Text = m_Cmd
                    End If
                End If
                ' DateRN and O2ServiceDate fill their own pickers and play no part in the revision
                ' summary above.
                cmbEquipDateRN.SelectedDate = Converter.Format.ToNothingOrDate(rowCurrent.Item("DateRN"))

                cmbEquipDateRNO.SelectedDate = Converter.Format.ToNothingOrDate(rowCurrent.Item("O2ServiceDate"))

                txtEquipSerial.Text = Converter.Format.ToNormalString(rowCurrent.Item("Serial"))
                txtEquipWarranty.Text = Converter.Format.ToNormalString(rowCurrent.Item("Warranty"))
                cmbEquipShop.Text = Converter.Format.ToNormalString(rowCurrent.Item("Shop"))
                ' Price gets two decimals only when its text parses as a number, so "12.5" becomes
                ' "12.50"; any other text, including empty, is shown unchanged. IsNumeric and CSng
                ' both follow the current culture.
                m_Cmd = Converter.Format.ToNormalString(rowCurrent.Item("Price"))
                If IsNumeric(m_Cmd) Then
                    txtEquipPrice.Text = CSng(m_Cmd).ToString("F2")
                Else
                    txtEquipPrice.Text = m_Cmd
                End If
                ' Weight is converted to pounds only when that unit is on and a weight exists.
                ' Either way it is formatted with precision argument 3.
                If Common.UnitLbs AndAlso Not Converter.Format.IsNull(rowCurrent.Item("Weight")) Then
                    txtEquipWeight.Text = Converter.Format.ToNumericString(Calculations.Units.ToLbs(rowCurrent.Item("Weight")), 3)
                Else
                    txtEquipWeight.Text = Converter.Format.ToNumericString(rowCurrent.Item("Weight"), 3)
                End If
                txtEquipComments.Text = Converter.Format.ToNormalString(rowCurrent.Item("Comments"))
                picEquipPhoto.Tag = Converter.Format.ToNormalString(rowCurrent.Item("PhotoPath"))
                IsRelativePath = Logbook.Photo.IsRelativePath(picEquipPhoto.Tag)
                If IsRelativePath Then
                    picEquipPhoto.Tag = Logbook.Photo.GetAbsolutePath(picEquipPhoto.Tag)
                End If
                If Logbook.Photo.Exists(picEquipPhoto.Tag.ToString) Then
                    Try
                        m_Photo = New Logbook.Photo With {.Path = picEquipPhoto.Tag.ToString}
                        picEquipPhoto.Source = m_Photo.GetImageSource(1000)
                    Catch ex As Exception
                        picEquipPhoto.Source = Nothing
                    End Try
                Else
                    'Load file from database
                    picEquipPhoto.Source = Tools.Database.ImageFromBlob(rowCurrent.Item("Photo"))
                End If
                ToggleEquipPhoto()
            Case eDataType.Trip
                If ID = -1 Then
                    tabTrip.IsEnabled = False
                Else
                    tabTrip.IsEnabled = True
                End If
                _SqlQuery = String.Format("SELECT * FROM Trip WHERE ID={0}", ID)
                LogDB.LoadData(_SqlQuery, "Details")
                If LogDB.DBTable.Rows.Count = 1 Then
                    rowCurrent = LogDB.DBTable.Rows(0)
                Else
                    rowCurrent = LogDB.DBTable.NewRow
                End If
                'trip info
                txtTripName.Text = Converter.Format.ToNormalString(rowCurrent.Item("TripName"))
                ' A null CountryID selects the first entry. Otherwise a probe Country built only
                ' from the ID is looked up with IndexOf, which depends on the item type's
                ' equality. If no item matches, IndexOf returns -1 and the combo is left with no
                ' selection.
                If Converter.Format.IsNull(rowCurrent.Item("CountryID")) Then
                    cmbTripCountry.SelectedIndex = 0
                Else
                    cmbTripCountry.SelectedIndex = cmbTripCountry.Items.IndexOf(New Logbook.Country(rowCurrent.Item("CountryID"), "", True))
                End If
                ' Shop selection follows the same rules, using a Shop probe built from ShopID.
                If Converter.Format.IsNull(rowCurrent.Item("ShopID")) Then
                    cmbTripShop.SelectedIndex = 0
                Else
                    cmbTripShop.SelectedIndex = cmbTripShop.Items.IndexOf(New Logbook.Shop(rowCurrent.Item("ShopID"), "", ""))
                End If
                cmbTripDateS.SelectedDate = Converter.Format.ToNothingOrDate(rowCurrent.Item("StartDate"))
                cmbTripDateE.SelectedDate = Converter.Format.ToNothingOrDate(rowCurrent.Item("EndDate"))
                ratTrip.Value = Converter.Format.ToNumericSng(rowCurrent.Item("Rating"))
                ' The stored BuddyIDs text is passed whole for TripLoadBuddies to interpret.
                TripLoadBuddies(Converter.Format.ToNormalString(rowCurrent.Item("BuddyIDs")))
                txtTripComments.Text = Converter.Format.ToNormalString(rowCurrent.Item("Comments"))
                picTripPhoto.Tag = Converter.Format.ToNormalString(rowCurrent.Item("PhotoPath"))
                IsRelativePath = Logbook.Photo.IsRelativePath(picTripPhoto.Tag)
                If IsRelativePath Then
                    picTripPhoto.Tag = Logbook.Photo.GetAbsolutePath(picTripPhoto.Tag)
                End If
                If Logbook.Photo.Exists(picTripPhoto.Tag.ToString) Then
                    Try
                        m_Photo = New Logbook.Photo With {.Path = picTripPhoto.Tag.ToString}
                        picTripPhoto.Source = m_Photo.GetImageSource(1000)
                    Catch ex As Exception
                        picTripPhoto.Source = Nothing
                    End Try
                Else
                    'Load file from database
                    picTripPhoto.Source = Tools.Database.ImageFromBlob(rowCurrent.Item("Photo"))
                End If
                ToggleTripPhoto()
            Case eDataType.Fish
                If ID = -1 Then
                    tabFish.IsEnabled = False
                Else
                    tabFish.IsEnabled = True
                End If
                _SqlQuery = String.Format("SELECT * FROM Fish WHERE ID={0}", ID)
                LogDB.LoadData(_SqlQuery, "Details")
                If LogDB.DBTable.Rows.Count = 1 Then
                    rowCurrent = LogDB.DBTable.Rows(0)
                Else
                    rowCurrent = LogDB.DBTable.NewRow
                End If
                'Fish info
                txtFishCommonName.Text = Converter.Format.ToNormalString(rowCurrent.Item("CommonName"))
                cmbFishCommonCat.Text = Converter.Format.ToNormalString(rowCurrent.Item("CommonCat"))
                txtFishScientificName.Text = Converter.Format.ToNormalString(rowCurrent.Item("ScientificName"))
                cmbFishKingdom.Text = Converter.Format.ToNormalString(rowCurrent.Item("Kingdom"))
                cmbFishPhylum.Text = Converter.Format.ToNormalString(rowCurrent.Item("Phylum"))
                cmbFishClass.Text = Converter.Format.ToNormalString(rowCurrent.Item("Class"))
                cmbFishOrder.Text = Converter.Format.ToNormalString(rowCurrent.Item("Ord"))
                cmbFishFamily.Text = Converter.Format.ToNormalString(rowCurrent.Item("Family"))
                cmbFishGenus.Text = Converter.Format.ToNormalString(rowCurrent.Item("Genus"))
                txtFishComments.Text = Converter.Format.ToNormalString(rowCurrent.Item("Comments"))
                picFishPhoto.Tag = Converter.Format.ToNormalString(rowCurrent.Item("PhotoPath"))
                IsRelativePath = Logbook.Photo.IsRelativePath(picFishPhoto.Tag)
                If IsRelativePath Then
                    picFishPhoto.Tag = Logbook.Photo.GetAbsolutePath(picFishPhoto.Tag)
                End If
                ' The link is shown only when Url has text. Otherwise it is emptied and collapsed,
                ' so no blank link takes space or keeps the previous fish's address.
                If Converter.Format.ToNormalString(rowCurrent.Item("Url")) <> "" Then
                    lnkFishUrl.Text = rowCurrent.Item("Url")
                    lnkFishUrl.Visibility = Visibility.Visible
                Else
                    lnkFishUrl.Text = ""
                    lnkFishUrl.Visibility = Visibility.Collapsed
                End If

                ' Legal text becomes the photo's tooltip. Resetting it to Nothing for records
                ' without it keeps the previous fish's text off the picture.
                If Converter.Format.ToNormalString(rowCurrent.Item("Legal")) <> "" Then
                    picFishPhoto.ToolTip = rowCurrent.Item("Legal")
                Else
                    picFishPhoto.ToolTip = Nothing
                End If

                ' The same file-then-blob order as the other kinds, run after the link and tooltip
                ' are set. An unreadable file leaves the image empty.
                If Logbook.Photo.Exists(picFishPhoto.Tag.ToString) Then
                    Try
                        m_Photo = New Logbook.Photo With {.Path = picFishPhoto.Tag.ToString}
                        picFishPhoto.Source = m_Photo.GetImageSource(1000)
                    Catch ex As Exception
                        picFishPhoto.Source = Nothing
                    End Try
                Else
                    'Load file from database
                    picFishPhoto.Source = Tools.Database.ImageFromBlob(rowCurrent.Item("Photo"))
                End If
                ToggleFishPhoto()
            ' Any other data type returns here, before the toolbar, DataChanged and LoadDives
            ' steps below, so those keep their previous state.
            Case Else
                Exit Sub
        End Select
        ' This step is shared by every handled kind. With no record, CurrentID is reset to -1 and
        ' Save, Delete and the three import menu items are disabled; with a record they are
        ' enabled again. The import items are found by the names passed to GetMenuItem, so these
        ' strings must match the menu.
        If ID = -1 Then
            CurrentID = -1
            tbbSave.IsEnabled = False
            tbbDelete.IsEnabled = False
            tbbImport.GetMenuItem("mnuImpGPS").IsEnabled = False
            tbbImport.GetMenuItem("mnuImpGPX").IsEnabled = False
            tbbImport.GetMenuItem("mnuImpFlySight").IsEnabled = False
        Else
            tbbSave.IsEnabled = True
            tbbDelete.IsEnabled = True
            tbbImport.GetMenuItem("mnuImpGPS").IsEnabled = True
            tbbImport.GetMenuItem("mnuImpGPX").IsEnabled = True
            tbbImport.GetMenuItem("mnuImpFlySight").IsEnabled = True
        End If
        ' DataChanged is cleared only after every control has been filled, so values set while
        ' loading do not count as user edits.
        DataChanged = False
        ' LoadDives runs last, after the record, the toolbar state and the change flag are
        ' settled.
        LoadDives()
    End Sub
End Class
End Namespace
