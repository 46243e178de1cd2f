' Builds the lists, dictionaries and list-view items that the logbook screens fill their pickers
' and dive list from, reading each one from the logbook database through the shared LogDB object.
' Nearly every method follows the same path: build a SQL string, call LogDB.LoadData, walk
' LogDB.DBTable.Rows, and convert each cell with the ToNormalString, ToNumeric* or ToNothing*
' helpers. Every LoadData call changes what LogDB.DBTable refers to, so a method must finish
' reading one result before it loads the next, and calls from different places must not overlap.
' Many pick lists merge localized or unit-dependent defaults with the distinct values already
' stored, then pass through RemoveDoubleItems and a sort. GetListIndex and GetListItem map a
' stored number to a position in such lists.
Imports System.Collections.ObjectModel
Imports System.Windows.Media.Imaging

Imports Alrevo.Converter
Imports Alrevo.Calculations
Imports Alrevo.Tools
Imports Alrevo.Controls

Namespace Alrevo.Logbook

    ''' <summary>
    ''' Holds only Shared functions and nested helper types, so it keeps no state of its own. The
    ''' only state involved is LogDB's current table and the unit flags (UnitFeet, UnitPsi, UnitLbs,
    ''' UnitCuft, UnitFahrenh), which are read on each call. A list that was already built keeps the
    ''' units that were in effect when it was built.
    ''' </summary>
    Public Class Collections

#Region "Helper Classes"
        ''' <summary>
        ''' Orders strings by the numbers they hold, so "8" sorts before "10", where a plain string
        ''' sort would put "10" first.
        ''' </summary>
        Private Class NumericComparer
            Implements IComparer(Of String)

            Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
                ' When either side is not numeric, for example an empty string, the pair counts as
                ' equal, so a sort gives such entries no fixed position relative to the numbers.
                If IsNumeric(x) AndAlso IsNumeric(y) Then
                    Dim val1 As Double = CDbl(x)
                    Dim val2 As Double = CDbl(y)

                    ' Select Case True takes the first case whose condition holds; for values 1.5
                    ' and 2 the first case returns -1.
                    Select Case True
                        Case val1 < val2
                            Return -1
                        Case val1 = val2
                            Return 0
                        Case val1 > val2
                            Return 1
                    End Select
                Else
                    Return 0
                End If
            End Function
        End Class

