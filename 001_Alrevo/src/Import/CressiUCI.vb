' Imports dives from an SQLite database that keeps scuba, gauge and free dives in separate table
' pairs named by a prefix plus "dive" and "profilepoint". CreatePreview(LogbookID) stores the
' chosen logbook in m_LogbookID, which Import then reads, so the preview must run first; without
' it, m_LogbookID stays 0, the scuba logbook. Both methods read the dive table ordered by
' ProgressiveNumber, so preview selection indices match row positions in Import. Import first
' loads the weather, visibility and current lookup tables. For each selected row it then fills a
' Dive, adds gas data for scuba only, looks up the site, builds the profile and stores the result.
Imports System.IO
Imports Alrevo.Converter
Imports Alrevo.Logbook
Imports Alrevo.Constants
Imports Alrevo.Import
Imports Alrevo.Tools
Imports System.Data.OleDb

Namespace Alrevo.Import
    Public Class CressiUCI
        Inherits ImportBase

        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        ''' <summary>
        ''' Raised in place of an exception when the database cannot be opened or the preview query
        ''' fails.
        ''' </summary>
        Public Event ImportError(ErrorMessage As String)

        ''' <summary>
        ''' Maps an eDiveType value to the table-name prefix; "dive" or "profilepoint" is appended
        ''' to form each query's table.
        ''' </summary>
        Dim TableDict As New Dictionary(Of Integer, String)
        Dim m_LogbookID As Integer

        ''' <summary>
        ''' These values also serve as the logbook IDs given to ImportLogbook and as the keys of
        ''' TableDict.
        ''' </summary>
        Private Enum eDiveType
            Scuba = 0
            Gauge = 1
            Free = 2
        End Enum

        Public Sub New()
            MyBase.New()
            m_DefaultPath = Tools.File.GetKnownFolderPath(New Guid("A520A1A4-1780-4FF6-BD18-167343C5AF16")) & "\CRESSI\Underwater Computer Interface - CRESSI\"
            TableDict.Add(eDiveType.Scuba, "scuba")
            TableDict.Add(eDiveType.Gauge, "gauge")
            TableDict.Add(eDiveType.Free, "free")

            ' Each logbook entry carries its eDiveType value as its ID, which callers pass back to
            ' CreatePreview(LogbookID).
            m_LogbookList.Add(New ImportLogbook("Scuba Dives", eDiveType.Scuba))
            m_LogbookList.Add(New ImportLogbook("Gauge Dives", eDiveType.Gauge))
            m_LogbookList.Add(New ImportLogbook("Free Dives", eDiveType.Free))
        End Sub

        ' <summary>
        ' Creates a preview of all dives in the scuba logbook
        ' </summary>
        Public Overrides Sub CreatePreview()
            CreatePreview(eDiveType.Scuba)
        End Sub


        ' <summary>
        ' Creates a preview of all dives in the given logbook
        ' </summary>
        ' <param name="LogbookID"></param>
        Public Overloads Sub CreatePreview(LogbookID As Integer)
            Dim DB As New DBConn
            Dim previewRow As DataRow
            Dim dt As DateTime


            ClearPreview(False)

            ' This is set before the database is opened, so even a failed preview changes the
            ' logbook that Import will read.
            m_LogbookID = LogbookID
            DB.DBType = DBConn.DBTypes.SQLiteDB
            DB.DBFile = m_ImportFile
            If Not DB.OpenDB() Then
                RaiseEvent ImportError("Error opening Cressi UCI database!")
                Exit Sub
            End If
            Try
                ' An ID outside 0–2 makes TableDict throw, which the Catch below reports as
                ' ImportError. The ORDER BY must stay the same as in Import.
                DB.LoadData("SELECT ProgressiveNumber, DiveStart FROM " & TableDict(LogbookID) & "dive ORDER BY ProgressiveNumber", "Logbook")

                For Each previewRow In DB.DBTable.Rows
                    ' A missing or unparseable start time shows as the current date and time.
                    If Not Date.TryParse(Format.ToNormalString(previewRow("DiveStart")), dt) Then dt = Date.Now
                    m_PreviewList.Add(previewRow("ProgressiveNumber") & " - " & dt.ToShortDateString & " - " & dt.ToShortTimeString)
                Next
            Catch ex As Exception
                RaiseEvent ImportError("Error reading Cressi UCI database!")
            End Try
            ' This runs after the Try block, so the database closes on both success and failure.
            DB.CloseDB()
        End Sub

        Public Overrides Sub Import()
            Dim DB As New DBConn
            Dim profilepoint As DataRow
            Dim myrecord As DataRow
            Dim mytable As DataTable
            Dim siterow As DataRow
            Dim AsNumber As Integer
            Dim DiveNumber As Integer
            Dim profiledt As DateTime

            Dim counter As Integer
            Dim count As Integer
            Dim CurCount As Integer

            Dim dive As Dive
            Dim pb As New ProfileBuilder()

            Dim WeatherName As New Dictionary(Of Integer, String)
            Dim VisibilityName As New Dictionary(Of Integer, String)
            Dim CurrentName As New Dictionary(Of Integer, String)

            Dim Weather As Integer
            Dim Visibility As Integer
            Dim Current As Integer

            Dim ColLng As String

            Dim MxStr() As String

            Dim Depth As Single
            Dim Temp As Single
            Dim profGas As Integer

            Dim TankList As New List(Of Tank)

            DB.DBType = DBConn.DBTypes.SQLiteDB
            DB.DBFile = m_ImportFile
            If Not DB.OpenDB() Then
                RaiseEvent ImportError("Error opening Cressi UCI database!")
                Exit Sub
            End If
            Try

            ' The UI language's column is used if weathercondition has one, otherwise English; the
            ' visibility and current tables are assumed to use the same column name.
            If DB.ColumnExists(Common.lngDLL.SelectedLanguage.ToString, "weathercondition") Then
                ColLng = Common.lngDLL.SelectedLanguage.ToString
            Else : ColLng = "English"
            End If

            ' Load weather, visibility and current
            DB.LoadData("SELECT * FROM weathercondition ORDER BY ID", "Weather")
            For Each row As DataRow In DB.DBTable.Rows
                ' Add throws on a duplicate ID.
                WeatherName.Add(CInt(row("ID")), Format.ToNormalString(row(ColLng)))
            Next
            DB.LoadData("SELECT * FROM visibilitycondition ORDER BY ID", "Visibility")
            For Each row As DataRow In DB.DBTable.Rows
                VisibilityName.Add(CInt(row("ID")), Format.ToNormalString(row(ColLng)))
            Next
            DB.LoadData("SELECT * FROM currentcondition ORDER BY ID", "Current")
            For Each row As DataRow In DB.DBTable.Rows
                CurrentName.Add(CInt(row("ID")), Format.ToNormalString(row(ColLng)))
            Next

            DB.LoadData("SELECT * FROM " & TableDict(m_LogbookID) & "dive ORDER BY ProgressiveNumber", "Logbook")
            mytable = DB.DBTable
            ' AsNumber tracks the row position and is compared with the preview selection indices.
            AsNumber = 0

            CurCount = 0
            If m_ImportAll Then
                count = DB.DBTable.Rows.Count
            Else : count = m_PreviewListSel.Count
            End If

            For Each myrecord In mytable.Rows
                If m_PreviewListSel.Contains(AsNumber) Or m_ImportAll Then
                    dive = New Dive()

                    'add dive
                    DiveNumber = GetLastDiveNumber() + 1
                    dive.Number = DiveNumber
                    ' ProgressiveNumber is only reported through ImportProgress; the logbook
                    ' number comes from GetLastDiveNumber.
                    counter = myrecord("ProgressiveNumber")

                    If Not Date.TryParse(Format.ToNormalString(myrecord("DiveStart")), profiledt) Then profiledt = Date.Now
                    dive.Divedate = Format.ToDateWithoutTime(profiledt)
                    dive.Entrytime = Format.ToEntrytime(profiledt)
                    dive.Computer = "Cressi"

                    ' The stored value is in .NET ticks of 100 ns, so 18,000,000,000 ticks gives
                    ' 30 minutes.
                    dive.Divetime = TimeSpan.FromTicks(Format.ToNumericLng(myrecord("DiveLenghtTicks"))).TotalMinutes
                    dive.Airtemp = Format.ToNumericDbl(myrecord("AirTemperature"))

                    dive.Comments = Format.ToNormalString(myrecord("Note"))
                    Weather = Format.ToNumericInt(myrecord("Weather"))
                    Current = Format.ToNumericInt(myrecord("Current"))
                    Visibility = Format.ToNumericInt(myrecord("Visibility"))

                    ' A code missing from the loaded lookup tables throws KeyNotFoundException;
                    ' since the Try has no Catch, the whole import stops.
                    dive.Weather = WeatherName(Weather)
                    dive.UWCurrent = CurrentName(Current)
                    dive.VisHor = VisibilityName(Visibility)

                    'Gas stuff
                    If m_LogbookID = eDiveType.Scuba Then

                        ' TankList is reset per dive and stays empty for gauge and free dives, so
                        ' no tanks are attached to them.
                        TankList.Clear()
                        dive.CNS = CStr(Format.ToNumericInt(myrecord("CNSStart")))
                        dive.Surfint = Format.ToSurfaceInterval(TimeSpan.FromTicks(Format.ToNumericLng(myrecord("SurfaceTimeTicks"))))

                        ' There are three semicolon-separated values: the dive's O2, then mix 1
                        ' and mix 2. A zero mix 1 still gets a Nothing placeholder so mix 2 stays
                        ' at index 1. For example, "21;0;50" gives O2 21 and the list [Nothing,
                        ' tank 2 at 50].
                        MxStr = Format.ToNormalString(myrecord("MixPercOssigenoSerialize")).Split(";")
                        dive.O2 = CDbl(MxStr(0))
                        If MxStr(1) <> "0" Then TankList.Add(New Tank(1, "", CSng(MxStr(1)))) Else TankList.Add(Nothing)
                        If MxStr(2) <> "0" Then TankList.Add(New Tank(2, "", CSng(MxStr(2))))

                        MxStr = Format.ToNormalString(myrecord("MixPPO2MaxSerialize")).Split(";")
                        dive.MaxPPO2 = Format.ToComma(MxStr(0))
                        ' The Count and Nothing checks skip PPO2 values for mixes that produced no
                        ' tank.
                        If MxStr(1) <> "0" AndAlso TankList.Count > 0 AndAlso TankList(0) IsNot Nothing Then TankList(0).MaxPPO2 = Format.ToComma(MxStr(1))
                        If MxStr(2) <> "0" AndAlso TankList.Count > 1 Then TankList(1).MaxPPO2 = Format.ToComma(MxStr(2))
                    End If

                    'add location
                    DB.LoadData("SELECT * FROM siti WHERE ID = " & Format.ToNumericLng(myrecord("ID_Sito")).ToString, "Place")
                    If DB.DBTable.Rows.Count = 1 Then
                        siterow = DB.DBTable.Rows(0)
                        dive.Place = Format.ToNormalString(siterow("nome_sito"))
                        ParseLatLon(dive, Format.ToComma(Format.ToNormalString(siterow("latitudine"))), Format.ToComma(Format.ToNormalString(siterow("longitudine"))), True)
                    End If

                    'add profile
                    pb.Clear()
                    'always 5 seconds?
                    If m_LogbookID = eDiveType.Free Then
                        ' The interval is fixed per logbook rather than read from the database.
                        pb.Interval = 2
                    Else : pb.Interval = 5
                    End If

                    ' Samples are filtered by the "ID_<prefix>Dive" column and ordered by
                    ' Sequence, so they are appended in time order.
                    DB.LoadData("SELECT * FROM " & TableDict(m_LogbookID) & "profilepoint WHERE ID_" & TableDict(m_LogbookID) & "Dive = " & Format.ToNumericLng(myrecord("ID")).ToString & " ORDER BY Sequence", "Profile")
                    For Each profilepoint In DB.DBTable.Rows
                        Depth = CSng(profilepoint("Depth"))
                        Temp = CSng(profilepoint("Temperature"))
                        ' Only scuba rows carry GasInUse; for the other logbooks profGas stays at
                        ' its initial 0.
                        If m_LogbookID = eDiveType.Scuba Then profGas = CInt(profilepoint("GasInUse"))
                        pb.Append1(Depth)
                        pb.Append2(Temp, 0, profGas, 0)
                    Next
                    ' The profile is completed and calculated before MaxDepth and MinTemp are read
                    ' below.
                    pb.FixZeroValuesAtStart()
                    pb.EnsureZeroDepthEnd()
                    pb.CalcValues()

                    ' Unlike the text import, depth and water temperature always come from the
                    ' profile here.
                    dive.Depth = pb.MaxDepth()
                    dive.Watertemp = pb.MinTemp()

                    dive.ProfileInt = pb.Interval
                    dive.Profile = pb(1)
                    dive.Profile2 = pb(2)

                    ' A tank is attached only if the profile shows its gas ID in use: ID 1 maps to
                    ' TankList(0) and ID 2 to TankList(1).
                    If pb.TankIDs.Contains(1) AndAlso TankList.Count > 0 AndAlso TankList(0) IsNot Nothing Then dive.TankList.Add(TankList(0))
                    If pb.TankIDs.Contains(2) AndAlso TankList.Count > 1 Then dive.TankList.Add(TankList(1))

                    If m_AddToList = True Then
                        m_DiveList.Add(dive)
                    End If
                    If m_AddToTable = True Then
                        If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then
                            DiveNumber = AddDiveToTable(dive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else : DiveNumber = AddDiveToTable(dive, m_DiveTable)
                        End If
                    End If

                    CurCount += 1
                    ' DiveNumber now holds AddDiveToTable's result when the dive went to the
                    ' table.
                    RaiseEvent ImportProgress(counter, DiveNumber, CurCount, count)
                End If

                ' The increment runs for every row, selected or not, so AsNumber stays equal to
                ' the row position.
                AsNumber += 1
            Next

            Finally
                ' The database is closed even when an exception escapes; that exception still
                ' reaches the caller rather than ImportError.
                DB.CloseDB()
            End Try
        End Sub

    End Class

End Namespace
