' Reads a dive computer's SQLite logbook export and turns its dives into Logbook.Dive objects for
' the main logbook. CreatePreview opens the file, works out the schema version from the tables and
' columns present, stores it in FileVersion and fills the preview list. Import relies on that
' stored version to choose its queries, so CreatePreview has to run first. For each selected row,
' Import builds the header fields, then a profile from one of three sources: per-sample rows,
' gzip-compressed JSON blobs (JsonToDataTable), or compressed device dumps decoded by the native
' Downloader parser (ParseLibDC). DoubleToDate converts numeric timestamps, and GetLastDive gives
' the end time of the newest logbook dive for surface interval estimates.
Imports System.Data.Common
Imports System.IO, System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Windows
Imports Newtonsoft.Json
Imports System.Data
Imports Alrevo.Converter
Imports Alrevo.Download

Namespace Alrevo.Import
    Public Class Shearwater
        Inherits ImportBase

        ''' <summary>
        ''' Raised once per imported dive after it is stored. ImportNr receives the dive number from
        ''' the source file, AsNr receives the number returned by AddDiveToTable (or the fresh
        ''' logbook number when no table is written), and CurCount/Count give progress against the
        ''' selection size.
        ''' </summary>
        Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        ''' <summary>
        ''' Raised by CreatePreview when the file cannot be opened or read. Import reports an open
        ''' failure through a message box instead.
        ''' </summary>
        Event ImportError(ErrorMessage As String)

        ''' <summary>
        ''' Schema variants, told apart purely by which tables and columns exist in the file. The
        ''' order matters only in that v1000 is the value 0 and therefore the default.
        ''' </summary>
        Private Enum eFileVersion
            v1000
            v2112
            v224
            Cloud
            Cloud290
        End Enum

        ''' <summary>
        ''' Written only by CreatePreview and read by Import and DoubleToDate. Until CreatePreview
        ''' runs it holds the enum default v1000, so Import would query the oldest schema and
        ''' DoubleToDate would use the day-based conversion.
        ''' </summary>
        Private FileVersion As eFileVersion

        ''' <summary>
        ''' Picks m_DefaultPath from two candidate install folders. The second folder, when present,
        ''' overrides the first.
        ''' </summary>
        Sub New()
            Dim FolderName As String

            Dim win10FolderID As New Guid("A520A1A4-1780-4FF6-BD18-167343C5AF16")

            FolderName = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\com.shearwaterresearch.divebook\Local Store"
            If Directory.Exists(FolderName) Then m_DefaultPath = FolderName

            ' The known folder is resolved from the GUID through Tools.File.GetKnownFolderPath. If
            ' it holds exactly one subdirectory, that subdirectory becomes the default path; with
            ' several, the parent is used so the user can choose, and with none the earlier choice
            ' stays.
            FolderName = Tools.File.GetKnownFolderPath(win10FolderID) & "\Shearwater Research\Shearwater"
            If Directory.Exists(FolderName) Then
                Dim dirs As String() = Directory.GetDirectories(FolderName)
                Select Case dirs.Length
                    Case 0
                        ' Nothing
                    Case 1
                        m_DefaultPath = dirs(0)
                    Case Else
                        m_DefaultPath = FolderName
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds m_PreviewList from the import file and, as a side effect, sets FileVersion for
        ''' the later Import call. Each preview entry has the form "number - short date - short
        ''' time", and entries keep the query's date order, which Import depends on when matching
        ''' selections.
        ''' </summary>
        Public Overrides Sub CreatePreview()


            Dim SQLiteDB As New DBConn
            Dim Sql As String
            Dim DataRow As DataRow
            Dim tmpDate As DateTime

            ClearPreview()

            SQLiteDB.DBType = DBConn.DBTypes.SQLiteDB
            SQLiteDB.DBFile = m_ImportFile

            ' On an open failure the method leaves before version detection, so FileVersion keeps
            ' whatever value it had before.
            If Not SQLiteDB.OpendB Then
                RaiseEvent ImportError("Error opening import database!")
                Exit Sub
            End If

            Try
                ' Check FileVersion
                If SQLiteDB.TableExists("dive_details") AndAlso Not SQLiteDB.TableExists("dive_info") Then
                    If SQLiteDB.TableExists("log_data") Then
                        FileVersion = eFileVersion.Cloud290
                        Sql = "SELECT DiveNumber AS number, DiveDate FROM dive_details ORDER BY DiveDate"
                    Else
                        FileVersion = eFileVersion.Cloud
                        Sql = "SELECT number, trim(startTimestamp) AS Divedate FROM dive_logs ORDER BY startTimestamp"
                    End If
                ElseIf SQLiteDB.ColumnExists("startTimestamp", "dive_logs") Then
                    If SQLiteDB.ColumnExists("product", "dive_logs") Then
                        FileVersion = eFileVersion.v224
                    Else
                        FileVersion = eFileVersion.v2112
                    End If
                    Sql = "SELECT number, trim(startTimestamp) AS Divedate FROM dive_logs ORDER BY startTimestamp"
                Else
                    FileVersion = eFileVersion.v1000
                    Sql = "SELECT number, trim(startDate) AS Divedate FROM dive_logs ORDER BY startDate"
                End If

                SQLiteDB.LoadData(Sql, "Logbook")
                ' Cloud290 dates are stored as date values and parsed directly. Every other
                ' version stores a number that passes through ToComma and then DoubleToDate, whose
                ' formula depends on the FileVersion just set.
                For Each DataRow In SQLiteDB.DBTable.Rows
                    If FileVersion = eFileVersion.Cloud290 Then
                        tmpDate = ToDateOrEmptyDate(DataRow.Item("DiveDate"))
                    Else
                        tmpDate = DoubleToDate(ToComma(DataRow.Item("Divedate")))
                    End If
                    m_PreviewList.Add(ToNumericInt(DataRow.Item("number")) & " - " & tmpDate.ToShortDateString & " - " & tmpDate.ToShortTimeString)
                Next
            Catch ex As Exception
                RaiseEvent ImportError("Error opening Shearwater file.")
            End Try

            SQLiteDB.CloseDB()

        End Sub

        ''' <summary>
        ''' Imports every row (m_ImportAll) or only the rows whose position is in m_PreviewListSel.
        ''' Each dive is built from the header query, an optional log_data blob, and a profile, and
        ''' is then added to m_DiveList and/or m_DiveTable. GetLastDive is read once up front; for
        ''' Cloud290 dives without a JSON header, the running end time is then carried forward from
        ''' dive to dive.
        ''' </summary>
        Public Overrides Sub Import()
            Dim Dive As Logbook.Dive
            Dim LastDive As DataRow = Nothing
            Dim LastJsonData As DataTable = Nothing
            Dim NewProfile As Logbook.ProfileBuilder = Nothing
            Dim ImportDB As New DBConn
            Dim TempDataTable As DataTable
            Dim DataRow As DataRow
            Dim RecordDataRow As DataRow
            Dim Sql As String
            Dim Counter As Integer = 0
            Dim DiveNumber As Integer
            Dim IDNumber As Integer
            Dim AsNr As Integer
            Dim AsCount As Integer
            Dim tmpDate As Date
            Dim Imperial As Boolean
            Dim ProfileInterval As Integer
            Dim ProfileData As Logbook.ProfileBuilder = New Logbook.ProfileBuilder()
            Dim Depth As Single
            Dim Temp As Single
            Dim CNS As Single
            Dim setPo2 As Single
            Dim FirstStop As Integer
            Dim gas_o2 As Single
            Dim gas_he As Single
            Dim TankID As Integer
            Dim CNSCalc As Boolean
            Dim Deco As Boolean
            Dim tmpDouble As Double
            Dim tmpInt As Integer
            Dim product As Integer
            Dim tmpStr As String
            Dim AISensorsFound As Boolean
            Dim AISensor1 As Single
            Dim AISensor2 As Single
            Dim NewTank As Logbook.Tank
            Dim tmpTimeSpan As TimeSpan
            ' Holds the end time of the most recent dive seen. It starts as the newest logbook
            ' dive and, for Cloud290 dives without a JSON header, is moved to each imported dive's
            ' end.
            Dim LastDiveDateTime As Date = GetLastDive()

            ImportDB.DBType = DBConn.DBTypes.SQLiteDB
            ImportDB.DBFile = m_ImportFile

            If Not ImportDB.OpendB Then
                MessageBox.Show("Error opening SQLite database!", "Converting...", MessageBoxButton.OK, MessageBoxImage.Hand)
                Exit Sub
            End If

            Sql = ""
            ' Each version needs its own column list and join. Columns that a version lacks
            ' (surfaceMins, product, the tank and weather fields) are tested later with
            ' Columns.Contains or with FileVersion checks, never read blindly. Cloud290 reads
            ' dive_details alone, and endCns and imperialUnits come from its JSON header instead.
            If FileVersion = eFileVersion.v2112 Then
                Sql += "SELECT dive_logs.diveId, number, location, site, maxDepth, maxTime, endCns, trim(startTimestamp) AS Divedate, imperialUnits, buddy, notes "
                Sql += "FROM dive_logs INNER JOIN dive_info ON dive_logs.diveId = dive_info.diveId "
                Sql += "ORDER BY startTimestamp"
            ElseIf FileVersion = eFileVersion.v224 Then
                Sql += "SELECT dive_logs.diveId, number, surfaceMins, location, site, maxDepth, maxTime, endCns, trim(startTimestamp) AS Divedate, imperialUnits, buddy, notes, product, decoModel "
                Sql += "FROM dive_logs INNER JOIN dive_info ON dive_logs.diveId = dive_info.diveId "
                Sql += "ORDER BY startTimestamp"
            ElseIf FileVersion = eFileVersion.Cloud Then
                Sql += "SELECT dive_logs.diveId, number, surfaceMins, location, site, maxDepth, DiveLengthTime AS maxTime, endCns, trim(startTimestamp) AS Divedate, imperialUnits, buddy, notes, product, decoModel, TankSize, Tank1PressureStart, Tank1PressureEnd, AirTemperature, Weight, Dress, Weather, Visibility, GasNotes "
                Sql += "FROM dive_logs INNER JOIN dive_details ON dive_logs.diveId = dive_details.diveId "
                Sql += "ORDER BY startTimestamp"
            ElseIf FileVersion = eFileVersion.Cloud290 Then
                Sql += "SELECT diveId, DiveNumber AS number, FileName, location, site, Depth AS maxDepth, DiveLengthTime AS maxTime, Divedate, buddy, notes, TankSize, Tank1PressureStart, Tank1PressureEnd, Tank2PressureStart, Tank2PressureEnd, Tank3PressureStart, Tank3PressureEnd, Tank4PressureStart, Tank4PressureEnd, AirTemperature, Weight, Dress, Weather, Visibility, GasNotes "
                Sql += "FROM dive_details "
                Sql += "ORDER BY DiveDate"
            Else
                Sql += "SELECT dive_logs.diveId, number, location, site, maxDepth, maxTime, endCns, trim(startDate) AS Divedate, imperialUnits, buddy, notes "
                Sql += "FROM dive_logs INNER JOIN dive_info ON dive_logs.diveId = dive_info.diveId "
                Sql += "ORDER BY startDate"
            End If

            ImportDB.LoadData(Sql, "Logbook")
            TempDataTable = ImportDB.DBTable

            AsNr = 0
            ' AsCount is only the progress total. It is the full row count or the number of
            ' selected preview entries.
            If m_ImportAll Then
                AsCount = ImportDB.DBTable.Rows.Count
            Else
                AsCount = m_PreviewListSel.Count
            End If

            For Each DataRow In TempDataTable.Rows

                ' AsNr is the row's position in this result set, compared against preview indexes.
                ' This works only while both queries return dives in the same order.
                If m_PreviewListSel.Contains(AsNr) Or m_ImportAll Then

                    Dive = New Logbook.Dive

                    ' Every dive gets the next free logbook number, one above GetLastDiveNumber,
                    ' regardless of its number in the source file. DiveNumber keeps the source
                    ' number for the progress event.
                    IDNumber = GetLastDiveNumber() + 1
                    Dive.Number = IDNumber
                    DiveNumber = ToNumericInt(DataRow("number"))

                    If FileVersion = eFileVersion.Cloud290 Then
                        ' Cloud290 keeps one log_data row per dive. Only when exactly one row is
                        ' found is its format column used to choose a decoder; otherwise all three
                        ' holders stay Nothing and the sample-table path below is used.
                        ImportDB.LoadData("SELECT * FROM log_data WHERE log_id=" & DataRow("diveId").ToString, "Cloud290")

                        ' Get log_data / Profile data
                        LastDive = Nothing
                        LastJsonData = Nothing
                        NewProfile = Nothing
                        If ImportDB.DBTable.Rows.Count = 1 Then
                            Select Case ToNormalString(ImportDB.DBTable.Rows(0).Item("format"))
                                Case "sw-clouddb" ' Plain Json
                                    ' data_bytes_1 holds a single JSON object with header values,
                                    ' taken as the only row of a one-column-per-key table.
                                    ' data_bytes_2 holds a JSON array of samples that becomes the
                                    ' profile table.
                                    LastDive = JsonToDataTable(ImportDB.DBTable.Rows(0).Item("data_bytes_1"), False).Rows(0)
                                    LastJsonData = JsonToDataTable(ImportDB.DBTable.Rows(0).Item("data_bytes_2"), True)
                                Case "sw-predator" ' Libdc compressed file
                                    ' A file name beginning with NERD selects the Nerd device
                                    ' descriptor; any other name gets the Predator descriptor.
                                    ' ParseLibDC fills Dive directly with gas mixes, salinity and
                                    ' possibly CNS.
                                    If ToNormalString(ImportDB.DBTable.Rows(0).Item("file_name")).StartsWith("NERD") Then
                                        NewProfile = ParseLibDC(ImportDB.DBTable.Rows(0).Item("data_bytes_1"), "Nerd", Dive)
                                    Else
                                        NewProfile = ParseLibDC(ImportDB.DBTable.Rows(0).Item("data_bytes_1"), "Predator", Dive)
                                    End If
                                Case "sw-pnf" ' Libdc compressed file
                                    NewProfile = ParseLibDC(ImportDB.DBTable.Rows(0).Item("data_bytes_1"), "Petrel", Dive)
                            End Select
                        End If

                        ' Either json or libdc
                        If LastDive IsNot Nothing Then
                            ' A JSON header timestamp takes precedence over the dive_details date
                            ' and is converted numerically like the older versions, while
                            ' decoded-dump dives fall back to the date column.
                            tmpDate = DoubleToDate(ToComma(LastDive.Item("startTimestamp")))
                        Else
                            tmpDate = ToDateOrEmptyDate(DataRow.Item("Divedate"))
                        End If
                    Else
                        tmpDate = DoubleToDate(ToComma(DataRow("Divedate")))
                    End If
                    Dive.Divedate = ToDateWithoutTime(tmpDate)
                    Dive.Entrytime = ToEntrytime(tmpDate)

                    Dive.Place = ToNormalString(DataRow("site"))
                    Dive.Buddy = ToNormalString(DataRow("buddy"))
                    Dive.Comments = ToNormalString(DataRow("notes"))

                    ' The order matters for Cloud290 dump dives. They have neither endCns nor a
                    ' JSON header, so the CNS value ParseLibDC set earlier is kept.
                    If DataRow.Table.Columns.Contains("endCns") Then
                        Dive.CNS = ToNumericInt(DataRow("endCns"))
                    ElseIf LastDive IsNot Nothing Then
                        Dive.CNS = ToNumericInt(LastDive("endCns"))
                    End If
                    ' Values above 420 are read as seconds and divided by 60. For example, 3000
                    ' becomes 50 minutes, while 45 stays 45.
                    tmpInt = ToNumericInt(DataRow("maxTime"))
                    If tmpInt > 420 Then ' Workaround to cope with a bug in converting import to cloud format
                        Dive.Divetime = tmpInt / 60
                    Else
                        Dive.Divetime = tmpInt
                    End If
                    If DataRow.Table.Columns.Contains("imperialUnits") Then
                        Imperial = ToBoolean(DataRow("imperialUnits"))
                    ElseIf LastDive IsNot Nothing Then
                        Imperial = ToBoolean(LastDive("imperialUnits"))
                    End If
                    ' For imperial logs, the maximum depth is converted with
                    ' Calculations.Units.ToMeter. Otherwise the value is taken as stored after
                    ' ToComma.
                    If Imperial Then
                        Dive.Depth = Calculations.Units.ToMeter(ToComma(DataRow("maxDepth")))
                    Else
                        Dive.Depth = ToComma(DataRow("maxDepth"))
                    End If

                    If FileVersion = eFileVersion.Cloud OrElse FileVersion = eFileVersion.Cloud290 Then

                        ' Start and end pressures above 300 are passed through
                        ' Calculations.Units.ToBar. Values from 1 to 300 are kept as they are, and
                        ' zero or negative values become Nothing so the profile fallback further
                        ' down can fill them.
                        tmpDouble = ToComma(DataRow("Tank1PressureStart"))
                        If tmpDouble > 300 Then
                            Dive.PresS = Calculations.Units.ToBar(tmpDouble)
                        Else
                            Dive.PresS = IIf(tmpDouble > 0, tmpDouble, Nothing)
                        End If

                        tmpDouble = ToComma(DataRow("Tank1PressureEnd"))
                        If tmpDouble > 300 Then
                            Dive.PresE = Calculations.Units.ToBar(tmpDouble)
                        Else
                            Dive.PresE = IIf(tmpDouble > 0, tmpDouble, Nothing)
                        End If

                        ' Tank size, air temperature and weight are converted to metric when
                        ' either the dive's own flag or ImperialUnits is set. Missing values stay
                        ' Nothing through ToNothingOrDouble.
                        If Imperial OrElse ImperialUnits Then
                            Dive.Tanksize = Calculations.Units.ToLiter(ToNothingOrDouble(DataRow("TankSize")))
                            Dive.Airtemp = Calculations.Units.ToCelsius(ToNothingOrDouble(DataRow("AirTemperature")))
                            Dive.Weight = Calculations.Units.ToKg(ToNothingOrDouble(DataRow("Weight")))
                        Else
                            Dive.Tanksize = ToNothingOrDouble(DataRow("TankSize"))
                            Dive.Airtemp = ToNothingOrDouble(DataRow("AirTemperature"))
                            Dive.Weight = ToNothingOrDouble(DataRow("Weight"))
                        End If
                        Dive.Divesuit = ToNormalString(DataRow("Dress"))
                        Dive.Weather = ToNormalString(DataRow("Weather"))
                        Dive.VisHor = ToNormalString(DataRow("Visibility"))
                        Dive.Gas = ToNormalString(DataRow("GasNotes"))
                    End If
                    If FileVersion = eFileVersion.v224 OrElse FileVersion = eFileVersion.Cloud OrElse FileVersion = eFileVersion.Cloud290 Then
                        If FileVersion = eFileVersion.Cloud290 Then
                            ' A JSON header supplies both the surface interval and the product
                            ' code.
                            If LastDive IsNot Nothing Then
                                ' Surfacetimes are inverted in webdb ?????
                                Dive.Surfint = ToSurfaceInterval(TimeSpan.FromMinutes(ToNumericInt(LastDive("surfaceMins"))))
                                product = ToNumericInt(LastDive("product"))
                            Else
                                ' Without a JSON header the surface interval is estimated from the
                                ' previous dive's end, and GetLastDive returns the default date
                                ' when the logbook is empty. Only a positive gap under 36 hours
                                ' counts: a previous end at 10:00 and a start at 12:30 give 2.5
                                ' hours and mark the dive repetitive.
                                If LastDiveDateTime <> Nothing Then
                                    tmpTimeSpan = tmpDate.Subtract(LastDiveDateTime)
                                    If tmpTimeSpan.Ticks > 0 AndAlso tmpTimeSpan.TotalHours < 36 Then
                                        Dive.Surfint = ToSurfaceInterval(tmpTimeSpan)
                                        Dive.Rep = True
                                    End If
                                End If
                                ' Moves the reference to this dive's end (start plus Divetime
                                ' minutes), so the next dive in the same file is measured from
                                ' here and not from the logbook.
                                LastDiveDateTime = tmpDate.AddMinutes(Dive.Divetime)
                                ' -1 matches no product case and forces the file name lookup
                                ' below.
                                product = -1
                            End If
                        ElseIf FileVersion = eFileVersion.v224 OrElse FileVersion = eFileVersion.Cloud Then
                            Dive.Surfint = ToSurfaceInterval(TimeSpan.FromMinutes(ToNumericInt(DataRow("surfaceMins"))))
                            product = ToNumericInt(DataRow("product"))
                        End If
                        ' The product code picks the computer label. For code 2, decoModel 0, 1
                        ' and 2 pick variant labels and any other value gives the plain model
                        ' name.
                        Select Case product
                            Case 2 ' Predator
                                Select Case ToNumericInt(DataRow("decoModel"))
                                    Case 0 ' GF
                                        Dive.Computer = "Shearwater Predator GF"
                                    Case 1 ' vpm-b
                                        Dive.Computer = "Shearwater Predator VPM-B"
                                    Case 2 ' Engineering
                                        Dive.Computer = "Shearwater Predator VPM-B GFS"
                                    Case Else
                                        Dive.Computer = "Shearwater Predator"
                                End Select
                            Case 3 ' Petrel
                                Dive.Computer = "Shearwater Petrel"
                            Case 4 ' Nerd
                                Dive.Computer = "Shearwater Nerd"
                            Case 5 ' Perdix
                                Dive.Computer = "Shearwater Perdix"
                            Case 6 ' Perdix AI
                                Dive.Computer = "Shearwater Perdix AI"
                            Case 7 ' Nerd 2
                                Dive.Computer = "Shearwater Nerd 2"
                            Case 8 ' Teric
                                Dive.Computer = "Shearwater Teric"
                            Case 9 ' Peregrine
                                Dive.Computer = "Shearwater Peregrine"
                            Case Else
                                If FileVersion = eFileVersion.Cloud290 Then
                                    ' The label is taken from the text before the first "[" in
                                    ' FileName. For example, "ABC[12]" gives "ABC", and the
                                    ' truncated PEREGRIN is spelled out in full.
                                    tmpStr = ToNormalString(DataRow("FileName"))
                                    If tmpStr.Contains("[") Then
                                        tmpStr = tmpStr.Substring(0, tmpStr.IndexOf("["))
                                        If tmpStr = "PEREGRIN" Then tmpStr = "Peregrine"
                                        Dive.Computer = "Shearwater " & tmpStr
                                    Else
                                        Dive.Computer = "Shearwater"
                                    End If
                                Else
                                    Dive.Computer = "Shearwater"
                                End If
                        End Select
                    Else
                        ' v1000 and v2112 files carry no product column, so they all get one fixed
                        ' label.
                        Dive.Computer = "Shearwater Pursuit"
                    End If

                    AssignLocation(Dive, ToNormalString(DataRow("location")))

                    ProfileData.Clear()
                    ' The sample rate is stored in milliseconds and becomes whole seconds, so
                    ' 10000 gives 10. A missing column, a missing row (scalar default -1) or a
                    ' zero value falls back to 10 seconds.
                    If ImportDB.ColumnExists("sampleRateMs", "dive_logs") Then
                        If FileVersion = eFileVersion.Cloud290 AndAlso LastDive IsNot Nothing Then
                            ProfileInterval = ToNumericInt(LastDive("sampleRateMs"))
                        Else
                            ProfileInterval = ToNumericInt(ImportDB.SQLScalar("SELECT sampleRateMs FROM dive_logs WHERE diveId=" & DataRow("diveId").ToString, -1))
                        End If
                        If ProfileInterval > 0 Then
                            ProfileData.Interval = CInt(ProfileInterval / 1000)
                        Else
                            ProfileData.Interval = 10
                        End If
                    Else
                        ProfileData.Interval = 10
                    End If

                    ' Deco and the CNS, set point and air-integration values are reset for each
                    ' dive. Within a dive they persist from record to record, so a sample without
                    ' a valid reading repeats the previous one.
                    Deco = False
                    CNS = 0
                    setPo2 = 0
                    AISensor1 = 0
                    AISensor2 = 0
                    ' Both flags are read from the dive_log_records schema even when the JSON
                    ' sample table is used, so the JSON path is assumed to carry the same column
                    ' names.
                    CNSCalc = ImportDB.ColumnExists("CNSPercent", "dive_log_records")
                    AISensorsFound = ImportDB.ColumnExists("aiSensor0_PressurePSI", "dive_log_records")

                    If FileVersion = eFileVersion.Cloud290 AndAlso LastJsonData IsNot Nothing Then
                        ' Replacing ImportDB.DBTable makes the loop below iterate the JSON samples
                        ' instead of a query result.
                        ImportDB.DBTable = LastJsonData
                    Else
                        ' Samples are linked to the dive through obtaVanId and sorted by
                        ' currentTime so the profile is built in time order.
                        Sql = "SELECT * FROM dive_log_records WHERE obtaVanId = " & DataRow("diveId").ToString & " ORDER BY currentTime"
                        ImportDB.LoadData(Sql, "Profile")
                    End If

                    For Each RecordDataRow In ImportDB.DBTable.Rows
                        ' The imperial flag converts depth, temperature and first-stop depth per
                        ' sample. FirstStop is an Integer, so the converted stop depth is rounded
                        ' to whole metres.
                        If Imperial Then
                            Depth = Calculations.Units.ToMeter(ToNumericSng(RecordDataRow.Item("currentDepth")))
                            Temp = Calculations.Units.ToCelsius(ToNumericSng(RecordDataRow.Item("waterTemp")))
                            FirstStop = Calculations.Units.ToMeter(ToNumericInt(RecordDataRow.Item("firstStopDepth")))
                        Else
                            Depth = ToNumericSng(RecordDataRow.Item("currentDepth"))
                            Temp = ToNumericSng(RecordDataRow.Item("waterTemp"))
                            FirstStop = ToNumericInt(RecordDataRow.Item("firstStopDepth"))
                        End If
                        ' Workaround for webdb
                        If FileVersion = eFileVersion.Cloud OrElse FileVersion = eFileVersion.Cloud290 Then
                            gas_o2 = ToNumericSng(RecordDataRow.Item("fractionO2"))
                            gas_he = ToNumericSng(RecordDataRow.Item("fractionHe"))
                        Else
                            ' Older versions store gas fractions as 0 to 1, while cloud data is
                            ' used as stored. For example, 0.32 becomes 32 here, so GetTankID gets
                            ' the same scale either way.
                            gas_o2 = ToNumericSng(RecordDataRow.Item("fractionO2")) * 100
                            gas_he = ToNumericSng(RecordDataRow.Item("fractionHe")) * 100
                        End If

                        If AISensorsFound Then
                            If FileVersion = eFileVersion.Cloud OrElse FileVersion = eFileVersion.Cloud290 Then
                                tmpInt = ToNumericInt(RecordDataRow.Item("aiSensor0_PressurePSI"))
                                ' Raw readings of 4092 and above are skipped, so the sensor keeps
                                ' its last accepted pressure. Non-cloud files double the raw value
                                ' before ToBar, while cloud files convert it directly.
                                If tmpInt < 4092 Then
                                    AISensor1 = Calculations.Units.ToBar(tmpInt)
                                End If
                                tmpInt = ToNumericInt(RecordDataRow.Item("aiSensor1_PressurePSI"))
                                If tmpInt < 4092 Then
                                    AISensor2 = Calculations.Units.ToBar(tmpInt)
                                End If
                            Else
                                tmpInt = ToNumericInt(RecordDataRow.Item("aiSensor0_PressurePSI"))
                                If tmpInt < 4092 Then
                                    AISensor1 = Calculations.Units.ToBar(tmpInt * 2)
                                End If
                                tmpInt = ToNumericInt(RecordDataRow.Item("aiSensor1_PressurePSI"))
                                If tmpInt < 4092 Then
                                    AISensor2 = Calculations.Units.ToBar(tmpInt * 2)
                                End If
                            End If
                        End If
                        ' Fix for gasmixes not correct, so try to use O2 used at least
                        If gas_o2 > 0 OrElse FileVersion = eFileVersion.Cloud OrElse FileVersion = eFileVersion.Cloud290 Then

                            ' Strip first record without depth, added by Win 10 app after decent
                            ' If it occurs more than once that is a discontinuees dive, and a reset is done which is not oke. Import does not support it yet.
                            If ToNumericInt(RecordDataRow.Item("currentTime")) > 0 AndAlso ProfileData.GetDiveTime <= Dive.Divetime Then

                                ' The circuit setting is passed to GetTankID as a boolean compared
                                ' against "0". The returned ID links the sample to one of the
                                ' dive's gases, which may add a tank to the dive.
                                TankID = GetTankID(Dive, gas_o2, gas_he, ToBoolean(CStr(RecordDataRow.Item("currentCircuitSetting")), "0"))

                                ProfileData.Append1(Depth, FirstStop > 0, False, False, False, False)
                                ' Temperature, first sensor pressure and tank ID are appended only
                                ' for samples with a positive temperature. The other channels get
                                ' a value for every accepted sample.
                                If Temp > 0 Then
                                    ProfileData.Append2(Temp, AISensor1, TankID, 0)
                                End If
                                ProfileData.Append3(AISensor2, 0, 0, 0)
                                If CNSCalc Then
                                    CNS = ToNumericSng(RecordDataRow.Item("CNSPercent"))
                                    ' The stored set point is divided by 100, so 130 becomes 1.3.
                                    setPo2 = ToNumericSng(RecordDataRow.Item("currentPPO2SetPoint")) / 100
                                End If
                                ProfileData.Append4(ToNumericInt(RecordDataRow.Item("currentNdl")), ToNumericInt(RecordDataRow.Item("firstStopTime")), FirstStop)
                                ProfileData.Append5(ToNumericSng(RecordDataRow.Item("averagePPO2")), 0, 0, 0, CNS, setPo2)

                            End If
                        End If
                        ' Deco is set by any record with a first stop, including records that were
                        ' not appended to the profile.
                        If FirstStop > 0 Then Deco = True
                    Next

                    ' The clean-up runs in this order before CalcValues, so the derived values
                    ' read below (DiveTime, MinTemp, the pressure extremes) reflect the corrected
                    ' profile.
                    ProfileData.FixZeroValuesAtStart()
                    ProfileData.EnsureZeroDepthEnd()
                    ProfileData.CalcValues()

                    ' Libdc parsing
                    If NewProfile IsNot Nothing Then
                        ' A profile from a decoded dump replaces the sample-built one entirely,
                        ' together with its own deco flag.
                        ProfileData = NewProfile
                        Deco = NewProfile.DecoDive
                    End If

                    ' A profile of 7 or less in DiveTime makes Divetime get divided by 60. For
                    ' example, 2400 becomes 40.
                    If ProfileData.DiveTime <= 7 Then Dive.Divetime = Dive.Divetime / 60
                    Dive.Watertemp = ProfileData.MinTemp

                    Dive.Deco = Deco

                    ' Header pressures that are empty or zero are filled from the first sensor's
                    ' highest and lowest profile pressures, rounded to one decimal.
                    If Dive.PresS Is Nothing OrElse Dive.PresS = 0 Then
                        If ProfileData.MaxPress1 > 0 Then
                            Dive.PresS = Math.Round(ProfileData.MaxPress1, 1)
                        End If
                    End If
                    If Dive.PresE Is Nothing OrElse Dive.PresE = 0 Then
                        If ProfileData.MinPress1 > 0 Then
                            Dive.PresE = Math.Round(ProfileData.MinPress1, 1)
                        End If
                    End If

                    ' Second sensor pressures go to the first extra tank. If the dive has none, a
                    ' new tank with ID 1 is created and given the dive's main O2 and He.
                    If ProfileData.MaxPress2 > 0 Then
                        If Dive.TankList.Count > 0 Then
                            Dive.TankList(0).PresS = Math.Round(ProfileData.MaxPress2, 1)
                            Dive.TankList(0).PresE = Math.Round(ProfileData.MinPress2, 1)
                        Else
                            NewTank = New Logbook.Tank(1)
                            NewTank.PresS = Math.Round(ProfileData.MaxPress2, 1)
                            NewTank.PresE = Math.Round(ProfileData.MinPress2, 1)
                            NewTank.O2 = Dive.O2
                            NewTank.He = Dive.He
                            Dive.TankList.Add(NewTank)
                        End If
                    End If

                    Dive.ProfileInt = ProfileData.Interval
                    ' The builder's indexer returns one profile channel per number. Channel 3 is
                    ' stored only when it holds data, so dives without a second sensor or extra
                    ' channels keep Profile3 unset.
                    Dive.Profile = ProfileData(1)
                    Dive.Profile2 = ProfileData(2)
                    Dive.Profile4 = ProfileData(4)
                    Dive.Profile5 = ProfileData(5)

                    If Not ProfileData.IsEmptyProfile(3) Then
                        Dive.Profile3 = ProfileData(3)
                    End If

                    ' Add data to list
                    If m_AddToList Then m_DiveList.Add(Dive)

                    ' Add data to table
                    If m_AddToTable Then
                        ' Pending UpdateIDs are used one per dive, in order, to overwrite existing
                        ' entries. When they run out, further dives are added as new rows.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            IDNumber = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            IDNumber = AddDiveToTable(Dive, m_DiveTable)
                        End If

                    End If

                    Counter += 1 : RaiseEvent ImportProgress(DiveNumber, IDNumber, Counter, AsCount)

                End If
                ' Counts every row, selected or not, so it stays aligned with preview positions.
                AsNr += 1
            Next


            ImportDB.CloseDB()

        End Sub

        ''' <summary>
        ''' Converts a stored numeric timestamp. Newer versions hold seconds since 1970-01-01, for
        ''' example 86400 becomes 1970-01-02 00:00. v1000 holds a day count offset by BASE_DOUBLE,
        ''' with an hour removed when the result falls in daylight saving time.
        ''' </summary>
        Private Function DoubleToDate(Value As Double) As Date
            Dim BASE_DATETIME As New DateTime(1970, 1, 1)
            Const BASE_DOUBLE As Double = 2440587.54166667
            Dim tmpDate As Date

            If FileVersion = eFileVersion.v2112 OrElse FileVersion = eFileVersion.v224 OrElse FileVersion = eFileVersion.Cloud OrElse FileVersion = eFileVersion.Cloud290 Then
                tmpDate = BASE_DATETIME.AddSeconds(Value)
            Else
                tmpDate = BASE_DATETIME.AddDays(Value - BASE_DOUBLE)
                ' For Daylight saving ?? But not in old versions ????
                If tmpDate.IsDaylightSavingTime Then
                    tmpDate = tmpDate.AddHours(-1)
                End If
            End If

            Return tmpDate

        End Function

        ''' <summary>
        ''' Skips the blob's first 4 bytes, gunzips the rest and reads it as JSON text. With
        ''' IsProfile, each array element becomes one row; otherwise the single object becomes a
        ''' one-row table with one column per key.
        ''' </summary>
        Private Function JsonToDataTable(BlobData As Byte(), IsProfile As Boolean) As DataTable
            Dim JsonString As String
            Dim JsonRecords As List(Of Object)
            Dim JsonObject As Linq.JObject
            Dim JsonArray As Linq.JArray
            Dim Table As DataTable
            Table = New DataTable()
            JsonRecords = New List(Of Object)

            Using MemoryStream As New MemoryStream(BlobData)
                MemoryStream.Position = 4
                ' GZipStream Begin
                Using DestStream As New MemoryStream()
                    Using stream As New GZipStream(MemoryStream, CompressionMode.Decompress)
                        stream.CopyTo(DestStream)
                    End Using
                    DestStream.Position = 0
                    ' Gzipstream End
                    Using SR As New StreamReader(DestStream)
                        JsonString = SR.ReadToEnd
                    End Using
                End Using
            End Using
            If IsProfile Then
                JsonArray = JsonConvert.DeserializeObject(Of Linq.JArray)(JsonString)
                For RecordCounter As Integer = 0 To JsonArray.Count - 1
                    JsonObject = JsonArray(RecordCounter)
                    JsonRecords.Clear()
                    For Each kvp As KeyValuePair(Of String, Linq.JToken) In JsonObject
                        ' Columns come from the first element's keys only. Later elements are
                        ' added by value position, so they must list their keys in the same order
                        ' and in no greater number.
                        If RecordCounter = 0 Then
                            Table.Columns.Add(kvp.Key)
                        End If
                        JsonRecords.Add(kvp.Value)
                    Next
                    Table.Rows.Add(JsonRecords.ToArray)
                Next
            Else
                JsonObject = JsonConvert.DeserializeObject(Of Linq.JObject)(JsonString)
                For Each kvp As KeyValuePair(Of String, Linq.JToken) In JsonObject
                    Table.Columns.Add(kvp.Key)
                    JsonRecords.Add(kvp.Value)
                Next
                Table.Rows.Add(JsonRecords.ToArray)
            End If

            Return Table
        End Function

        ''' <summary>
        ''' Decodes a gzip-compressed device dump with the native Downloader parser and returns its
        ''' profile. ByRef TempDive receives salinity, gas mixes and, when empty, CNS. The byte
        ''' array stays pinned from creating the parser until CloseParser, and only then is the
        ''' handle freed.
        ''' </summary>
        Private Function ParseLibDC(BlobData As Byte(), DeviceName As String, ByRef TempDive As Logbook.Dive) As Logbook.ProfileBuilder

            Dim Parser As New Downloader.Parser
            Dim GasMixes As Integer
            Dim ByteArray As Byte()
            Dim ParserHandle As IntPtr
            Dim dctx As IntPtr
            Dim desc As IntPtr
            Dim MemPtr As GCHandle
            Dim NewProfile As Logbook.ProfileBuilder
            Dim TempTank As Logbook.Tank

            ' Uses the same 4-byte skip and gzip layout as JsonToDataTable, but keeps the raw
            ' bytes for the native parser.
            Using MemoryStream As New MemoryStream(BlobData)
                MemoryStream.Position = 4
                ' GZipStream Begin
                Using DestStream As New MemoryStream()
                    Using stream As New GZipStream(MemoryStream, CompressionMode.Decompress)
                        stream.CopyTo(DestStream)
                    End Using
                    DestStream.Position = 0
                    ' Gzipstream End
                    ByteArray = DestStream.ToArray
                End Using
            End Using

            MemPtr = GCHandle.Alloc(ByteArray, GCHandleType.Pinned)
            dctx = Downloader.Parser.GetNewContext()
            desc = Downloader.Descriptor.GetDescriptor("Shearwater", DeviceName)

            Parser.CreateParser(ParserHandle, dctx, desc, MemPtr.AddrOfPinnedObject(), CUInt(ByteArray.Length))

            NewProfile = Parser.GetProfile(TempDive)
            TempDive.Water = CInt(Parser.GetHeaderValue(Downloader.dc_field_type_t.DC_FIELD_SALINITY))
            GasMixes = CInt(Parser.GetHeaderValue(Downloader.dc_field_type_t.DC_FIELD_GASMIX_COUNT))
            If GasMixes > 0 Then
                For GasMix As Integer = 0 To GasMixes - 1
                    ' AndAlso binds tighter than OrElse, so a mix is taken either when its mapped
                    ' tank ID occurs in the profile or when the profile mapped no tanks at all.
                    If NewProfile.TankIDsDict.ContainsKey(GasMix) AndAlso NewProfile.TankIDs.Contains(NewProfile.TankIDsDict(GasMix)) OrElse NewProfile.TankIDsDict.Count = 0 Then
                        TempTank = Parser.GetHeaderValue(Downloader.dc_field_type_t.DC_FIELD_GASMIX, CUInt(GasMix))
                        ' Tank ID 0 is taken as the dive's main gas and written to the dive's own
                        ' O2 and He. Any other ID becomes an extra tank.
                        If TempTank.ID = 0 Then
                            TempDive.O2 = TempTank.O2
                            TempDive.He = TempTank.He
                        Else
                            TempDive.TankList.Add(TempTank)
                        End If
                    End If
                Next
            End If
            ' Sometimes cns is undefined in file, calculated is better
            If TempDive.CNS = "" AndAlso NewProfile.MaxCNS > 0 Then
                TempDive.CNS = NewProfile.MaxCNS
            End If

            Parser.CloseParser()
            MemPtr.Free()

            Return NewProfile

        End Function

        ''' <summary>
        ''' Returns the end time of the dive with the highest logbook number (the latest entry time
        ''' breaks ties): its date and entry time plus Divetime minutes. For example, entry 09:30
        ''' with 45 minutes gives 10:15. If date and time cannot be combined, the date alone is
        ''' used. An empty logbook yields the default Date, which Import tests against Nothing.
        ''' </summary>
        Private Function GetLastDive() As DateTime
            ' Sort by time to get last
            Common.LogDB.LoadData("SELECT Divedate, Entrytime, Divetime FROM Logbook ORDER BY Number DESC, Entrytime DESC", "Logbook")
            If Common.LogDB.DBTable.Rows.Count > 0 Then
                Dim tmpStartDateTime As DateTime
                Try
                    tmpStartDateTime = Format.CombineDateTime(Common.LogDB.DBTable.Rows(0).Item("Divedate"), Common.LogDB.DBTable.Rows(0).Item("Entrytime"))
                Catch
                    tmpStartDateTime = Format.ToDateOrNow(Common.LogDB.DBTable.Rows(0).Item("Divedate"))
                End Try
                Return tmpStartDateTime.AddMinutes(Format.ToNumericDbl(Common.LogDB.DBTable.Rows(0).Item("Divetime")))
            End If

        End Function

    End Class
End Namespace