#End Region

        Private Enum eListFieldType
            StringType
            NumericType
            DateType
            TimeType
        End Enum

        ''' <summary>
        ''' Chooses which preset range GetPressureList builds: start, end or working pressure.
        ''' </summary>
        Public Enum ePressureType
            Startpressure
            Endpressure
            Workpressure
        End Enum

        ''' <summary>
        ''' Builds the default dive-list query and hands it to the SQL overload, inserting extra
        ''' columns after the three fixed ones that overload depends on. With Columns = "Divedate,
        ''' Depth" and Desc = True the query becomes SELECT ID, Number, Profile&lt;&gt;'' AS
        ''' Profile, Divedate, Depth FROM Logbook ORDER BY Number DESC.
        ''' </summary>
        Public Shared Function GetDiveList(ByVal Columns As String, ByVal Desc As Boolean) As ObservableCollection(Of CheckedListViewItem)
            Dim strAdd As String = ""
            If Desc Then
                strAdd = " DESC"
            End If
            ' A leading comma is added only when it is missing, so "Depth" and ", Depth" give the
            ' same query; an empty string adds no columns at all.
            If Not Columns = "" AndAlso Not Columns.StartsWith(",") Then
                Columns = ", " & Columns
            End If
            ' strAdd is joined to the format text before String.Format runs, while Columns goes in
            ' through {0}.
            Return GetDiveList(String.Format("SELECT ID, Number, Profile<>'' AS Profile{0} FROM Logbook ORDER BY Number" & strAdd, Columns))
        End Function
        ''' <summary>
        ''' Turns any query whose first three columns are ID, Number and a Profile flag into checked
        ''' list-view items: Number is the caption, ID the Tag, Profile picks the icon, and every
        ''' column from index 3 onward becomes a sub item in column order. A query that lacks ID,
        ''' Number or Profile by those names fails on its first row.
        ''' </summary>
        Public Shared Function GetDiveList(ByVal SQLstr As String) As ObservableCollection(Of CheckedListViewItem)

            Dim Items As New ObservableCollection(Of CheckedListViewItem)
            Dim LVitem As CheckedListViewItem
            Dim cols As Integer

            ' Both icons are loaded once per call and shared by all items rather than loaded per
            ' row.
            Dim bmDiveProfile As BitmapImage = SystemTools.GetImageFromResource("/Controls/Images/ListProfile.png")
            Dim bmNoDiveProfile As BitmapImage = SystemTools.GetImageFromResource("/Controls/Images/ListNoProfile.png")

            ' LoadData replaces LogDB.DBTable, which the loop below then reads.
            LogDB.LoadData(SQLstr, "Logbook")
            For Each DBRow As DataRow In LogDB.DBTable.Rows

                LVitem = New CheckedListViewItem(DBRow("Number").ToString)
                LVitem.Tag = DBRow("ID")

                ' Set Icon
                If Not DBRow("Profile") Is System.DBNull.Value AndAlso DBRow("Profile") = -1 Then
                    ' A profile counts as present only when the flag is non-null and equals -1,
                    ' which matches both a stored -1 and a Boolean True under VB's conversion;
                    ' null or 0 gets the no-profile icon.
                    LVitem.Icon = bmDiveProfile
                Else
                    LVitem.Icon = bmNoDiveProfile
                End If

                ' Add Items
                For cols = 3 To LogDB.DBTable.Columns.Count - 1
                    ' Starting at index 3 skips ID, Number and Profile, so sub items line up with
                    ' the caller's extra columns; each cell is formatted by the column-name
                    ' overload.
                    LVitem.SubItems.Add(GetDiveListItemString(DBRow, cols))
                Next

                Items.Add(LVitem)

            Next

            Return Items
        End Function
        ''' <summary>
        ''' Resolves the column name from the row's own table and defers to the name overload, so
        ''' formatting depends only on the column name, not its position.
        ''' </summary>
        Public Shared Function GetDiveListItemString(ByVal DBRow As DataRow, ByVal ColumnIndex As Integer) As String
            Return GetDiveListItemString(DBRow, DBRow.Table.Columns(ColumnIndex).ColumnName)
        End Function
        ''' <summary>
        ''' Formats one cell for display by column name. Dates, entry times and dive time use their
        ''' converters, and O2 and He get one decimal and a percent sign. Depth, pressure,
        ''' temperature and weight are converted to imperial units when the matching Unit flag is
        ''' set, and each gets the matching unit suffix. Any other column goes through
        ''' ToNormalString.
        ''' </summary>
        Public Shared Function GetDiveListItemString(ByVal DBRow As DataRow, ByVal ColumnName As String) As String

            Select Case ColumnName
                Case "Divedate"
                    Return ToDateString(DBRow(ColumnName))
                Case "Entrytime"
                    Return ToTimeString(DBRow(ColumnName))
                Case "Divetime"
                    Return ToDiveTimeString(DBRow(ColumnName), "", "min", DiveTimeSeconds)
                Case "O2", "He"
                    Return ToNumericString(DBRow(ColumnName), 1, "", "%")
                Case "Depth"
                    ' The IsNull test must come before CSng, which cannot convert DBNull. A null
                    ' depth skips conversion and falls to the metric branch, where ToNumericString
                    ' receives the raw null. Feet are shown with no decimals, metres with one.
                    If UnitFeet AndAlso Not IsNull(DBRow(ColumnName)) Then
                        Return ToNumericString(Units.ToFeet(CSng(DBRow(ColumnName))), 0, "", Units.GetDepthString(UnitFeet))
                    Else
                        Return ToNumericString(DBRow(ColumnName), 1, "", Units.GetDepthString(UnitFeet))
                    End If
                Case "PresS", "PresE"
                    ' Same pattern as depth: psi values are rounded to whole numbers, and the
                    ' unconverted branch also uses no decimals.
                    If UnitPsi AndAlso Not IsNull(DBRow(ColumnName)) Then
                        Return ToNumericString(Units.ToPSI(CSng(DBRow(ColumnName))), 0, "", Units.GetPressureString(UnitPsi))
                    Else
                        Return ToNumericString(DBRow(ColumnName), 0, "", Units.GetPressureString(UnitPsi))
                    End If
                Case "Airtemp", "Watertemp"
                    ' Both branches use one decimal; only the conversion and the suffix follow
                    ' UnitFahrenh.
                    If UnitFahrenh AndAlso Not IsNull(DBRow(ColumnName)) Then
                        Return ToNumericString(Units.ToFahrenheit(CSng(DBRow(ColumnName))), 1, "", Units.GetTemperatureString(UnitFahrenh))
                    Else
                        Return ToNumericString(DBRow(ColumnName), 1, "", Units.GetTemperatureString(UnitFahrenh))
                    End If
                Case "Weight"
                    ' Converted pounds and stored values both keep one decimal.
                    If UnitLbs AndAlso Not IsNull(DBRow(ColumnName)) Then
                        Return ToNumericString(Units.ToLbs(CSng(DBRow(ColumnName))), 1, "", Units.GetWeightString(UnitLbs))
                    Else
                        Return ToNumericString(DBRow(ColumnName), 1, "", Units.GetWeightString(UnitLbs))
                    End If
                Case Else
                    Return ToNormalString(DBRow(ColumnName))
            End Select

        End Function
        ''' <summary>
        ''' Returns every dive as an item with Number as caption, ID as Tag, and the formatted date
        ''' and entry time as its two sub items, ordered by Number ascending. ArrayList.ToArray with
        ''' the element type yields an array of CheckedListViewItem, and with no dives the array is
        ''' empty.
        ''' </summary>
        Public Shared Function GetNumberDateTimeList() As CheckedListViewItem()
            Dim LVitem As CheckedListViewItem
            Dim arrNDT As New ArrayList
            Dim SQLstr As String = "SELECT ID, Number, Divedate, Entrytime FROM Logbook ORDER BY Number"

            LogDB.LoadData(SQLstr, "Logbook")
            For Each DBRow As DataRow In LogDB.DBTable.Rows

                LVitem = New CheckedListViewItem(DBRow("Number").ToString)
                LVitem.Tag = DBRow("ID")
                LVitem.SubItems.Add(ToDateString(DBRow("Divedate")))
                LVitem.SubItems.Add(ToTimeString(DBRow("Entrytime")))
                arrNDT.Add(LVitem)

            Next

            Return arrNDT.ToArray(GetType(CheckedListViewItem))
        End Function

        Public Shared Function GetCountryList() As List(Of Country)
            Return GetCountryList(False)
        End Function
        ''' <summary>
        ''' Lists countries in two blocks. The rows of the Country table come first, sorted and
        ''' built with their ID and the flag True. Then, unless OnlyLinked is set, come the distinct
        ''' free-text Country values of dives that have no CountryID, built from the name alone. The
        ''' blocks are appended rather than merged, so the same name may appear once in each.
        ''' </summary>
        Public Shared Function GetCountryList(ByVal OnlyLinked As Boolean) As List(Of Country)

            Dim SQLstr As String
            Dim lstCountrys As New List(Of Country)
            Dim Country As Country

            ' Linked items
            SQLstr = "SELECT ID, Country FROM Country ORDER BY Country"
            ' The Country table rows are copied into the list before the second LoadData replaces
            ' LogDB.DBTable.
            LogDB.LoadData(SQLstr, "Location")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstCountrys.Add(New Country(CInt(DBRow("ID")), ToNormalString(DBRow("Country")), True))
            Next

            ' Non-linked items
            If Not OnlyLinked Then
                ' GROUP BY yields each distinct name once and puts all dives with a null Country
                ' into a single entry.
                SQLstr = "SELECT Country FROM Logbook WHERE CountryID Is Null GROUP BY Country ORDER BY Country"
                LogDB.LoadData(SQLstr, "Location")

                For Each DBRow As DataRow In LogDB.DBTable.Rows
                    lstCountrys.Add(New Country(ToNormalString(DBRow("Country"))))
                Next
            End If

            Return lstCountrys
        End Function
        Public Shared Function GetCityList() As List(Of City)
            Return GetCityList("", False)
        End Function
        Public Shared Function GetCityList(ByVal FromCountry As String) As List(Of City)
            Return GetCityList(FromCountry, False)
        End Function
        ''' <summary>
        ''' Uses the same two-block scheme as GetCountryList. An empty FromCountry lists every City
        ''' row. Otherwise it lists only cities joined to at least one dive whose Logbook.Country
        ''' text equals FromCountry, so a city in the City table with no matching dive is left out.
        ''' The filter compares Logbook's text column, not an ID.
        ''' </summary>
        Public Shared Function GetCityList(ByVal FromCountry As String, ByVal OnlyLinked As Boolean) As List(Of City)

            Dim SQLstr As String
            Dim lstCitys As New List(Of City)
            Dim City As City

            ' Linked items
            If FromCountry = "" Then
                SQLstr = "SELECT ID, City FROM City ORDER BY City"
            Else
                SQLstr = "SELECT City.ID, City.City FROM City INNER JOIN Logbook ON City.ID = Logbook.CityID "
                ' FromCountry passes through ToSQLString before it is placed between single
                ' quotes. GROUP BY City.ID, City.City turns the one row per dive produced by the
                ' join back into one row per city.
                SQLstr &= String.Format("WHERE Logbook.Country='{0}' GROUP BY City.ID, City.City ORDER BY City.City", ToSQLString(FromCountry))
            End If

            LogDB.LoadData(SQLstr, "Location")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstCitys.Add(New City(CInt(DBRow("ID")), ToNormalString(DBRow("City")), True))
            Next

            ' Non-linked items
            If Not OnlyLinked Then
                If FromCountry = "" Then
                    SQLstr = "SELECT City FROM Logbook WHERE CityID Is Null GROUP BY City ORDER BY City"
                Else
                    ' The unlinked block applies the same country text filter, restricted to dives
                    ' with no CityID.
                    SQLstr = String.Format("SELECT City FROM Logbook WHERE Country = '{0}' AND CityID Is Null GROUP BY City ORDER BY City", ToSQLString(FromCountry))
                End If
                LogDB.LoadData(SQLstr, "Location")

                For Each DBRow As DataRow In LogDB.DBTable.Rows
                    lstCitys.Add(New City(ToNormalString(DBRow("City"))))
                Next
            End If

            Return lstCitys
        End Function
        Public Shared Function GetPlaceList() As List(Of Place)
            Return GetPlaceList("", False)
        End Function
        Public Shared Function GetPlaceList(ByVal FromCity As String) As List(Of Place)
            Return GetPlaceList(FromCity, False)
        End Function
        ''' <summary>
        ''' Mirrors GetCityList one level down: places are filtered by the dive's City text instead
        ''' of a country, and unlinked entries come from Logbook.Place of dives without a PlaceID.
        ''' </summary>
        Public Shared Function GetPlaceList(ByVal FromCity As String, ByVal OnlyLinked As Boolean) As List(Of Place)

            Dim SQLstr As String
            Dim lstPlaces As New List(Of Place)
            Dim Place As Place

            ' Linked items
            If FromCity = "" Then
                SQLstr = "SELECT ID, Place FROM Place ORDER BY Place"
            Else
                SQLstr = "SELECT Place.ID, Place.Place FROM Place INNER JOIN Logbook ON Place.ID = Logbook.PlaceID "
                SQLstr &= String.Format("WHERE Logbook.City='{0}' GROUP BY Place.ID, Place.Place ORDER BY Place.Place", ToSQLString(FromCity))
            End If

            LogDB.LoadData(SQLstr, "Location")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstPlaces.Add(New Place(CInt(DBRow("ID")), ToNormalString(DBRow("Place")), True))
            Next

            ' Non-linked items
            If Not OnlyLinked Then
                If FromCity = "" Then
                    SQLstr = "SELECT Place FROM Logbook WHERE PlaceID Is Null GROUP BY Place ORDER BY Place"
                Else
                    SQLstr = String.Format("SELECT Place FROM Logbook WHERE City = '{0}' AND PlaceID Is Null GROUP BY Place ORDER BY Place", ToSQLString(FromCity))
                End If
                LogDB.LoadData(SQLstr, "Location")

                For Each DBRow As DataRow In LogDB.DBTable.Rows
                    lstPlaces.Add(New Place(ToNormalString(DBRow("Place"))))
                Next
            End If

            Return lstPlaces
        End Function
        Public Shared Function GetBuddyGroupList() As List(Of BuddyGroup)
            Return GetBuddyGroupList(False)
        End Function
        ''' <summary>
        ''' Builds buddy choices in three blocks. The first holds one single-buddy group per Buddy
        ''' row, sorted by first name. The second holds one group per distinct multi-ID BuddyIDs
        ''' value stored on dives. The third, added unless OnlyLinked is set, holds one group per
        ''' distinct free-text Buddy of dives without BuddyIDs.
        ''' </summary>
        Public Shared Function GetBuddyGroupList(ByVal OnlyLinked As Boolean) As List(Of BuddyGroup)

            Dim SQLstr As String
            Dim lstBuddyGroups As New List(Of BuddyGroup)
            Dim lstBuddy As List(Of Buddy)
            Dim tbBG As DataTable
            Dim BuddyIDArr() As String
            Dim DBRowBG As DataRow
            Dim x As Integer

            ' Linked items
            SQLstr = "SELECT ID, FirstName, LastName FROM Buddy ORDER BY FirstName"
            LogDB.LoadData(SQLstr, "Buddies")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstBuddyGroups.Add(New BuddyGroup(New Buddy(CInt(DBRow("ID")), ToNormalString(DBRow("FirstName")), ToNormalString(DBRow("LastName")), True)))
            Next

            ' Linked items (groups)
            SQLstr = "SELECT BuddyIDs FROM Logbook WHERE BuddyIDs Is Not Null And BuddyIDs <> '' GROUP BY BuddyIDs ORDER BY BuddyIDs"
            LogDB.LoadData(SQLstr, "Buddies")
            ' The group rows are kept in tbBG because the per-ID lookups inside the loop call
            ' LoadData again, after which LogDB.DBTable holds the lookup result instead.
            tbBG = LogDB.DBTable

            For Each DBRow As DataRow In tbBG.Rows
                lstBuddy = New List(Of Buddy)
                BuddyIDArr = Split(DBRow("BuddyIDs").ToString, ",")
                ' Only values that split into two or more parts become groups, because single
                ' buddies were already added above. "3,7" gives a group of two and "5" is skipped.
                ' "5," splits into "5" and "", so it yields a group holding one buddy, since empty
                ' parts are ignored.
                If BuddyIDArr.Length > 1 Then
                    For x = 0 To BuddyIDArr.Length - 1
                        If Not BuddyIDArr(x) = "" AndAlso IsNumeric(BuddyIDArr(x)) Then
                            ' Each ID is fetched by its own query, with CLng turning a numeric
                            ' part such as "7" into the WHERE value.
                            LogDB.LoadData(String.Format("SELECT ID, FirstName, LastName FROM Buddy WHERE ID={0}", CLng(BuddyIDArr(x))), "Buddy")
                            ' An ID with no Buddy row is dropped without notice, so a group can
                            ' end up smaller than its ID list, or even empty.
                            If LogDB.DBTable.Rows.Count = 1 Then
                                DBRowBG = LogDB.DBTable.Rows(0)
                                lstBuddy.Add(New Buddy(CInt(DBRowBG("ID")), ToNormalString(DBRowBG("FirstName")), ToNormalString(DBRowBG("LastName")), True))
                            End If
                        End If
                    Next
                    lstBuddyGroups.Add(New BuddyGroup(lstBuddy))
                End If
            Next

            ' Non-linked items
            If Not OnlyLinked Then
                ' Dives with a null or empty BuddyIDs contribute their Buddy text; dives that have
                ' IDs were already covered above.
                SQLstr = "SELECT Buddy FROM Logbook WHERE BuddyIDs Is Null Or BuddyIDs = '' GROUP BY Buddy ORDER BY Buddy"
                LogDB.LoadData(SQLstr, "Buddies")

                For Each DBRow As DataRow In LogDB.DBTable.Rows
                    lstBuddyGroups.Add(New BuddyGroup(ToNormalString(DBRow("Buddy"))))
                Next
            End If

            Return lstBuddyGroups
        End Function
        ''' <summary>
        ''' Returns every Buddy row as a Buddy, sorted by first name, with no group wrapping and no
        ''' free-text names.
        ''' </summary>
        Public Shared Function GetBuddyList() As List(Of Buddy)

            Dim lstBuddies As New List(Of Buddy)
            Dim SQLstr As String = "SELECT ID, FirstName, LastName FROM Buddy ORDER BY FirstName"
            LogDB.LoadData(SQLstr, "Buddies")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstBuddies.Add(New Buddy(CInt(DBRow("ID")), ToNormalString(DBRow("FirstName")), ToNormalString(DBRow("LastName")), True))
            Next

            Return lstBuddies
        End Function
        ''' <summary>
        ''' Reads all dive types ordered by SortOrd and keeps that order; SortOrd goes through
        ''' ToNumericInt and is also carried on each DiveType.
        ''' </summary>
        Public Shared Function GetDiveTypeList() As List(Of DiveType)

            Dim SQLstr As String
            Dim lstDiveTypes As New List(Of DiveType)

            SQLstr = "SELECT * FROM Divetype ORDER BY SortOrd"
            LogDB.LoadData(SQLstr, "DiveType")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstDiveTypes.Add(New DiveType(CInt(DBRow("ID")), ToNormalString(DBRow("Typename")), ToNumericInt(DBRow("SortOrd"))))
            Next

            Return lstDiveTypes
        End Function
        ''' <summary>
        ''' Indexes the dive types by ID; Dictionary.Add throws if two rows share an ID. Each call
        ''' runs a fresh query.
        ''' </summary>
        Public Shared Function GetDiveTypeDict() As Dictionary(Of Integer, DiveType)

            Dim dictDiveTypes As New Dictionary(Of Integer, DiveType)

            For Each DiveType As DiveType In GetDiveTypeList()
                dictDiveTypes.Add(DiveType.ID, DiveType)
            Next

            Return dictDiveTypes
        End Function
        Public Shared Function GetEquipmentList() As List(Of Equipment)
            Return GetEquipmentList(False)
        End Function
        ''' <summary>
        ''' Reads equipment rows into Equipment objects sorted by the Object column. With
        ''' NextRevision set and EquipmentNotification above zero, it returns only active items
        ''' whose next revision date or O2 service date lies at most EquipmentNotification days
        ''' after today. In every other case all items come back, active or not.
        ''' </summary>
        Public Shared Function GetEquipmentList(ByVal NextRevision As Boolean) As List(Of Equipment)

            Dim SQLstr As String
            Dim lstEquip As New List(Of Equipment)
            Dim aEquip As Equipment

            If NextRevision Then

                If EquipmentNotification > 0 Then
                    ' DateDiff('d', Now(), date) counts the days from today to the date, so
                    ' overdue dates give negative counts and also pass. With EquipmentNotification
                    ' = 30, an item due in 10 days (10 <= 30) and one overdue by 5 days (-5 <= 30)
                    ' are included, but one due in 45 days is not. A null date makes its
                    ' comparison null, so only the other date can select the item.
                    SQLstr = "SELECT * FROM Equipment WHERE Inactive=False AND (DateDiff('d',Now(),DateRN) <= " & EquipmentNotification & " OR DateDiff('d',Now(),O2ServiceDate) <= " & EquipmentNotification & ") ORDER BY Object"
                Else
                    ' Show all
                    SQLstr = "SELECT * FROM Equipment ORDER BY Object"
                End If

            Else
                ' Show all
                SQLstr = "SELECT * FROM Equipment ORDER BY Object"
            End If

            LogDB.LoadData(SQLstr, "Equipment")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                ' Dates go through ToNothing and weight through ToNothingOrDouble, so empty cells
                ' become Nothing rather than a default value.
                aEquip = New Equipment
                aEquip.Item = ToNormalString(DBRow("Object"))
                aEquip.ID = CInt(DBRow("ID"))
                aEquip.Manufacturer = ToNormalString(DBRow("Manufacturer"))
                aEquip.DatePurchase = ToNothing(DBRow("DateP"))
                aEquip.DateRevisionLast = ToNothing(DBRow("DateR"))
                aEquip.DateRevisionNext = ToNothing(DBRow("DateRN"))
                aEquip.DateRevisionO2 = ToNothing(DBRow("O2ServiceDate"))
                aEquip.Weight = ToNothingOrDouble(DBRow("Weight"))
                aEquip.Inactive = ToBoolean(DBRow("Inactive"))
                aEquip.PhotoPath = ToNormalString(DBRow("PhotoPath"))
                lstEquip.Add(aEquip)
            Next

            Return lstEquip
        End Function
        ''' <summary>
        ''' Indexes the full, unfiltered equipment list by ID; Dictionary.Add throws on a repeated
        ''' ID.
        ''' </summary>
        Public Shared Function GetEquipmentDict() As Dictionary(Of Integer, Equipment)

            Dim dictEquip As New Dictionary(Of Integer, Equipment)

            For Each Equipment As Equipment In GetEquipmentList()
                dictEquip.Add(Equipment.ID, Equipment)
            Next

            Return dictEquip
        End Function
        ''' <summary>
        ''' Lists the photos stored for one log entry in ID order. Rows whose Path fails
        ''' Photo.Exists are skipped, so the result can be shorter than the table. With
        ''' WithThumbnails set, the same placeholder bitmap, loaded once per call, is put on every
        ''' photo; otherwise PhotoImage is left as the Photo constructor sets it.
        ''' </summary>
        Public Shared Function GetPhotoList(ByVal ID As Long, ByVal WithThumbnails As Boolean) As ObservableCollection(Of Photo)

            Dim iPhoto As Photo
            Dim Photos As New ObservableCollection(Of Photo)
            Dim Path As String
            Dim SQLstr As String
            Dim bmThumb As BitmapImage = SystemTools.GetImageFromResource("Controls/Images/Thumb.png")

            SQLstr = "SELECT * FROM Pictures WHERE LogID=" & ID.ToString & " ORDER BY ID"
            LogDB.LoadData(SQLstr, "Photos")

            For Each DBRow As DataRow In LogDB.DBTable.Rows

                Path = ToNormalString(DBRow("Path"))

                If Photo.Exists(Path) Then
                    iPhoto = New Photo(CInt(DBRow("ID")), Path, ToNormalString(DBRow("Description")))
                    If WithThumbnails Then
                        iPhoto.PhotoImage = bmThumb
                    End If
                    Photos.Add(iPhoto)
                End If

            Next

            Return Photos
        End Function

        ''' <summary>
        ''' Maps each user-defined column name to its value for one dive. Column positions 0 and 1
        ''' are skipped by index, and UUID and Updated by name. If the dive has no Userdefined row,
        ''' every remaining column still gets a key with an empty value, so callers see the same key
        ''' set either way. Only the first matching row is read.
        ''' </summary>
        Public Shared Function GetUserdefinedDict(ByVal ID As Integer) As Dictionary(Of String, String)

            Dim SQLstr As String
            Dim Columname As String
            Dim Value As String
            Dim ListItems As New Dictionary(Of String, String)

            SQLstr = "SELECT * FROM Userdefined WHERE LogID=" & ID.ToString
            LogDB.LoadData(SQLstr, "Userdef")

            For i = 2 To LogDB.DBTable.Columns.Count - 1
                Columname = LogDB.DBTable.Columns(i).ColumnName
                If Columname <> "UUID" AndAlso Columname <> "Updated" Then
                    If LogDB.DBTable.Rows.Count = 0 Then
                        Value = ""
                    Else
                        Value = ToNormalString(LogDB.DBTable.Rows(0)(i))
                    End If
                    ListItems.Add(Columname, Value)
                End If
            Next

            Return ListItems
        End Function

        ''' <summary>
        ''' Builds weather choices from six localized defaults, when IncludeDefaults is set, plus
        ''' every distinct stored Weather value. RemoveDoubleItems drops repeats and keeps the first
        ''' copy. Sort() then orders the result with the default string comparer, so the defaults do
        ''' not stay in front.
        ''' </summary>
        Public Shared Function GetWeatherList(Optional ByVal IncludeDefaults As Boolean = True) As List(Of String)
            Dim lstWeather As New List(Of String)
            Dim SQLstr As String

            If IncludeDefaults Then
                For i = 18061 To 18066
                    lstWeather.Add(lngDLL.LoadText(i))
                Next
            End If

            ' from old data
            SQLstr = "SELECT Weather FROM Logbook GROUP BY Weather ORDER BY Weather"
            LogDB.LoadData(SQLstr, "Weather")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstWeather.Add(ToNormalString(DBRow("Weather")))
            Next

            lstWeather = RemoveDoubleItems(lstWeather)
            lstWeather.Sort()

            Return lstWeather
        End Function
        ''' <summary>
        ''' Merges the same way as GetWeatherList, using six localized defaults and the stored
        ''' Divesuit values.
        ''' </summary>
        Public Shared Function GetDivesuitList(Optional ByVal IncludeDefaults As Boolean = True) As List(Of String)
            Dim lstDivesuit As New List(Of String)
            Dim SQLstr As String

            If IncludeDefaults Then
                For i = 18067 To 18072
                    lstDivesuit.Add(lngDLL.LoadText(i))
                Next
            End If

            ' from old data
            SQLstr = "SELECT Divesuit FROM Logbook GROUP BY Divesuit ORDER BY Divesuit"
            LogDB.LoadData(SQLstr, "Divesuit")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstDivesuit.Add(ToNormalString(DBRow("Divesuit")))
            Next

            lstDivesuit = RemoveDoubleItems(lstDivesuit)
            lstDivesuit.Sort()

            Return lstDivesuit
        End Function
        ''' <summary>
        ''' Altitude defaults are four ranges in feet or metres, chosen by UnitFeet. Unlike the
        ''' other merged lists, this one is deduplicated but not sorted, so the defaults stay first
        ''' in their given order, followed by stored values in query order. Stored altitude text is
        ''' added as it is and is not converted when the unit changes.
        ''' </summary>
        Public Shared Function GetAltitudeList(Optional ByVal IncludeDefaults As Boolean = True) As List(Of String)

            Dim lstAltitude As New List(Of String)
            Dim SQLstr As String

            ' default values
            If IncludeDefaults Then
                If UnitFeet Then
                    lstAltitude.Add("0 ft - 3000 ft")
                    lstAltitude.Add("3000 ft - 5700 ft")
                    lstAltitude.Add("5700 ft - 8900 ft")
                    lstAltitude.Add("8900 ft - 13000 ft")
                Else
                    lstAltitude.Add("0 m - 900 m")
                    lstAltitude.Add("900 m - 1750 m")
                    lstAltitude.Add("1750 m - 2700 m")
                    lstAltitude.Add("2700 m - 4000 m")
                End If
            End If
            SQLstr = "SELECT Altitude FROM Logbook GROUP BY Altitude ORDER BY Altitude"
            LogDB.LoadData(SQLstr, "Altitude")
            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstAltitude.Add(ToNormalString(DBRow("Altitude")))
            Next

            lstAltitude = RemoveDoubleItems(lstAltitude)

            Return lstAltitude
        End Function
        ''' <summary>
        ''' Returns the distinct stored Computer values in query order; GROUP BY already removes
        ''' repeats, so no RemoveDoubleItems pass is needed.
        ''' </summary>
        Public Shared Function GetComputerList() As List(Of String)
            Dim lstComputer As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Computer FROM Logbook GROUP BY Computer ORDER BY Computer"
            LogDB.LoadData(SQLstr, "Computer")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstComputer.Add(ToNormalString(DBRow("Computer")))
            Next

            Return lstComputer
        End Function
        ''' <summary>
        ''' Builds pressure choices for one ePressureType in the current unit. In psi mode, start
        ''' pressures run from 1500 to 4000 in steps of 100 (26 entries) and end pressures from 0 to
        ''' 2000 (21 entries). Otherwise, start runs from 100 to 300 in steps of 10 (21 entries) and
        ''' end from 0 to 150 (16 entries). Only working pressure also reads stored PresW values,
        ''' added after its two fixed defaults.
        ''' </summary>
        Public Shared Function GetPressureList(ByVal PressureType As ePressureType) As List(Of String)

            Dim lstPressure As New List(Of String)
            Dim SQLstr As String
            Dim iPres As Integer
            Dim dblPres As Double
            Dim strPres As String

            If UnitPsi Then
                Select Case PressureType
                    Case ePressureType.Startpressure
                        For iPres = 1500 To 4000 Step 100
                            lstPressure.Add(iPres.ToString)
                        Next

                    Case ePressureType.Endpressure
                        For iPres = 0 To 2000 Step 100
                            lstPressure.Add(iPres.ToString)
                        Next

                    Case ePressureType.Workpressure
                        lstPressure.Add("3000")
                        lstPressure.Add("4400")
                        SQLstr = "SELECT PresW FROM Logbook GROUP BY PresW ORDER BY PresW"
                        LogDB.LoadData(SQLstr, "PresW")
                        For Each DBRow As DataRow In LogDB.DBTable.Rows
                            dblPres = ToNumericDbl(DBRow("PresW"))
                            ' The > 0 test drops zero, negative and null-derived values. The rest
                            ' are converted with Units.ToPSI before formatting here, while the
                            ' non-psi branch formats them as stored.
                            If dblPres > 0 Then
                                strPres = ToNumericString(Units.ToPSI(CSng(dblPres)))
                                lstPressure.Add(strPres)
                            End If
                        Next
                End Select
            Else
                Select Case PressureType
                    Case ePressureType.Startpressure
                        For iPres = 100 To 300 Step 10
                            lstPressure.Add(iPres.ToString)
                        Next

                    Case ePressureType.Endpressure
                        For iPres = 0 To 150 Step 10
                            lstPressure.Add(iPres.ToString)
                        Next

                    Case ePressureType.Workpressure
                        lstPressure.Add("200")
                        lstPressure.Add("300")
                        SQLstr = "SELECT PresW FROM Logbook GROUP BY PresW ORDER BY PresW"
                        LogDB.LoadData(SQLstr, "PresW")
                        For Each DBRow As DataRow In LogDB.DBTable.Rows
                            dblPres = ToNumericDbl(DBRow("PresW"))
                            If dblPres > 0 Then
                                strPres = ToNumericString(dblPres)
                                lstPressure.Add(strPres)
                            End If
                        Next
                End Select
            End If

            ' RemoveDoubleItems compares exact text, so a stored value merges with a default only
            ' if ToNumericString formats it identically. NumericComparer then sorts by value,
            ' giving 90, 100, 150 rather than 100, 150, 90.
            lstPressure = RemoveDoubleItems(lstPressure)
            lstPressure.Sort(New NumericComparer)

            Return lstPressure
        End Function
        ''' <summary>
        ''' Weight defaults are the whole numbers 1 to 30 in pound mode, or 1 to 15 otherwise.
        ''' Stored weights above zero are added with one decimal, converted with Units.ToLbs first
        ''' in pound mode. The list is then deduplicated by exact text and sorted numerically.
        ''' </summary>
        Public Shared Function GetWeightList(Optional ByVal IncludeDefaults As Boolean = True) As List(Of String)

            Dim lstWeight As New List(Of String)
            Dim SQLstr As String
            Dim Weight As Double

            ' default values
            If IncludeDefaults Then
                If UnitLbs Then
                    For i = 1 To 30
                        lstWeight.Add(i.ToString)
                    Next
                Else
                    For i = 1 To 15
                        lstWeight.Add(i.ToString)
                    Next
                End If
            End If

            ' from old data
            SQLstr = "SELECT Weight FROM Logbook GROUP BY Weight ORDER BY Weight"
            LogDB.LoadData(SQLstr, "Weight")
            If UnitLbs Then
                For Each DBRow As DataRow In LogDB.DBTable.Rows
                    ' ToNumericDbl runs before CSng, so CSng always receives a Double even for a
                    ' null cell, and the > 0 test then drops zero results.
                    Weight = Units.ToLbs(CSng(ToNumericDbl(DBRow("Weight"))))
                    If Weight > 0 Then lstWeight.Add(ToNumericString(Weight, 1))
                Next
            Else
                For Each DBRow As DataRow In LogDB.DBTable.Rows
                    Weight = ToNumericDbl(DBRow("Weight"))
                    If Weight > 0 Then lstWeight.Add(ToNumericString(Weight, 1))
                Next
            End If

            lstWeight = RemoveDoubleItems(lstWeight)
            lstWeight.Sort(New NumericComparer)

            Return lstWeight
        End Function
        ''' <summary>
        ''' Offers tank size choices in cubic feet when UnitCuft is set, with 18 defaults, and
        ''' otherwise 12 metric defaults. Stored sizes come from both the Logbook and the Tank
        ''' tables. The list is then deduplicated by exact text and sorted numerically.
        ''' </summary>
        Public Shared Function GetTanksizeList(Optional ByVal IncludeDefaults As Boolean = True) As List(Of String)

            Dim lstTanksize As New List(Of String)
            Dim SQLstr As String
            Dim Tanksize As Double

            If UnitCuft Then
                ' default values
                If IncludeDefaults Then
                    lstTanksize.Add("6")
                    lstTanksize.Add("13")
                    lstTanksize.Add("15")
                    lstTanksize.Add("19")
                    lstTanksize.Add("23")
                    lstTanksize.Add("30")
                    lstTanksize.Add("40")
                    lstTanksize.Add("50")
                    lstTanksize.Add("63")
                    lstTanksize.Add("72")
                    lstTanksize.Add("80")
                    lstTanksize.Add("85")
                    lstTanksize.Add("95")
                    lstTanksize.Add("100")
                    lstTanksize.Add("104")
                    lstTanksize.Add("108")
                    lstTanksize.Add("120")
                    lstTanksize.Add("130")
                End If

                ' from old data
                SQLstr = "SELECT Tanksize, PresW FROM Logbook GROUP BY Tanksize, PresW ORDER BY Tanksize, PresW"
                ' Each distinct pair of Tanksize and PresW is read because Units.ToCuFt takes
                ' both, so the same size stored with two working pressures can give two different
                ' entries.
                LogDB.LoadData(SQLstr, "Tanksize")
                For Each DBRow As DataRow In LogDB.DBTable.Rows
                    Tanksize = ToNumericDbl(DBRow("Tanksize"))
                    If Tanksize > 0 Then lstTanksize.Add(ToNumericString(Units.ToCuFt(CSng(Tanksize), CSng(ToNumericDbl(DBRow("PresW"))))))
                Next

                ' from tank data
                SQLstr = "SELECT Tanksize, PresW FROM Tank GROUP BY Tanksize, PresW ORDER BY Tanksize, PresW"
                LogDB.LoadData(SQLstr, "Tanksize")
                For Each DBRow As DataRow In LogDB.DBTable.Rows
                    Tanksize = ToNumericDbl(DBRow("Tanksize"))
                    If Tanksize > 0 Then lstTanksize.Add(ToNumericString(Units.ToCuFt(CSng(Tanksize), CSng(ToNumericDbl(DBRow("PresW"))))))
                Next
            Else
                ' default values
                If IncludeDefaults Then
                    lstTanksize.Add("2")
                    lstTanksize.Add("3")
                    lstTanksize.Add("4")
                    lstTanksize.Add("7")
                    lstTanksize.Add("8")
                    lstTanksize.Add("10")
                    lstTanksize.Add("11")
                    lstTanksize.Add("12")
                    lstTanksize.Add("15")
                    lstTanksize.Add("18")
                    lstTanksize.Add("20")
                    lstTanksize.Add("24")
                End If

                ' from old data
                SQLstr = "SELECT Tanksize FROM Logbook GROUP BY Tanksize ORDER BY Tanksize"
                ' In metric mode only Tanksize matters, so it is grouped alone and shown with one
                ' decimal.
                LogDB.LoadData(SQLstr, "Tanksize")
                For Each DBRow As DataRow In LogDB.DBTable.Rows
                    Tanksize = ToNumericDbl(DBRow("Tanksize"))
                    If Tanksize > 0 Then lstTanksize.Add(ToNumericString(Tanksize, 1))
                Next

                ' from tank data
                SQLstr = "SELECT Tanksize FROM Tank GROUP BY Tanksize ORDER BY Tanksize"
                LogDB.LoadData(SQLstr, "Tanksize")
                For Each DBRow As DataRow In LogDB.DBTable.Rows
                    Tanksize = ToNumericDbl(DBRow("Tanksize"))
                    If Tanksize > 0 Then lstTanksize.Add(ToNumericString(Tanksize, 1))
                Next
            End If

            lstTanksize = RemoveDoubleItems(lstTanksize)
            lstTanksize.Sort(New NumericComparer)

            Return lstTanksize
        End Function
        ''' <summary>
        ''' Fixed tank type choices: an empty first entry, two localized names and one literal, four
        ''' in all. GetListIndex and GetListItem address such lists by position, so inserting or
        ''' reordering entries changes which text a stored index resolves to.
        ''' </summary>
        Public Shared Function GetTankTypeList() As List(Of String)
            Return New List(Of String) _
                    From {"",
                    lngDLL.LoadText(18059),
                    lngDLL.LoadText(18060),
                    "Carbon"}
        End Function
        ''' <summary>
        ''' Two localized entries with no empty entry, so index 0 is a real choice.
        ''' </summary>
        Public Shared Function GetDecoNoDecoList() As List(Of String)
            Return New List(Of String) _
                    From {lngDLL.LoadText(18073),
                    lngDLL.LoadText(18074)}
        End Function
        ''' <summary>
        ''' An empty entry followed by three localized ones.
        ''' </summary>
        Public Shared Function GetVisibilityList() As List(Of String)
            Return New List(Of String) _
                    From {"",
                    lngDLL.LoadText(18075),
                    lngDLL.LoadText(18076),
                    lngDLL.LoadText(18077)}
        End Function
        ''' <summary>
        ''' Returns the distinct stored VisHor texts in query order; there are no defaults, and
        ''' GROUP BY already removes repeats.
        ''' </summary>
        Public Shared Function GetVisHorList() As List(Of String)

            Dim lstVisibility As New List(Of String)
            Dim SQLstr As String

            ' from old data
            SQLstr = "SELECT VisHor FROM Logbook GROUP BY VisHor ORDER BY VisHor"
            LogDB.LoadData(SQLstr, "VisHor")
            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstVisibility.Add(ToNormalString(DBRow("VisHor")))
            Next

            Return lstVisibility
        End Function
        ''' <summary>
        ''' Same as GetVisHorList, for the VisVer column.
        ''' </summary>
        Public Shared Function GetVisVerList() As List(Of String)

            Dim lstVisibility As New List(Of String)
            Dim SQLstr As String

            ' from old data
            SQLstr = "SELECT VisVer FROM Logbook GROUP BY VisVer ORDER BY VisVer"
            LogDB.LoadData(SQLstr, "VisVer")
            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstVisibility.Add(ToNormalString(DBRow("VisVer")))
            Next

            Return lstVisibility
        End Function
        ''' <summary>
        ''' Two localized entries with no empty first entry.
        ''' </summary>
        Public Shared Function GetRepNoRepList() As List(Of String)
            Return New List(Of String) _
                    From {lngDLL.LoadText(18078),
                    lngDLL.LoadText(18079)}
        End Function
        ''' <summary>
        ''' An empty entry and four localized ones.
        ''' </summary>
        Public Shared Function GetWaterTypeList() As List(Of String)
            Return New List(Of String) _
                    From {"",
                    lngDLL.LoadText(18080),
                    lngDLL.LoadText(18081),
                    lngDLL.LoadText(18188),
                    lngDLL.LoadText(18319)}
        End Function
        ''' <summary>
        ''' An empty entry and six localized ones, seven in all.
        ''' </summary>
        Public Shared Function GetEntryList() As List(Of String)
            Return New List(Of String) _
                    From {"",
                    lngDLL.LoadText(18082),
                    lngDLL.LoadText(18083),
                    lngDLL.LoadText(18320),
                    lngDLL.LoadText(18321),
                    lngDLL.LoadText(18322),
                    lngDLL.LoadText(18323)}
        End Function
        ''' <summary>
        ''' Four localized defaults plus the distinct stored Surface values, deduplicated and sorted
        ''' as in GetWeatherList.
        ''' </summary>
        Public Shared Function GetWavesList(Optional ByVal IncludeDefaults As Boolean = True) As List(Of String)
            Dim lstCurrent As New List(Of String)
            Dim SQLstr As String

            ' default values
            If IncludeDefaults Then
                For i = 18176 To 18179
                    lstCurrent.Add(lngDLL.LoadText(i))
                Next
            End If

            ' from old data
            SQLstr = "SELECT Surface FROM Logbook GROUP BY Surface ORDER BY Surface"
            LogDB.LoadData(SQLstr, "Surface")
            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstCurrent.Add(ToNormalString(DBRow("Surface")))
            Next

            lstCurrent = RemoveDoubleItems(lstCurrent)
            lstCurrent.Sort()

            Return lstCurrent
        End Function
        ''' <summary>
        ''' The same merge for the UWCurrent column, with a different set of four localized
        ''' defaults.
        ''' </summary>
        Public Shared Function GetCurrentList(Optional ByVal IncludeDefaults As Boolean = True) As List(Of String)
            Dim lstCurrent As New List(Of String)
            Dim SQLstr As String

            ' default values
            If IncludeDefaults Then
                For i = 18180 To 18183
                    lstCurrent.Add(lngDLL.LoadText(i))
                Next
            End If

            ' from old data
            SQLstr = "SELECT UWCurrent FROM Logbook GROUP BY UWCurrent ORDER BY UWCurrent"
            LogDB.LoadData(SQLstr, "UWCurrent")
            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstCurrent.Add(ToNormalString(DBRow("UWCurrent")))
            Next

            lstCurrent = RemoveDoubleItems(lstCurrent)
            lstCurrent.Sort()

            Return lstCurrent
        End Function
        ''' <summary>
        ''' Returns the tanks of one dive. The first entry, with tank ID 0, is built from the tank
        ''' columns of the Logbook row itself, and the Tank rows for that dive follow in SortOrd
        ''' order with their TankID. If DiveID matches no Logbook row, that first entry is missing
        ''' and index 0 is the first Tank row instead.
        ''' </summary>
        Public Shared Function GetTankList(ByVal DiveID As Integer) As List(Of Tank)

            Dim lstTanks As New List(Of Tank)
            Dim Tank As Tank
            Dim SQLstr As String
            Dim DBRowtank As DataRow

            ' Logbook (default) entry
            LogDB.LoadData(String.Format("SELECT O2, He, Tanksize, Tanktype, DblTank, SupplyType, PresS, PresE, PresW FROM Logbook WHERE ID={0}", DiveID), "Tank")
            If LogDB.DBTable.Rows.Count > 0 Then
                DBRowtank = LogDB.DBTable.Rows(0)
                ' A null O2 falls back to 21 through ToValueOrDefault, and He goes through
                ' ToNumericSng; the other fields use ToNothingOr*, so empty cells stay Nothing.
                Tank = New Tank(0, "", CSng(ToValueOrDefault(DBRowtank("O2"), 21)), ToNumericSng(DBRowtank("He")))
                Tank.Tanksize = ToNothingOrDouble(DBRowtank("Tanksize"))
                Tank.DblTank = ToBoolean(DBRowtank("DblTank"))
                Tank.Tanktype = ToNothingOrInteger(DBRowtank("Tanktype"))
                ' SupplyType is read as an integer, cast to eSupplyType and reduced by
                ' Tank.IsRebreather to a flag.
                Tank.Rebreather = Tank.IsRebreather(CType(ToNumericInt(DBRowtank("SupplyType")), eSupplyType))
                Tank.PresS = ToNothingOrDouble(DBRowtank("PresS"))
                Tank.PresE = ToNothingOrDouble(DBRowtank("PresE"))
                Tank.PresW = ToNothingOrDouble(DBRowtank("PresW"))
                lstTanks.Add(Tank)
            End If

            ' Dataset entry
            SQLstr = String.Format("SELECT TankID, O2, He, Tanksize, Tanktype, DblTank, SupplyType, PresS, PresE, PresW FROM Tank WHERE LogID={0} ORDER BY SortOrd", DiveID)
            LogDB.LoadData(SQLstr, "Tank")
            For Each DBRow As DataRow In LogDB.DBTable.Rows
                ' Built the same way as the Logbook entry above; both blocks need the same change
                ' if a field is added.
                Tank = New Tank(CInt(DBRow("TankID")), "", CSng(ToValueOrDefault(DBRow("O2"), 21)), ToNumericSng(DBRow("He")))
                Tank.Tanksize = ToNothingOrDouble(DBRow("Tanksize"))
                Tank.DblTank = ToBoolean(DBRow("DblTank"))
                Tank.Tanktype = ToNothingOrInteger(DBRow("Tanktype"))
                Tank.Rebreather = Tank.IsRebreather(CType(ToNumericInt(DBRow("SupplyType")), eSupplyType))
                Tank.PresS = ToNothingOrDouble(DBRow("PresS"))
                Tank.PresE = ToNothingOrDouble(DBRow("PresE"))
                Tank.PresW = ToNothingOrDouble(DBRow("PresW"))
                lstTanks.Add(Tank)
            Next

            Return lstTanks
        End Function
        ''' <summary>
        ''' A lighter form of GetTankList that reads only O2 and He but gives the same order and
        ''' IDs: entry 0 comes from the Logbook row, then the Tank rows follow by SortOrd. O2
        ''' defaults to 21 when null.
        ''' </summary>
        Public Shared Function GetGasList(ByVal DiveID As Integer) As List(Of Tank)

            Dim lstGases As New List(Of Tank)
            Dim Gas As Tank
            Dim SQLstr As String
            Dim DBRowgas As DataRow

            ' Logbook (default) entry
            LogDB.LoadData(String.Format("SELECT O2, He FROM Logbook WHERE ID={0}", DiveID), "Tank")
            If LogDB.DBTable.Rows.Count > 0 Then
                DBRowgas = LogDB.DBTable.Rows(0)
                Gas = New Tank(0, "", CSng(ToValueOrDefault(DBRowgas("O2"), 21)), ToNumericSng(DBRowgas("He")))
                lstGases.Add(Gas)
            End If

            ' Dataset entry
            SQLstr = String.Format("SELECT TankID, O2, He FROM Tank WHERE LogID={0} ORDER BY SortOrd", DiveID)
            LogDB.LoadData(SQLstr, "Tank")
            For Each DBRowgas In LogDB.DBTable.Rows
                Gas = New Tank(CInt(DBRowgas("TankID")), "", CSng(ToValueOrDefault(DBRowgas("O2"), 21)), ToNumericSng(DBRowgas("He")))
                lstGases.Add(Gas)
            Next

            Return lstGases
        End Function
        ''' <summary>
        ''' Fixed O2 percentages as text, in ascending order.
        ''' </summary>
        Public Shared Function GetO2List() As List(Of String)
            Return New List(Of String) _
                    From {"10", "12", "15", "18", "21", "32", "36", "100"}
        End Function
        ''' <summary>
        ''' Fixed He percentages as text, in ascending order.
        ''' </summary>
        Public Shared Function GetHeList() As List(Of String)
            Return New List(Of String) _
                    From {"35", "45", "55", "60", "70"}
        End Function
        ''' <summary>
        ''' Produces ten entries from 0.12 to 0.21 with two decimals. The F literals are Single
        ''' values widened to Double, so 0.12F is slightly below 0.12 and each step adds slightly
        ''' less than 0.01. After nine steps the counter is about 0.2099999953, which stays under
        ''' the 0.211 limit and prints as "0.21". Without the extra 0.001, rounding could drop that
        ''' last entry. The text uses the current culture's decimal separator.
        ''' </summary>
        Public Shared Function GetMinPPO2List() As List(Of String)
            Dim lstPO2 As New List(Of String)
            For dblPO2 As Double = 0.12F To 0.211F Step 0.01F
                lstPO2.Add(dblPO2.ToString("0.00"))
            Next
            Return lstPO2
        End Function
        ''' <summary>
        ''' Produces seven entries from 1.0 to 1.6 with one decimal. As Doubles, 0.1F is about
        ''' 0.1000000015 and 1.6F about 1.6000000238. Six steps reach about 1.6000000089, still
        ''' within the limit, so "1.6" is included.
        ''' </summary>
        Public Shared Function GetMaxPPO2List() As List(Of String)
            Dim lstPO2 As New List(Of String)
            For dblPO2 As Double = 1 To 1.6F Step 0.1F
                lstPO2.Add(dblPO2.ToString("0.0"))
            Next
            Return lstPO2
        End Function
        ''' <summary>
        ''' Seven fixed supply choices in a set order: four literal abbreviations, two localized
        ''' texts and one literal.
        ''' </summary>
        Public Shared Function GetSupplyList() As List(Of String)
            Return New List(Of String) _
                    From {"OC",
                    "SCR",
                    "CCR",
                    "PSCR",
                    lngDLL.LoadText(18324),
                    lngDLL.LoadText(18325),
                    "Bailout"}
        End Function
        ''' <summary>
        ''' Lists trips newest start date first when the Details/SortTrip setting is "1", otherwise
        ''' by name. With WithEmptyItem set, a parameterless Trip goes in at index 0, ahead of all
        ''' database rows.
        ''' </summary>
        Public Shared Function GetTripList(ByVal WithEmptyItem As Boolean) As List(Of Trip)

            Dim SQLstr As String
            Dim lstTrips As New List(Of Trip)

            If Settings.GetString("Details", "SortTrip", "0") = "1" Then
                SQLstr = "SELECT ID, TripName FROM Trip ORDER BY StartDate DESC"
            Else
                SQLstr = "SELECT ID, TripName FROM Trip ORDER BY TripName"
            End If

            LogDB.LoadData(SQLstr, "Trip")

            If WithEmptyItem Then
                lstTrips.Add(New Trip)
            End If

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstTrips.Add(New Trip(CInt(DBRow("ID")), ToNormalString(DBRow("TripName"))))
            Next

            Return lstTrips
        End Function
        ''' <summary>
        ''' Lists shops by name, each carrying its ID, name and type, with an optional parameterless
        ''' Shop at index 0.
        ''' </summary>
        Public Shared Function GetShopList(ByVal WithEmptyItem As Boolean) As List(Of Shop)

            Dim SQLstr As String
            Dim lstShops As New List(Of Shop)

            SQLstr = "SELECT ID, ShopName, ShopType FROM Shop ORDER BY ShopName"
            LogDB.LoadData(SQLstr, "Shop")

            If WithEmptyItem Then
                lstShops.Add(New Shop)
            End If

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstShops.Add(New Shop(CInt(DBRow("ID")), ToNormalString(DBRow("ShopName")), ToNormalString(DBRow("ShopType"))))
            Next

            Return lstShops
        End Function
        ''' <summary>
        ''' Three localized default shop types plus the distinct stored ShopType values,
        ''' deduplicated by exact text and sorted.
        ''' </summary>
        Public Shared Function GetShopTypeList(Optional ByVal IncludeDefaults As Boolean = True) As List(Of String)
            Dim lstShopType As New List(Of String)
            Dim SQLstr As String

            ' default values
            If IncludeDefaults Then
                lstShopType.Add(lngDLL.LoadText(4584))
                lstShopType.Add(lngDLL.LoadText(4585))
                lstShopType.Add(lngDLL.LoadText(4513))
            End If

            ' from old data
            SQLstr = "SELECT ShopType FROM Shop GROUP BY ShopType ORDER BY ShopType"
            LogDB.LoadData(SQLstr, "ShopType")
            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstShopType.Add(ToNormalString(DBRow("ShopType")))
            Next

            lstShopType = RemoveDoubleItems(lstShopType)
            lstShopType.Sort()

            Return lstShopType
        End Function
        ''' <summary>
        ''' Returns the distinct Country values of the Shop table in query order; GROUP BY already
        ''' removes repeats.
        ''' </summary>
        Public Shared Function GetShopCountryList() As List(Of String)
            Dim lstShopCountry As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Country FROM Shop GROUP BY Country ORDER BY Country"
            LogDB.LoadData(SQLstr, "Country")
            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstShopCountry.Add(ToNormalString(DBRow("Country")))
            Next

            Return lstShopCountry
        End Function
        ''' <summary>
        ''' Returns the distinct State values of the Shop table in query order.
        ''' </summary>
        Public Shared Function GetShopStateList() As List(Of String)
            Dim lstShopState As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT State FROM Shop GROUP BY State ORDER BY State"
            LogDB.LoadData(SQLstr, "State")
            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstShopState.Add(ToNormalString(DBRow("State")))
            Next

            Return lstShopState
        End Function
        ''' <summary>
        ''' Returns the distinct Country values of the Buddy table, separate from the location lists
        ''' built by GetCountryList.
        ''' </summary>
        Public Shared Function GetBuddyCountryList() As List(Of String)
            Dim lstBuddyCountry As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Country FROM Buddy GROUP BY Country ORDER BY Country"
            LogDB.LoadData(SQLstr, "Country")
            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstBuddyCountry.Add(ToNormalString(DBRow("Country")))
            Next

            Return lstBuddyCountry
        End Function
        ''' <summary>
        ''' Returns the distinct State values of the Buddy table in query order.
        ''' </summary>
        Public Shared Function GetBuddyStateList() As List(Of String)
            Dim lstBuddyState As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT State FROM Buddy GROUP BY State ORDER BY State"
            LogDB.LoadData(SQLstr, "State")
            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstBuddyState.Add(ToNormalString(DBRow("State")))
            Next

            Return lstBuddyState
        End Function
        ''' <summary>
        ''' Returns the distinct Manufacturer values of the Equipment table.
        ''' </summary>
        Public Shared Function GetEquipmentManfList() As List(Of String)
            Dim lstManufactureres As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Manufacturer FROM Equipment GROUP BY Manufacturer ORDER BY Manufacturer"
            LogDB.LoadData(SQLstr, "Manufacturer")
            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstManufactureres.Add(ToNormalString(DBRow("Manufacturer")))
            Next

            Return lstManufactureres
        End Function
        ''' <summary>
        ''' Merges the text of every Shop record, taken from Shop.ToString, with the free-text Shop
        ''' values stored on equipment, then removes exact repeats and sorts. GetShopList runs its
        ''' own LoadData first, and the Equipment query is loaded only after that result has been
        ''' read.
        ''' </summary>
        Public Shared Function GetEquipmentShopList() As List(Of String)
            Dim lstShops As New List(Of String)
            Dim SQLstr As String

            For Each Shop As Shop In GetShopList(False)
                lstShops.Add(Shop.ToString)
            Next

            SQLstr = "SELECT Shop FROM Equipment GROUP BY Shop ORDER BY Shop"
            LogDB.LoadData(SQLstr, "Shop")
            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstShops.Add(ToNormalString(DBRow("Shop")))
            Next

            lstShops = RemoveDoubleItems(lstShops)
            lstShops.Sort()

            Return lstShops
        End Function
        ''' <summary>
        ''' Returns the distinct Divemaster texts from the dives, in query order.
        ''' </summary>
        Public Shared Function GetDivemasterList() As List(Of String)
            Dim lstDivemaster As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Divemaster FROM Logbook GROUP BY Divemaster ORDER BY Divemaster"
            LogDB.LoadData(SQLstr, "Divemaster")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstDivemaster.Add(ToNormalString(DBRow("Divemaster")))
            Next

            Return lstDivemaster
        End Function
        ''' <summary>
        ''' Returns the distinct Boat texts from the dives, in query order.
        ''' </summary>
        Public Shared Function GetBoatList() As List(Of String)
            Dim lstBoat As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Boat FROM Logbook GROUP BY Boat ORDER BY Boat"
            LogDB.LoadData(SQLstr, "Boat")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstBoat.Add(ToNormalString(DBRow("Boat")))
            Next

            Return lstBoat
        End Function

        ''' <summary>
        ''' Returns the distinct Difficulty values of the Place table as text.
        ''' </summary>
        Public Shared Function GetPlaceDifficultyList() As List(Of String)
            Dim lstDifficulty As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Difficulty FROM Place GROUP BY Difficulty ORDER BY Difficulty"
            LogDB.LoadData(SQLstr, "Difficulty")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstDifficulty.Add(ToNormalString(DBRow("Difficulty")))
            Next

            Return lstDifficulty
        End Function
        ''' <summary>
        ''' Returns the distinct WaterName values of the Place table.
        ''' </summary>
        Public Shared Function GetPlaceWaterNameList() As List(Of String)
            Dim lstWaters As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT WaterName FROM Place GROUP BY WaterName ORDER BY WaterName"
            LogDB.LoadData(SQLstr, "WaterName")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstWaters.Add(ToNormalString(DBRow("WaterName")))
            Next

            Return lstWaters
        End Function
        ''' <summary>
        ''' Six localized entries: five consecutive texts followed by one separate text.
        ''' </summary>
        Public Shared Function GetCityTypeList() As List(Of String)
            Dim lstTypes As New List(Of String)

            For i = 4511 To 4515
                lstTypes.Add(lngDLL.LoadText(i))
            Next
            lstTypes.Add(lngDLL.LoadText(4576))

            Return lstTypes
        End Function
        ''' <summary>
        ''' Returns the distinct bookmark texts across all dives; the overload that takes a dive ID
        ''' returns Bookmark objects for one dive.
        ''' </summary>
        Public Shared Function GetBookmarkList() As List(Of String)
            Dim lstBookmark As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Bookmark FROM Bookmarks GROUP BY Bookmark ORDER BY Bookmark"
            LogDB.LoadData(SQLstr, "Bookmark")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstBookmark.Add(ToNormalString(DBRow("Bookmark")))
            Next

            Return lstBookmark
        End Function
        ''' <summary>
        ''' Returns one dive's bookmarks ordered by Divetime, each typed as eBookmarkType.Bookmark.
        ''' Divetime goes through ToNumericInt, so a null becomes whatever that helper returns.
        ''' </summary>
        Public Shared Function GetBookmarkList(ByVal DiveID As Integer) As List(Of Bookmark)

            Dim lstbookmarks As New List(Of Bookmark)
            Dim Bookmark As Bookmark
            Dim SQLstr As String
            Dim DBRowbookmark As DataRow

            SQLstr = String.Format("SELECT ID, Divetime, Bookmark, Comments FROM Bookmarks WHERE LogID={0} ORDER BY Divetime", DiveID)
            LogDB.LoadData(SQLstr, "Bookmarks")

            For Each DBRowbookmark In LogDB.DBTable.Rows
                Bookmark = New Bookmark
                Bookmark.ID = CInt(DBRowbookmark("ID"))
                Bookmark.Divetime = ToNumericInt(DBRowbookmark("Divetime"))
                Bookmark.BookmarkText = ToNormalString(DBRowbookmark("Bookmark"))
                Bookmark.Comments = ToNormalString(DBRowbookmark("Comments"))
                Bookmark.BookmarkType = Bookmark.eBookmarkType.Bookmark
                lstbookmarks.Add(Bookmark)
            Next

            Return lstbookmarks
        End Function
        ''' <summary>
        ''' Lists the Fish rows by CommonName with their ID.
        ''' </summary>
        Public Shared Function GetFishList() As List(Of Fish)

            Dim SQLstr As String
            Dim lstFishs As New List(Of Fish)

            SQLstr = "SELECT ID, CommonName FROM Fish ORDER BY CommonName"
            LogDB.LoadData(SQLstr, "Fish")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstFishs.Add(New Fish(CInt(DBRow("ID")), ToNormalString(DBRow("CommonName"))))
            Next

            Return lstFishs
        End Function
        ''' <summary>
        ''' Indexes the fish list by ID; Dictionary.Add throws on a repeated ID.
        ''' </summary>
        Public Shared Function GetFishDict() As Dictionary(Of Integer, Fish)

            Dim dictFishs As New Dictionary(Of Integer, Fish)

            For Each Fish As Fish In GetFishList()
                dictFishs.Add(Fish.ID, Fish)
            Next

            Return dictFishs
        End Function
        ''' <summary>
        ''' Returns the distinct CommonCat values of the Fish table, in query order.
        ''' </summary>
        Public Shared Function GetFishCategoryList() As List(Of String)
            Dim lstComCat As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT CommonCat FROM Fish GROUP BY CommonCat ORDER BY CommonCat"
            LogDB.LoadData(SQLstr, "CommonCat")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstComCat.Add(ToNormalString(DBRow("CommonCat")))
            Next

            Return lstComCat
        End Function
        ''' <summary>
        ''' Returns the distinct Kingdom values of the Fish table, in query order.
        ''' </summary>
        Public Shared Function GetFishKingdomList() As List(Of String)
            Dim lstFish As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Kingdom FROM Fish GROUP BY Kingdom ORDER BY Kingdom"
            LogDB.LoadData(SQLstr, "Fish")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstFish.Add(ToNormalString(DBRow("Kingdom")))
            Next

            Return lstFish
        End Function
        ''' <summary>
        ''' Returns the distinct Phylum values of the Fish table, in query order.
        ''' </summary>
        Public Shared Function GetFishPhylumList() As List(Of String)
            Dim lstFish As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Phylum FROM Fish GROUP BY Phylum ORDER BY Phylum"
            LogDB.LoadData(SQLstr, "Fish")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstFish.Add(ToNormalString(DBRow("Phylum")))
            Next

            Return lstFish
        End Function
        ''' <summary>
        ''' Returns the distinct Class values of the Fish table, in query order.
        ''' </summary>
        Public Shared Function GetFishClassList() As List(Of String)
            Dim lstFish As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Class FROM Fish GROUP BY Class ORDER BY Class"
            LogDB.LoadData(SQLstr, "Fish")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstFish.Add(ToNormalString(DBRow("Class")))
            Next

            Return lstFish
        End Function
        ''' <summary>
        ''' Returns the distinct Ord values of the Fish table, in query order.
        ''' </summary>
        Public Shared Function GetFishOrdList() As List(Of String)
            Dim lstFish As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Ord FROM Fish GROUP BY Ord ORDER BY Ord"
            LogDB.LoadData(SQLstr, "Fish")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstFish.Add(ToNormalString(DBRow("Ord")))
            Next

            Return lstFish
        End Function
        ''' <summary>
        ''' Returns the distinct Family values of the Fish table, in query order.
        ''' </summary>
        Public Shared Function GetFishFamilyList() As List(Of String)
            Dim lstFish As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Family FROM Fish GROUP BY Family ORDER BY Family"
            LogDB.LoadData(SQLstr, "Fish")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstFish.Add(ToNormalString(DBRow("Family")))
            Next

            Return lstFish
        End Function
        ''' <summary>
        ''' Returns the distinct Genus values of the Fish table, in query order.
        ''' </summary>
        Public Shared Function GetFishGenusList() As List(Of String)
            Dim lstFish As New List(Of String)
            Dim SQLstr As String

            SQLstr = "SELECT Genus FROM Fish GROUP BY Genus ORDER BY Genus"
            LogDB.LoadData(SQLstr, "Fish")

            For Each DBRow As DataRow In LogDB.DBTable.Rows
                lstFish.Add(ToNormalString(DBRow("Genus")))
            Next

            Return lstFish
        End Function

        ''' <summary>
        ''' Returns a new list holding the first copy of each string, in the original order, and
        ''' leaves the input list as it was: {"b", "a", "b"} gives {"b", "a"}. The dictionary uses
        ''' the default string comparer, so the check is exact and case-sensitive, and "Reef" and
        ''' "reef" both stay. A Nothing entry makes Dictionary.Add throw.
        ''' </summary>
        Public Shared Function RemoveDoubleItems(ByVal List As List(Of String)) As List(Of String)
            Dim dictRemove As New Dictionary(Of String, String)
            Dim lstRemove As New List(Of String)

            For Each strItem As String In List
                If Not dictRemove.ContainsKey(strItem) Then
                    dictRemove.Add(strItem, String.Empty)
                    lstRemove.Add(strItem)
                End If
            Next

            Return lstRemove
        End Function
        ''' <summary>
        ''' Turns a stored value into a valid position in ListElements and falls back to 0. Value
        ''' must be numeric and, after CInt, lie between 0 and Count - 1. With a three-item list, 2
        ''' gives 2, while 3, -1, Nothing or "abc" give 0, so a valid 0 and a rejected value look
        ''' the same. CInt rounds fractions, so "1.6" becomes 2.
        ''' </summary>
        Public Shared Function GetListIndex(ByVal Value As Object, ByVal ListElements As List(Of String)) As Integer

            Dim ListIndex As Integer = 0

            ' A numeric value outside the Integer range, such as "1e20", passes IsNumeric but
            ' makes CInt throw an OverflowException before the range check.
            If IsNumeric(Value) AndAlso CInt(Value) >= 0 AndAlso CInt(Value) < ListElements.Count Then
                ListIndex = CInt(Value)
            End If

            Return ListIndex

        End Function
        ''' <summary>
        ''' Applies the same checks as GetListIndex but returns the entry text, or an empty string
        ''' when Value is not numeric or is out of range. With {"", "A", "B"}, a Value of 2 gives
        ''' "B" and 5 gives "".
        ''' </summary>
        Public Shared Function GetListItem(ByVal Value As Object, ByVal ListElements As List(Of String)) As String

            Dim ListItem As String = ""

            If IsNumeric(Value) AndAlso CInt(Value) >= 0 AndAlso CInt(Value) < ListElements.Count Then
                ListItem = (ListElements(CInt(Value)))
            End If

            Return ListItem

        End Function

    End Class

End Namespace
