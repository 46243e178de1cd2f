Imports System.Data.OleDb
Imports System.Windows
Imports Alrevo.Converter

Namespace Alrevo.Import
Public Class SmartTrak
    Inherits ImportBase
    ''' <summary>
    ''' Both CreatePreview and Import hand this to DBConn before opening the Access file.
    ''' </summary>
    Const DBPass = "YOUR_SMARTTRAK_DB_PASSWORD"
    ''' <summary>
    ''' Raised once per imported dive with the source dive number, the number the dive got in this
    ''' logbook, how many dives are done and how many are to be done.
    ''' </summary>
    Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
    ''' <summary>
    ''' Only CreatePreview raises this; Import reports an open failure with a message box and lets
    ''' other exceptions propagate.
    ''' </summary>
    Public Event ImportError(ByVal ErrorMessage As String)
    ''' <summary>
    ''' Goes between buddy names when several buddies are joined into one string; it is also the
    ''' length cut from the end of that string.
    ''' </summary>
    Private m_BuddiesSep As String = ", "
    ''' <summary>
    ''' Handed to AladinShared.GetAladinType when an old-format Aladin profile is decoded.
    ''' </summary>
    Private m_ModelXZ As AladinShared.eAladinXZ = AladinShared.eAladinXZ.X
    ''' <summary>
    ''' Chooses between names for the same computer type: with Subgear, types 19/32787 become "XP10"
    ''' and new-format type 28 becomes "XP Air". It is also passed to GetComputername for type 21.
    ''' </summary>
    Private m_Brand As SmartShared.eBrand = SmartShared.eBrand.Uwatec

    Public Property BuddiesSep() As String
        Get
            Return m_BuddiesSep
        End Get
        Set(ByVal Value As String)
            m_BuddiesSep = Value
        End Set
    End Property

    Public Property ModelXZ() As AladinShared.eAladinXZ
        Get
            Return m_ModelXZ
        End Get
        Set(value As AladinShared.eAladinXZ)
            m_ModelXZ = value
        End Set
    End Property

    Public Property Brand() As SmartShared.eBrand
        Get
            Return m_Brand
        End Get
        Set(ByVal Value As SmartShared.eBrand)
            m_Brand = Value
        End Set
    End Property

    ''' <summary>
    ''' Fills the preview list, one entry per dive in DiveNumber order. That order has to stay the
    ''' same as in Import, because Import treats selected preview positions as row indexes.
    ''' </summary>
    Public Overrides Sub CreatePreview()
        Dim TempDataRow As System.Data.DataRow
        Dim ImportDB As New DBConn

        ' Clears the old entries first, so an open or read failure leaves an empty list.
        ClearPreview()

        ImportDB.DBType = DBConn.DBTypes.AccessDB
        ImportDB.DBPassword = DBPass
        ImportDB.DBFile = m_ImportFile
        If ImportDB.OpenDB = False Then
            RaiseEvent ImportError("Error opening import database!")
            Exit Sub
        End If

        Try
            ' Any failure while reading is caught and reported through ImportError. The database
            ' is still closed afterwards because CloseDB sits after the Try block.
            ImportDB.LoadData("SELECT DiveNumber, Date FROM Dives ORDER BY DiveNumber", "Logbook")
            For Each TempDataRow In ImportDB.DBTable.Rows
                m_PreviewList.Add(Format.ToNormalString(TempDataRow("DiveNumber")) + " - " + Format.ToDateString(TempDataRow("Date")))
            Next
        Catch ex As Exception
            RaiseEvent ImportError("Error opening SmartTrak file.")
        End Try

        ImportDB.CloseDB()
    End Sub

    ''' <summary>
    ''' Imports either every dive or only the rows whose positions are in m_PreviewListSel. It
    ''' builds one Logbook.Dive per row, and the connection is closed in Finally. Exceptions are not
    ''' caught here, so a bad lookup stops the whole import and reaches the caller.
    ''' </summary>
    Public Overrides Sub Import()
        Dim DiveNumber, AsNr, CurCount, Count As Integer
        Dim ImportDB As New DBConn
        Dim DiveTable As DataTable
        Dim TempDataRow As DataRow
        Dim RowCount As Integer
        Dim TempDive As Logbook.Dive
        Dim SqlStmt As String
        Dim TempDataRow2 As DataRow
        Dim Buddies As String
        Dim DiveTypes As New Dictionary(Of Integer, String)
        Dim ActivityTypes As New Dictionary(Of Integer, String)
        Dim DiveTypeString, StrTemp As String
        Dim divetypeID As Integer
        Dim TankTypeNr As Integer
        Dim DivetypeCheckObj As Object
        Dim ActivityCount As Integer
        Dim HasHe10 As Boolean

        ImportDB.DBType = DBConn.DBTypes.AccessDB
        ImportDB.DBPassword = DBPass
        ImportDB.DBFile = m_ImportFile
        ' If the file can't be opened, nothing is imported and nothing is raised; the user only
        ' sees a message box.
        If ImportDB.OpenDB = False Then
            MessageBox.Show("Error opening import database!", "Importing...", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Try

        ' Read internal lists
        '    Dive types
        ImportDB.LoadData("SELECT * FROM Type ORDER BY Idx", "Type")
        ' Dictionary.Add throws on a duplicate Idx, so a repeated index aborts the import.
        For Each TempDataRow2 In ImportDB.DBTable.Rows
            DiveTypes.Add(TempDataRow2("Idx"), TempDataRow2("Text"))
        Next
        '    Activities
        ImportDB.LoadData("SELECT * FROM Activity ORDER BY Idx", "Type")
        For Each TempDataRow2 In ImportDB.DBTable.Rows
            ' These texts are looked up later by ActivityRelation.Idx to name the dive types.
            ActivityTypes.Add(TempDataRow2("Idx"), TempDataRow2("Text"))
        Next

        ' The HeFraction10 column decides the file layout. When it exists, tanks 1 to 10 and
        ' helium/minimum-PPO2 columns are read; otherwise only tanks 1 to 3 are read and helium is
        ' skipped.
        HasHe10 = ImportDB.ColumnExists("HeFraction10", "Dives")
        If HasHe10 Then
            ActivityCount = 10
        Else
            ActivityCount = 3
        End If

        ' Move through the table and catch all dives that are in the PreviewListSel listbox
        ImportDB.LoadData("SELECT * FROM Dives ORDER BY DiveNumber", "Logbook")
        ' The dive rows are kept in their own variable because every lookup below reloads
        ' ImportDB.DBTable.
        DiveTable = ImportDB.DBTable
        RowCount = 0
        CurCount = 0
        ' The total reported in ImportProgress: all rows, or only the number of selected preview
        ' entries.
        If m_ImportAll Then
            Count = DiveTable.Rows.Count
        Else
            Count = m_PreviewListSel.Count
        End If
        For Each TempDataRow In DiveTable.Rows
            ' RowCount counts every row, selected or not, so it lines up with preview positions.
            ' For example, selecting preview entries 0 and 2 imports the first and third dives.
            If m_PreviewListSel.Contains(RowCount) Or m_ImportAll Then
                TempDive = New Logbook.Dive

                ' Create new dive history entry
                DiveNumber = GetLastDiveNumber() + 1

                ' Takes the next free number after the current logbook's last dive. AddDiveToTable
                ' may replace it further down.
                TempDive.Number = DiveNumber

                ' Fill in the Aladin dive data
                AsNr = TempDataRow("DiveNumber")
                ' The altitude is read as an index, and SmartShared.GetAltitude turns that index
                ' into a value in feet or metres depending on UnitFeet.
                TempDive.Altitude = SmartShared.GetAltitude(Format.ToNumericInt(TempDataRow("AltitudeIdx")), UnitFeet)
                TempDive.Divedate = TempDataRow("Date")
                ' Depths, pressures and temperatures are rounded to two decimals. O2 and PPO2 go
                ' through ToNumericDbl so that null cells can be handled.
                TempDive.Depth = Math.Round(TempDataRow("MaxDepth"), 2)
                TempDive.Comments = Format.ToNormalString(TempDataRow("Remarks"))
                TempDive.PresS = Math.Round(TempDataRow("PStart"), 2)
                TempDive.PresE = Math.Round(TempDataRow("PEnd"), 2)
                TempDive.O2 = Format.ToNumericDbl(TempDataRow("O2Fraction"))
                TempDive.MaxPPO2 = Format.ToNumericDbl(TempDataRow("PPO2Limit"))
                If HasHe10 Then
                    TempDive.He = Format.ToNumericDbl(TempDataRow("HeFraction"))
                    TempDive.MinPPO2 = Format.ToNumericDbl(TempDataRow("PPO2Min"))
                End If
                TempDive.Weight = TempDataRow("Weight")
                TempDive.Airtemp = Math.Round(TempDataRow("AirTemperature"), 2)
                TempDive.Watertemp = Math.Round(TempDataRow("MinWaterTemperature"), 2)
                ' NoFly
                Dim NoFly As Integer
                NoFly = Format.ToNumericInt(TempDataRow("NostopDeco"))
                ' Only negative values above -9999 mark a deco dive. For example, -5 sets Deco,
                ' while 0, positive values and -9999 leave it unset.
                If NoFly < 0 AndAlso NoFly > -9999 Then TempDive.Deco = True

                ' Set NoFly and DecoStop time
                TempDive.NoFlyTime = DateToMinutes(TempDataRow("NoFly"))
                ' Both times are stored as clock times; DateToMinutes keeps only hours and
                ' minutes, and a null gives no value.
                TempDive.DesaturationTime = DateToMinutes(TempDataRow("DesatAfter"))
                ' When a desaturation time exists, 1440 minutes (one day) are added. For example,
                ' 05:30 becomes 330 + 1440 = 1770.
                If TempDive.DesaturationTime.HasValue Then
                    TempDive.DesaturationTime = If(TempDive.DesaturationTime Is Nothing, Nothing, TempDive.DesaturationTime + 1440)
                End If

                ' Tank data
                For n As Integer = 2 To ActivityCount
                    ' Tanks 2 up to ActivityCount get an entry only if their PStart column exists.
                    ' Tank n is created with index n-1 and appended in ascending order.
                    If ImportDB.ColumnExists("PStart" + CStr(n), "Dives") Then
                        ' Helium and minimum PPO2 for extra tanks are only read in the ten-tank
                        ' layout.
                        Dim ProfileTank As New Logbook.Tank(n - 1)
                        ProfileTank.PresS = Math.Round(TempDataRow("PStart" + CStr(n)), 2)
                        ProfileTank.PresE = Math.Round(TempDataRow("PEnd" + CStr(n)), 2)
                        ProfileTank.O2 = Format.ToNumericDbl(TempDataRow("O2Fraction" + CStr(n)))
                        ProfileTank.MaxPPO2 = Format.ToNumericDbl(TempDataRow("PPO2Limit" + CStr(n)))
                        If HasHe10 Then
                            ProfileTank.He = Format.ToNumericDbl(TempDataRow("HeFraction" + CStr(n)))
                            ProfileTank.MinPPO2 = Format.ToNumericDbl(TempDataRow("PPO2Min" + CStr(n)))
                        End If
                        TempDive.TankList.Add(ProfileTank)
                    End If
                Next

                ' Entrytime
                If IsNull(TempDataRow("Immersion")) = False Then
                    ' Immersion is a date/time value; Format.ToEntrytime takes the entry time from
                    ' it.
                    TempDive.Entrytime = Format.ToEntrytime(CDate(TempDataRow("Immersion")))
                End If
                ' Surface
                If IsNull(TempDataRow("Intvl")) = False Then
                    ' An interval equal to 1899-12-29 is treated as no surface interval and leaves
                    ' Surfint unset.
                    If CDate(TempDataRow("Intvl")) <> New Date(1899, 12, 29) Then
                        TempDive.Surfint = Format.ToSurfaceInterval(TempDataRow("Intvl"))
                    End If
                End If
                ' DiveTime
                If IsNull(TempDataRow("Divetime")) = False Then
                    ' Seconds are dropped. For example, 01:25:40 gives 85 minutes.
                    TempDive.Divetime = CDate(TempDataRow("Divetime")).Hour * 60 + CDate(TempDataRow("Divetime")).Minute
                End If
                ' Visibility
                If IsNull(TempDataRow("Visibility")) = False Then
                    ' A zero visibility is treated as not recorded. When UnitFeet is on, other
                    ' values are converted to feet.
                    If TempDataRow("Visibility") <> 0 Then
                        If UnitFeet Then
                            TempDive.VisHor = Calculations.Units.ToFeet(TempDataRow("Visibility"))
                        Else
                            TempDive.VisHor = TempDataRow("Visibility")
                        End If
                    End If
                End If
                ' Transform some stuff that has differing values to our dive log
                If TempDataRow("UnderwaterIdx") = 1 Or TempDataRow("UnderwaterIdx") = 2 Then TempDive.Visibility = 1 _
    Else If TempDataRow("UnderwaterIdx") = 3 Then TempDive.Visibility = 2 _
    Else If TempDataRow("UnderwaterIdx") = 4 Or TempDataRow("UnderwaterIdx") = 5 Then TempDive.Visibility = 3 _
    Else TempDive.Visibility = 0

                ' Location
                ' ########
                If ImportDB.ColumnExists("Altitude", "Site") = True Then
                    ' If Site has an Altitude column, a fuller site query runs that also returns
                    ' country, coordinates and water type. Otherwise only site and location names
                    ' are read. In both cases, a SiteIdx with no match leaves these fields empty.
                    SqlStmt = "SELECT Site.Text, Site.Altitude, Site.Latitude, Site.Longitude, Location.Text, Location.Country, Water.Type "
                    SqlStmt = SqlStmt + "FROM Water INNER JOIN (Location INNER JOIN Site ON Location.Idx = Site.LocationIdx) ON Water.Idx = Site.WaterIdx "
                    ' The index is joined straight into the SQL text, not passed as a parameter.
                    SqlStmt = SqlStmt + "WHERE Site.Idx=" & TempDataRow("SiteIdx")
                    ImportDB.LoadData(SqlStmt, "Temptable")
                    If ImportDB.DBTable.Rows.Count > 0 Then
                        TempDataRow2 = ImportDB.DBTable.Rows(0)
                        TempDive.Country = Format.ToNormalString(TempDataRow2("Country"))
                        TempDive.City = Format.ToNormalString(TempDataRow2("Location.Text"))
                        TempDive.Place = Format.ToNormalString(TempDataRow2("Site.Text"))
                        ParseLatLon(TempDive, Format.ToNumericDbl(TempDataRow2("Latitude")), Format.ToNumericDbl(TempDataRow2("Longitude")), True)
                        ' Water type codes are swapped when copied: source 1 becomes 2, 2 becomes
                        ' 1, and anything else becomes 0.
                        If Format.ToNumericInt(TempDataRow2("Type")) = 1 Then
                            TempDive.Water = 2
                        ElseIf Format.ToNumericInt(TempDataRow2("Type")) = 2 Then
                            TempDive.Water = 1
                        Else
                            TempDive.Water = 0
                        End If
                    End If
                Else
                    SqlStmt = "SELECT Site.Text, Location.Text "
                    SqlStmt = SqlStmt + "FROM Water INNER JOIN (Location INNER JOIN Site ON Location.Idx = Site.LocationIdx) ON Water.Idx = Site.WaterIdx "
                    SqlStmt = SqlStmt + "WHERE Site.Idx=" & TempDataRow("SiteIdx")
                    ImportDB.LoadData(SqlStmt, "Temptable")
                    If ImportDB.DBTable.Rows.Count > 0 Then
                        TempDataRow2 = ImportDB.DBTable.Rows(0)
                        TempDive.City = Format.ToNormalString(TempDataRow2("Location.Text"))
                        TempDive.Place = Format.ToNormalString(TempDataRow2("Site.Text"))
                    End If
                End If

                ' Buddy(s)
                SqlStmt = "SELECT Buddy.Text, Buddy.FirstName, Buddy.Name "
                ' Buddies are joined through BuddyRelation.Idx; BuddyRelation.DiveIdx selects the
                ' current dive.
                SqlStmt = SqlStmt + "FROM Buddy INNER JOIN BuddyRelation ON Buddy.Idx = BuddyRelation.Idx "
                SqlStmt = SqlStmt + "WHERE BuddyRelation.DiveIdx=" & TempDataRow("Idx")
                ImportDB.LoadData(SqlStmt, "Temptable")
                ' With no buddy rows, Buddy is left unset. This also ensures the trim below never
                ' runs on an empty string.
                If ImportDB.DBTable.Rows.Count > 0 Then
                    Buddies = ""
                    For Each TempDataRow2 In ImportDB.DBTable.Rows
                        Buddies = Buddies + Format.ToNormalString(TempDataRow2("Text")) + m_BuddiesSep
                    Next
                    ' Every name is followed by the separator, so exactly one separator length is
                    ' cut from the end. For example, "A, B, " becomes "A, B".
                    Buddies = Buddies.Substring(0, Buddies.Length - m_BuddiesSep.Length)
                    TempDive.Buddy = Buddies
                End If

                ' Suit
                SqlStmt = "SELECT Text FROM Suit "
                ' The suit, surface and weather lookups each take the Text of the first matching
                ' row and leave the field unset when there is no match.
                SqlStmt = SqlStmt + "WHERE Idx=" & TempDataRow("SuitIdx")
                ImportDB.LoadData(SqlStmt, "Temptable")
                If ImportDB.DBTable.Rows.Count > 0 Then
                    TempDataRow2 = ImportDB.DBTable.Rows(0)
                    TempDive.Divesuit = Format.ToNormalString(TempDataRow2("Text"))
                End If

                ' Surface
                SqlStmt = "SELECT Text FROM Surface "
                SqlStmt = SqlStmt + "WHERE Idx=" & TempDataRow("SurfaceIdx")
                ImportDB.LoadData(SqlStmt, "Temptable")
                If ImportDB.DBTable.Rows.Count > 0 Then
                    TempDataRow2 = ImportDB.DBTable.Rows(0)
                    TempDive.Surface = Format.ToNormalString(TempDataRow2("Text"))
                End If

                ' Tanks
                If ImportDB.TableExists("Tank") Then
                    ' Tank n reads column TanknIdx. Tank 1 fills the dive's own tank fields, and
                    ' tank n>1 fills TankList position n-2. This relies on the earlier loop having
                    ' put tank n at that position.
                    For n As Integer = 1 To ActivityCount
                        SqlStmt = "SELECT Tank.Text, Tank.TankTypeIdx, Tank.Volume, TankType.Text, Tank.NominalPressure "
                        SqlStmt = SqlStmt + "FROM TankType INNER JOIN Tank ON TankType.Idx = Tank.TankTypeIdx "
                        SqlStmt = SqlStmt + "WHERE Tank.Idx=" & TempDataRow("Tank" + CStr(n) + "Idx")
                        ImportDB.LoadData(SqlStmt, "Temptable")
                        If ImportDB.DBTable.Rows.Count > 0 Then
                            TempDataRow2 = ImportDB.DBTable.Rows(0)
                            ' Tank type codes are mapped: 1 becomes 2, 2 becomes 1, 3 stays 3, and
                            ' anything else becomes 0.
                            If TempDataRow2("TankTypeIdx") = 1 Then
                                TankTypeNr = 2
                            ElseIf TempDataRow2("TankTypeIdx") = 2 Then
                                TankTypeNr = 1
                            ElseIf TempDataRow2("TankTypeIdx") = 3 Then
                                TankTypeNr = 3
                            Else
                                TankTypeNr = 0
                            End If
                            If n = 1 Then
                                TempDive.Tanksize = Math.Round(TempDataRow2("Volume"), 2)
                                TempDive.Tanktype = TankTypeNr
                                TempDive.PresW = Math.Round(TempDataRow2("NominalPressure"), 2)
                            Else
                                ' A TanknIdx that finds no Tank row leaves that tank's size, type
                                ' and working pressure unset.
                                TempDive.TankList.Item(n - 2).Tanksize = Math.Round(TempDataRow2("Volume"), 2)
                                TempDive.TankList.Item(n - 2).Tanktype = TankTypeNr
                                TempDive.TankList.Item(n - 2).PresW = Math.Round(TempDataRow2("NominalPressure"), 2)
                            End If
                        End If
                    Next
                End If

                ' Weather
                SqlStmt = "SELECT Text FROM Weather "
                SqlStmt = SqlStmt + "WHERE Idx=" & TempDataRow("WeatherIdx")
                ImportDB.LoadData(SqlStmt, "Temptable")
                If ImportDB.DBTable.Rows.Count > 0 Then
                    TempDataRow2 = ImportDB.DBTable.Rows(0)
                    ' Unlike suit and surface, the weather text is assigned without
                    ' ToNormalString.
                    TempDive.Weather = TempDataRow2("Text")
                End If

                ' Now lets do those profile tables
                ' ################################
                ParseProfiles(TempDive, TempDataRow)

                ' DiveType/Activity
                ' #################
                DiveTypeString = ""
                ' Each activity linked to the dive becomes one dive type ID in the current
                ' logbook. Activity names not yet in Divetype are added first.
                SqlStmt = "SELECT * FROM ActivityRelation WHERE DiveIdx=" & TempDataRow("Idx")
                ImportDB.LoadData(SqlStmt, "Temptable")
                For Each TempDataRow2 In ImportDB.DBTable.Rows
                    ' Looks up ActivityRelation.Idx in the dictionary read earlier. A key that
                    ' isn't there throws, which ends the import.
                    StrTemp = ActivityTypes(TempDataRow2("Idx"))
                    DivetypeCheckObj = LogDB.SQLScalar("SELECT First(ID) AS ID FROM Divetype WHERE Typename='" + SQL.ToSQLString(StrTemp) + "'", -1)
                    ' A DBNull from First(ID) means no dive type has this name yet, so AddDivetype
                    ' creates it and returns its new ID.
                    If DivetypeCheckObj Is DBNull.Value Then
                        divetypeID = AddDivetype(StrTemp)
                    Else
                        divetypeID = DivetypeCheckObj
                    End If
                    DiveTypeString = DiveTypeString + divetypeID.ToString + ","
                Next
                ' Removes the trailing comma, so for example IDs 3 and 7 give "3,7". A dive with
                ' no activities gets an empty string.
                DiveTypeString = DiveTypeString.TrimEnd(CType(",", Char()))
                TempDive.Divetype = DiveTypeString

                ' Insert in datatable or list
                If m_AddToList = True Then
                    ' The list and the table are filled independently; either, both or neither may
                    ' be set.
                    m_DiveList.Add(TempDive)
                End If
                If m_AddToTable = True Then
                    ' In update mode, update IDs are used in order, one per imported dive. Once
                    ' they run out, further dives are added as new ones.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        DiveNumber = AddDiveToTable(TempDive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        DiveNumber = AddDiveToTable(TempDive, m_DiveTable)
                    End If
                End If
                ' DiveNumber is the number AddDiveToTable returned, or the number computed above
                ' when the table is not filled.
                CurCount += 1
                RaiseEvent ImportProgress(AsNr, DiveNumber, CurCount, Count)
            End If
            ' Incremented for every row, including skipped ones, so it stays equal to the row's
            ' preview position.
            RowCount += 1
        Next

        Finally
        ' Close database
        ImportDB.CloseDB()
        End Try
    End Sub

    ''' <summary>
    ''' Picks a decoder based on the DiveComputerType number and sets the computer name, up to three
    ''' profile strings and ProfileInt. The tanks that have no profile data are then removed. If
    ''' Profile is null, the dive's profile and computer fields are not touched, but the tank
    ''' pruning still runs against a new, empty builder.
    ''' </summary>
    Private Sub ParseProfiles(ByRef TempDive As Logbook.Dive, ByVal DBRow As DataRow)
        Dim TempTuple As New Logbook.ProfileBuilder

        If IsNull(DBRow("Profile")) = False Then
            Dim nDiveComputerType As Integer = Format.ToNumericInt(DBRow("DiveComputerType"))

            Select Case nDiveComputerType
                ' Each Case lists the type numbers that share one decoder. All new-format decoders
                ' set ProfileInt to 4; the old Aladin path sets it to 20.
                Case 16, &HF010
                    ' old dives only have one column in the smart db (we always use the 1st column)
                    TempDive.Computer = "Smart PRO"
                    TempTuple = SmartShared.ProfileSmartPro(CType(DBRow("Profile"), Byte()))
                    TempDive.Profile = TempTuple.Profile(1)
                    TempDive.Profile2 = TempTuple.Profile(2)
                    TempDive.ProfileInt = 4
                ' For the Galileo-style cases, a value read from the Log blob is passed to
                ' ProfileGalileo along with the profile bytes.
                Case 17, 32785, 32793, 49177 ' Galileo...
                    TempDive.Computer = "Galileo SOL"
                    TempTuple = SmartShared.ProfileGalileo(CType(DBRow("Profile"), Byte()), SmartShared.GetGalileoType(CType(DBRow("Log"), Byte())))
                    TempDive.Profile = TempTuple.Profile(1)
                    TempDive.Profile2 = TempTuple.Profile(2)
                    TempDive.Profile3 = TempTuple.Profile(3)
                    TempDive.ProfileInt = 4
                Case 4113, 36881, &HD011, &HD019 ' Galileo...
                    TempDive.Computer = "Galileo Luna"
                    TempTuple = SmartShared.ProfileGalileo(CType(DBRow("Profile"), Byte()), SmartShared.GetGalileoType(CType(DBRow("Log"), Byte())))
                    TempDive.Profile = TempTuple.Profile(1)
                    TempDive.Profile2 = TempTuple.Profile(2)
                    TempDive.Profile3 = TempTuple.Profile(3)
                    TempDive.ProfileInt = 4

                Case 8209, 40977, &HE011 ' Galileo...
                    TempDive.Computer = "Galileo Terra"
                    TempTuple = SmartShared.ProfileGalileo(CType(DBRow("Profile"), Byte()), SmartShared.GetGalileoType(CType(DBRow("Log"), Byte())))
                    TempDive.Profile = TempTuple.Profile(1)
                    TempDive.Profile2 = TempTuple.Profile(2)
                    TempDive.Profile3 = TempTuple.Profile(3)
                    TempDive.ProfileInt = 4

                Case 18, 32786 ' Aladin TEC 2G
                    ' For these types, the name comes from a 32-bit value read at byte offset 56
                    ' of the Log blob. Values not listed here fall back to "Aladin", and all of
                    ' them use the same decoder.
                    Dim DevType As UInt32 = BitConverter.ToUInt32(CType(DBRow("Log"), Byte()), 56)
                    If DevType = &H3D6BBBFE Then
                        TempDive.Computer = "Aladin TEC 2G"
                    ElseIf DevType = &H3C66E33E Then
                        TempDive.Computer = "Aladin TEC"
                    ElseIf DevType = &H4400C0E Then
                        TempDive.Computer = "Aladin PRIME"
                    ElseIf DevType = &H6400E08 Then
                        TempDive.Computer = "Aladin ONE"
                    ElseIf DevType = &H861F41E Then
                        TempDive.Computer = "Aladin Marine Nationale"
                    Else
                        TempDive.Computer = "Aladin"
                    End If
                    TempTuple = SmartShared.ProfileAladinNew(CType(DBRow("Profile"), Byte()))
                    TempDive.Profile = TempTuple.Profile(1)
                    TempDive.Profile2 = TempTuple.Profile(2)
                    TempDive.ProfileInt = 4

                Case 1044498, 1044499 ' Aladin Prime
                    TempDive.Computer = "Aladin PRIME"
                    TempTuple = SmartShared.ProfileAladinNew(CType(DBRow("Profile"), Byte()))
                    TempDive.Profile = TempTuple.Profile(1)
                    TempDive.Profile2 = TempTuple.Profile(2)
                    TempDive.ProfileInt = 4

                Case 19, 32787 ' XP10/Aladin TEC 2G
                    If m_Brand = SmartShared.eBrand.Subgear Then
                        TempDive.Computer = "XP10"
                    Else
                        TempDive.Computer = "Aladin TEC 2G"
                    End If
                    TempTuple = SmartShared.ProfileAladinNew(CType(DBRow("Profile"), Byte()))
                    TempDive.Profile = TempTuple.Profile(1)
                    TempDive.Profile2 = TempTuple.Profile(2)
                    TempDive.ProfileInt = 4

                Case 20
                    TempDive.Computer = "Smart COM"
                    TempTuple = SmartShared.ProfileSmartCom(CType(DBRow("Profile"), Byte()))
                    TempDive.Profile = TempTuple.Profile(1)
                    TempDive.Profile2 = TempTuple.Profile(2)
                    TempDive.ProfileInt = 4

                Case 21
                    TempTuple = SmartShared.ProfileGalileo(CType(DBRow("Profile"), Byte()), SmartShared.GetGalileoType(CType(DBRow("Log"), Byte())))
                    ' Type 21 is named by GetComputername from Aladin2G, the chosen brand and the
                    ' type read from Log; it is decoded with ProfileGalileo.
                    TempDive.Computer = SmartShared.GetComputername(SmartShared.eSmartType.Aladin2G, m_Brand, SmartShared.GetGalileoType(CType(DBRow("Log"), Byte())))
                    TempDive.Profile = TempTuple.Profile(1)
                    TempDive.Profile2 = TempTuple.Profile(2)
                    TempDive.Profile3 = TempTuple.Profile(3)
                    TempDive.ProfileInt = 4

                Case 24, &HF018
                    TempDive.Computer = "Smart TEC"
                    TempTuple = SmartShared.ProfileSmartTecZ(CType(DBRow("Profile"), Byte()))
                    TempDive.Profile = TempTuple.Profile(1)
                    TempDive.Profile2 = TempTuple.Profile(2)
                    TempDive.Profile3 = TempTuple.Profile(3)
                    TempDive.ProfileInt = 4

                Case 28, &HF01C ' Aladin old (Uems), SmartZ, either new or old uses .Profile
                    ' Aladin old (Uems) also uses .Log
                    If IsOldAladin(CType(DBRow("Log"), Byte())) Then
                        ' Aladin (old version)
                        Dim nType As AladinShared.AladinType
                        ' The old Aladin path takes the first result from ParseProfile and only
                        ' the first profile string, with ProfileInt 20. The computer name comes
                        ' from the AladinType.
                        nType = AladinShared.GetAladinType(DBRow("DiveComputerType"), m_ModelXZ)
                        If IsNull(DBRow("Profile")) = False Then
                            TempTuple = AladinShared.ParseProfile(21, nType, CType(DBRow("Profile"), Byte()))(0)
                            TempDive.Profile = TempTuple.Profile(1)
                            TempDive.ProfileInt = 20
                        End If
                        TempDive.Computer = nType.Name
                    Else
                        If m_Brand = SmartShared.eBrand.Subgear Then
                            TempDive.Computer = "XP Air"
                        Else
                            TempDive.Computer = "Smart Z"
                        End If
                        TempTuple = SmartShared.ProfileSmartTecZ(CType(DBRow("Profile"), Byte()))
                        TempDive.Profile = TempTuple.Profile(1)
                        TempDive.Profile2 = TempTuple.Profile(2)
                        TempDive.ProfileInt = 4
                    End If

                Case 32 ' Meridian
                    TempDive.Computer = "Meridian"
                    TempTuple = SmartShared.ProfileGalileo(CType(DBRow("Profile"), Byte()), SmartShared.GetGalileoType(CType(DBRow("Log"), Byte())))
                    TempDive.Profile = TempTuple.Profile(1)
                    TempDive.Profile2 = TempTuple.Profile(2)
                    TempDive.Profile3 = TempTuple.Profile(3)
                    TempDive.ProfileInt = 4

                Case Else
                    ' Lets try to determine what computer this is, (old) aladin has an build-in id
                    If IsNull(DBRow("Profile")) = False AndAlso IsNull(DBRow("Log")) = False AndAlso IsOldAladin(CType(DBRow("Log"), Byte())) Then
                        ' Unknown types are still decoded when both blobs are present and Log
                        ' carries the old Aladin marker. Otherwise profile and computer are
                        ' cleared and ProfileInt becomes 0.
                        Dim nType As AladinShared.AladinType
                        nType = AladinShared.GetAladinType(Format.ToNumericInt(DBRow("DiveComputerType")), m_ModelXZ)
                        TempTuple = AladinShared.ParseProfile(21, nType, CType(DBRow("Profile"), Byte()))(0)
                        TempDive.Profile = TempTuple.Profile(1)
                        TempDive.ProfileInt = 20
                        TempDive.Computer = nType.Name
                    Else
                        TempDive.Profile = ""
                        TempDive.ProfileInt = 0
                        TempDive.Computer = ""
                    End If
            End Select
        End If

        ' Remove the tanks in the taklist that have no profile data
        ' It's better to ask the database if this profile is Active
        ' instead of using the list: Tuple.Containts(It)
        For x As Integer = TempDive.TankList.Count To 1 Step -1
            ' Positions are 1-based, matching the TankIDs of the builder. The loop runs backwards
            ' so that removing an entry doesn't move the ones still to be checked. For example,
            ' with three tanks and TankIDs {1, 2}, only the third is removed.
            If TempTuple.TankIDs.Contains(x) = False Then TempDive.TankList.RemoveAt(x - 1)
        Next

    End Sub

    ''' <summary>
    ''' Returns True when bytes 2 to 9, read with the system default encoding, spell "Format92".
    ''' Arrays shorter than 10 bytes keep the function's default of False.
    ''' </summary>
    Private Function IsOldAladin(ArrBytes As Byte()) As Boolean
        Dim encoding As System.Text.Encoding = System.Text.Encoding.Default

        If ArrBytes.Length >= 10 Then
            If encoding.GetString(ArrBytes, 2, 8) = "Format92" Then IsOldAladin = True Else IsOldAladin = False
        End If
    End Function

    Private Function AddDivetype(NewDivetype As String) As Integer
        Dim ID As Integer
        Dim maxsort As Long
        Dim sqlstmt As String
        Dim DivetypeRow As DataRow

        ' Rows come sorted by SortOrd, so the last row holds the highest value. An empty table
        ' starts at 0, giving the new type SortOrd 1; a highest value of 12 gives 13.
        sqlstmt = "SELECT * FROM Divetype ORDER BY SortOrd"
        LogDB.LoadData(sqlstmt, "Divetype")
        If LogDB.DBTable.Rows.Count > 0 Then
            DivetypeRow = LogDB.DBTable.Rows(LogDB.DBTable.Rows.Count - 1)
            maxsort = CLng(DivetypeRow("SortOrd"))
        Else
            maxsort = 0
        End If
        ' NewRow is taken from the table just loaded, so the new row has the Divetype columns.
        DivetypeRow = LogDB.DBTable.NewRow
        DivetypeRow("ID") = LogDB.GetNextID("Divetype")
        DivetypeRow("Typename") = NewDivetype
        DivetypeRow("SortOrd") = maxsort + 1
        DivetypeRow("UUID") = Guid.NewGuid
        DivetypeRow("Updated") = DateTime.UtcNow

        LogDB.DBTable.Rows.Add(DivetypeRow)
        ' The write happens right away, so a later activity with the same name finds this row
        ' through the First(ID) query in Import.
        LogDB.UpdateData(LogDB.DBDataSet, "Divetype", LogDB.DBDataAdapterOle)
        ID = DivetypeRow("ID")

        Return ID
    End Function

    ''' <summary>
    ''' Turns a date/time cell into minutes from its hour and minute, for example 02:30 gives 150. A
    ''' null cell gives Nothing, and seconds and the date part are ignored.
    ''' </summary>
    Private Function DateToMinutes(ByVal Value As Object) As Double?
        If IsNull(Value) Then
            DateToMinutes = Nothing
        Else
            Dim TmpDate As Date = CType(Value, Date)
            DateToMinutes = TmpDate.Hour * 60 + TmpDate.Minute
        End If

    End Function

End Class
End Namespace
