' Imports a LogTrak database into the logbook by replaying its exported SQL script into a local
' SQLite file. CreatePreview must run first: it rebuilds that file and lists one date and time per
' dive, ordered by IMMERSION. Import then reopens the same file and reads t_dive in the same
' order, so each row's index matches the preview positions held in m_PreviewListSel. For each
' chosen dive it gathers site, location, equipment and bottle rows, then ParseProfiles decodes the
' hex sample trends. The SalFactor field carries the water type from Import into ParseProfiles for
' the depth conversion.
Imports System.IO
Imports Alrevo.Common
Imports System.Data.SQLite
Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Import
    Public Class LogTrak
        Inherits ImportBase

        ''' <summary>
        ''' ImportNr is the dive's row index in the preview order, AsNr the dive number used or
        ''' assigned, CurCount the dives done so far and Count the total to import.
        ''' </summary>
        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        Public Event ImportError(ErrorMessage As String)
        Private ImportDB As New DBConn
        ''' <summary>
        ''' Divisor applied to every depth. Import sets it to 1.025 for saltwater and 1 otherwise
        ''' before each ParseProfiles call, so the profile always uses the current dive's water
        ''' type.
        ''' </summary>
        Private SalFactor As Double = 1

        Public Sub New()
            ' Default location is a ".jtrak\DB_V4" folder under the parent directory of the user's
            ' Documents folder.
            m_DefaultPath = IO.Directory.GetParent(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)).FullName & "\.jtrak\DB_V4"
        End Sub

        Public Overrides Sub CreatePreview()
            Dim QueryText As String
            Dim iRet As Integer
            Dim ErrorCount As Integer = 0

            ClearPreview()
            ImportDB.DBType = DBConn.DBTypes.SQLiteDB
            ImportDB.EnforceConstraints = False
            ' The database is built from scratch on each preview. Deleting an earlier file keeps
            ' the script's CREATE and INSERT statements from running against existing tables.
            ImportDB.DBFile = AppDataPath & "LogTrak.sql"
            If File.Exists(ImportDB.DBFile) Then File.Delete(ImportDB.DBFile)

            If Not ImportDB.OpenDB Then
                RaiseEvent ImportError("Error opening SQLite database!")
            Else
                ' Each line of the import file is treated as one SQL statement. ConvertQuery drops
                ' or rewrites lines that SQLite cannot run, and all statements share one
                ' transaction.
                Dim sl As String() = File.ReadAllLines(m_ImportFile)
                Dim sqlt = ImportDB.BeginTransaction
                For Each QueryText In sl
                    QueryText = ConvertQuery(QueryText)
                    If QueryText <> "" Then iRet = ImportDB.SQLQuery(QueryText)
                    If iRet = -1 Then ErrorCount += 1
                Next
                sqlt.Commit()

                Dim dr As DataRow
                Dim dt As Date

                ' Sorted by IMMERSION so preview positions line up with the row indices Import
                ' uses for selection.
                ImportDB.LoadData("SELECT IMMERSION, UTCDIFFERENCE FROM t_dive ORDER BY IMMERSION", "Logbook")
                For Each dr In ImportDB.DBTable.Rows
                    dt = GetDiveDate(ToNumericDbl(dr.Item("IMMERSION")), ToNumericInt(dr.Item("UTCDIFFERENCE")))
                    m_PreviewList.Add(dt.ToShortDateString & " - " & ToShortTimeString(dt))
                Next
                ImportDB.CloseDB()
            End If
        End Sub

        Public Overrides Sub Import()
            Dim DiveIndex As Integer
            Dim DiveTable As DataTable
            Dim DBRow_t_dive As DataRow
            Dim DBRow As DataRow
            Dim i As Integer
            Dim nr As Integer
            Dim c As Integer
            Dim QueryCount As Integer
            Dim TempDate As Date
            Dim TempSI As System.TimeSpan
            Dim TempTank As Tank
            Dim cnt As Integer
            Dim PresList As New List(Of String)
            Dim GasTrend As Boolean = False
            Dim MixHeValid As Boolean

            If Not ImportDB.OpenDB Then
                RaiseEvent ImportError("Error opening SQLite database!")
                Exit Sub
            End If

            ' Older databases may lack these columns, so the flags decide whether pressure trends,
            ' helium and minimum ppO2 are read at all.
            GasTrend = ImportDB.ColumnExists("BOTTLE_PRESSURE_TREND", "T_BOTTLE")
            MixHeValid = ImportDB.ColumnExists("BOTTLE_HEMIXTURE", "T_BOTTLE")

            ImportDB.LoadData("SELECT * FROM t_dive ORDER BY IMMERSION", "Logbook")
            DiveTable = ImportDB.DBTable
            i = 0 'To read all saved dives related to index (preview list)
            c = 0 'Progress counter
            'Number of all exported dives
            If m_ImportAll Then
                QueryCount = DiveTable.Rows.Count
            Else
                QueryCount = m_PreviewListSel.Count
            End If

            ' i counts every row, selected or not, so it stays equal to the preview index checked
            ' against m_PreviewListSel.
            For Each DBRow_t_dive In DiveTable.Rows
                If m_PreviewListSel.Contains(i) Or m_ImportAll Then
                    Dim TempDive As New Dive
                    ' Provisional number. If the dive is added to the table, nr is replaced by the
                    ' number AddDiveToTable returns, and that value is reported in ImportProgress.
                    nr = GetLastDiveNumber() + 1
                    TempDive.Number = nr
                    DiveIndex = i
                    TempDate = GetDiveDate(ToNumericDbl(DBRow_t_dive.Item("IMMERSION")), ToNumericInt(DBRow_t_dive.Item("UTCDIFFERENCE")))
                    TempDive.Divedate = ToDateString(TempDate)
                    TempDive.Entrytime = ToEntrytime(TempDate)
                    ' The water type must be set before MAXDEPTH and the profile are converted,
                    ' because both divide by SalFactor.
                    If IsSaltwater(ToNumericLng(DBRow_t_dive.Item("Settings1"))) Then
                        TempDive.Water = 1
                        SalFactor = 1.025
                    Else
                        TempDive.Water = 2
                        SalFactor = 1
                    End If
                    ' Temperatures are stored in tenths of a degree, so 215 becomes 21.5.
                    TempDive.Airtemp = ToNothingOrDouble(DBRow_t_dive.Item("AIRTEMP")) / 10
                    TempDive.Watertemp = ToNothingOrDouble(DBRow_t_dive.Item("MINTEMP")) / 10
                    TempDive.Weather = ToNormalString(DBRow_t_dive.Item("DIVE_WEATHER"))
                    ' Stored in hundredths and corrected for water density, e.g. 2050 in saltwater
                    ' gives 20.5 / 1.025 = 20.0.
                    TempDive.Depth = ToNumericDbl(DBRow_t_dive.Item("MAXDEPTH")) / 100 / SalFactor
                    TempDive.Divetime = ToNumericDbl(DBRow_t_dive.Item("DIVETIME"))
                    TempDive.CNS = ToNormalString(DBRow_t_dive.Item("CNSAFTER"))
                    TempDive.Altitude = SmartShared.GetAltitude(ToNumericInt(DBRow_t_dive.Item("ALTITUDECLASS")), Common.UnitFeet)
                    TempDive.Rating = ToNumericInt(DBRow_t_dive.Item("DIVE_VOTE"))
                    TempDive.Comments = ConvertText(ToNormalString(DBRow_t_dive.Item("DIVE_COMMENT")))
                    ' INTERVAL is in minutes. Any positive interval marks the dive as repetitive.
                    TempSI = System.TimeSpan.FromMinutes(ToNumericInt(DBRow_t_dive.Item("INTERVAL")))
                    TempDive.Surfint = ToSurfaceInterval(TempSI)
                    If TempSI.Ticks > 0 Then TempDive.Rep = True
                    ' Values 0 and 1 both map to 1. Any value outside 0–3 leaves Visibility at its
                    ' default.
                    Select Case ToNumericInt(DBRow_t_dive.Item("DIVE_VISIBILTY"))
                        Case 0, 1 : TempDive.Visibility = 1
                        Case 2 : TempDive.Visibility = 2
                        Case 3 : TempDive.Visibility = 3
                    End Select

                    'Location
                    ImportDB.LoadData("SELECT * FROM T_SITE WHERE SITE_ID=" & ToNonExponentialString(DBRow_t_dive.Item("DIVE_REF_SITE_ID")), "T_SITE")
                    ' A missing site row skips both the place and the country lookup. The site's
                    ' comment is used only when the dive has no comment of its own.
                    If ImportDB.DBTable.Rows.Count > 0 Then
                        DBRow = ImportDB.DBTable.Rows(0)
                        TempDive.Place = ConvertText(ToNormalString(DBRow.Item("LOC_PLACE")))
                        If TempDive.Comments = "" Then TempDive.Comments = ConvertText(ToNormalString(DBRow.Item("LOC_COMMENT")))
                        'Country/Location
                        ImportDB.LoadData("SELECT * FROM T_LOCATION WHERE LOC_ID=" & ToNonExponentialString(DBRow.Item("SITE_REF_LOC_ID")), "T_LOCATION")
                        If ImportDB.DBTable.Rows.Count > 0 Then
                            DBRow = ImportDB.DBTable.Rows(0)
                            AssignLocation(TempDive, ConvertText(ToNormalString(DBRow.Item("LOC_NAME"))))
                        End If
                    End If

                    'Equipment
                    ImportDB.LoadData("SELECT * FROM T_EQUIPMENT WHERE EQUIPMENT_ID=" & ToNonExponentialString(DBRow_t_dive.Item("DIVE_REF_EQP_ID")), "T_EQUIPMENT")
                    If ImportDB.DBTable.Rows.Count > 0 Then
                        DBRow = ImportDB.DBTable.Rows(0)
                        TempDive.Divesuit = ConvertText(ToNormalString(DBRow.Item("EQUIPMENT_SUIT")))
                        TempDive.Weight = ToNothingOrDouble(DBRow.Item("EQUIPMENT_WEIGHT"))
                    End If

                    'Bottle
                    PresList.Clear()
                    cnt = 0
                    ImportDB.LoadData("SELECT * FROM T_BOTTLE WHERE EQUIPMENT_ID=" & ToNonExponentialString(DBRow_t_dive.Item("DIVE_REF_EQP_ID")), "T_BOTTLE")
                    ' The first bottle row fills the dive's own tank fields, and each later row
                    ' becomes a Tank with ID 1, 2, …. Volume is divided by 1000 (12000 gives 12),
                    ' and ppO2 limits likewise (1400 gives 1.4).
                    For Each DBRow In ImportDB.DBTable.Rows
                        If cnt = 0 Then
                            TempDive.Tanksize = ToNumericDbl(DBRow.Item("BOTTLE_VOLUME")) / 1000
                            TempDive.PresS = ToNothingOrDouble(DBRow.Item("BOTTLE_START_PRESSURE"))
                            TempDive.PresE = ToNothingOrDouble(DBRow.Item("BOTTLE_END_PRESSURE"))
                            TempDive.O2 = ToNothingOrDouble(DBRow.Item("BOTTLE_O2MIXTURE"))
                            If MixHeValid Then TempDive.He = ToNothingOrDouble(DBRow.Item("BOTTLE_HEMIXTURE"))
                            TempDive.MaxPPO2 = ToNumericDbl(DBRow.Item("BOTTLE_PPO2LIMIT")) / 1000
                            If MixHeValid Then TempDive.MinPPO2 = ToNumericDbl(DBRow.Item("BOTTLE_PPO2MINLIMIT")) / 1000
                            If GasTrend Then PresList.Add(ToNormalString(DBRow.Item("BOTTLE_PRESSURE_TREND")))
                        Else
                            TempTank = New Tank
                            TempTank.ID = cnt
                            TempTank.Tanksize = ToNumericDbl(DBRow.Item("BOTTLE_VOLUME")) / 1000
                            TempTank.PresS = ToNothingOrDouble(DBRow.Item("BOTTLE_START_PRESSURE"))
                            TempTank.PresE = ToNothingOrDouble(DBRow.Item("BOTTLE_END_PRESSURE"))
                            TempTank.O2 = ToNothingOrDouble(DBRow.Item("BOTTLE_O2MIXTURE"))
                            If MixHeValid Then TempTank.He = ToNothingOrDouble(DBRow.Item("BOTTLE_HEMIXTURE"))
                            TempTank.MaxPPO2 = ToNumericDbl(DBRow.Item("BOTTLE_PPO2LIMIT")) / 1000
                            If MixHeValid Then TempTank.MinPPO2 = ToNumericDbl(DBRow.Item("BOTTLE_PPO2MINLIMIT")) / 1000
                            ' Extra tanks with no O2 value are dropped from TankList. Their
                            ' pressure trend is still added below, so PresList indices follow
                            ' bottle row order rather than TankList order.
                            If TempTank.O2 > 0 Then TempDive.TankList.Add(TempTank)
                            If GasTrend Then PresList.Add(ToNormalString(DBRow.Item("BOTTLE_PRESSURE_TREND")))
                        End If
                        cnt += 1
                    Next

                    'Dive profile
                    ParseProfiles(TempDive, DBRow_t_dive, PresList)

                    If m_AddToList Then m_DiveList.Add(TempDive)
                    If m_AddToTable Then
                        ' When updating, existing IDs are consumed in order, one per imported
                        ' dive. Once they run out, further dives are added as new rows.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            nr = AddDiveToTable(TempDive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            nr = AddDiveToTable(TempDive, m_DiveTable)
                        End If
                    End If

                    c += 1
                    RaiseEvent ImportProgress(DiveIndex, nr, c, QueryCount)

                End If
                i += 1
            Next

            ImportDB.CloseDB()
        End Sub

        ''' <summary>
        ''' Returns an empty string for statements to skip, which CreatePreview does not execute.
        ''' The rest have their table and type keywords rewritten for SQLite.
        ''' </summary>
        Private Function ConvertQuery(s As String) As String
            If s.StartsWith("CREATE SCHEMA") Then Return ""
            If s.StartsWith("ALTER TABLE") Then Return ""
            If s.StartsWith("CREATE USER") Then Return ""
            If s.StartsWith("GRANT DBA") Then Return ""
            If s.StartsWith("SET WRITE_DELAY") Then Return ""
            If s.StartsWith("SET SCHEMA") Then Return ""
            s = s.Replace("CREATE MEMORY TABLE", "CREATE TABLE")
            ' LONGVARBINARY must be replaced before BINARY. Otherwise the BINARY rule would turn
            ' it into "LONGVARTEXT,". Each type rule only matches when a comma follows directly.
            s = s.Replace("LONGVARBINARY,", "TEXT,")
            s = s.Replace("BINARY,", "TEXT,")
            s = s.Replace("TINYINT,", "INTEGER,")

            Return s
        End Function

        ''' <summary>
        ''' t counts half-seconds and UTCDiff quarter-hours from 2000-01-01. For example, t = 1000
        ''' and UTCDiff = 4 give 500 seconds plus one hour, which is 01:08:20 on that day.
        ''' </summary>
        Private Function GetDiveDate(t As Double, UTCDiff As Double) As Date
            Dim dt As New Date(2000, 1, 1)

            dt = dt.AddSeconds(t / 2).AddHours(UTCDiff / 4)

            Return dt
        End Function

        Private Function ConvertText(s As String) As String
            Dim t As String = ""

            ' Empty text returns "".
            If s.Length = 0 Then Return ""
            Dim i As Integer = 0
            While i <= s.Length - 2
                If s.Substring(i, 2) = "\u" Then
                    t &= ChrW(Convert.ToInt32(s.Substring(i + 2, 4), 16))
                    ' Together with the i += 1 below, this skips all six characters of the escape.
                    i += 5
                Else
                    t &= s.Substring(i, 1)
                End If
                i += 1
            End While
            ' When the loop ends exactly one character short of the end, that last character has
            ' not been copied yet. When an escape ends the string, i reaches s.Length and nothing
            ' is added.
            If i = s.Length - 1 Then t &= s.Substring(s.Length - 1, 1)

            Return t
        End Function

        Private Function IsSaltwater(Settings1 As Long) As Boolean
            Dim cmpr As Long = 1048576 '0x100000

            ' True only when bit 0x100000 is set in Settings1, whatever the other bits hold.
            Return ((Settings1 And cmpr) = cmpr)
        End Function

        ''' <summary>
        ''' Walks all trend streams in step, one depth sample per iteration, and feeds three profile
        ''' builders. Each secondary stream is read only while enough bytes remain. Once a stream
        ''' runs out, its variable keeps its last value for the remaining samples.
        ''' </summary>
        Private Sub ParseProfiles(ByRef TempDive As Dive, DBRow As DataRow, PresList As List(Of String))
            Dim Depth As Double
            Dim Temp As Double
            Dim HeartRate As Double
            Dim CalcTemp As Double
            Dim RBT As Integer
            Dim Deco As Integer
            Dim ddctime As Integer
            Dim Bookmark As Boolean
            Dim BreakTemp As Boolean
            Dim Pres1 As Double
            Dim Pres2 As Double
            Dim Pres3 As Double

            Dim Profile As New ProfileBuilder

            Select Case ToNumericInt(DBRow.Item("DIVEDC_DEVICE"))
                Case 32 : TempDive.Computer = "Meridian"
                Case 38 : TempDive.Computer = "Mantis M2"
                Case 50 : TempDive.Computer = "Galileo G2"
            End Select

            ' Each trend is a hex string turned into bytes. The first 27 bytes are skipped
            ' whenever the stream is at least that long.
            Dim DepthStream As New MemoryStream(HexStringToByteArray(ToNormalString(DBRow.Item("DEPTH_TREND"))))
            Dim DepthReader As New BinaryReader(DepthStream)
            If DepthStream.Length >= 27 Then DepthReader.ReadBytes(27)

            Dim TempStream As New MemoryStream(HexStringToByteArray(ToNormalString(DBRow.Item("WATER_TREND"))))
            Dim TempReader As New BinaryReader(TempStream)
            If TempStream.Length >= 27 Then TempReader.ReadBytes(27)

            Dim HrStream As New MemoryStream(HexStringToByteArray(ToNormalString(DBRow.Item("HEART_TREND"))))
            Dim HrReader As New BinaryReader(HrStream)
            If HrStream.Length >= 27 Then HrReader.ReadBytes(27)

            Dim RbtStream As New MemoryStream(HexStringToByteArray(ToNormalString(DBRow.Item("RBT_TREND"))))
            Dim RbtReader As New BinaryReader(RbtStream)
            If RbtStream.Length >= 27 Then RbtReader.ReadBytes(27)

            Dim CompassStream As New MemoryStream(HexStringToByteArray(ToNormalString(DBRow.Item("COMPASS_TREND"))))
            Dim CompassReader As New BinaryReader(CompassStream)
            If CompassStream.Length >= 27 Then CompassReader.ReadBytes(27)

            Dim AlarmStream As New MemoryStream(HexStringToByteArray(ToNormalString(DBRow.Item("ALARM_TREND"))))
            Dim AlarmReader As New BinaryReader(AlarmStream)

            Dim NdtStream As New MemoryStream(HexStringToByteArray(ToNormalString(DBRow.Item("ALARM_TREND2"))))
            Dim NdtReader As New BinaryReader(NdtStream)

            ' Pressure trends follow bottle order from PresList. A bottle without a trend leaves
            ' its reader as Nothing and its pressure at 0.
            Dim Pres1Stream As MemoryStream
            Dim Pres1Reader As BinaryReader
            If PresList.Count > 0 AndAlso PresList(0) <> "" Then
                Pres1Stream = New MemoryStream(HexStringToByteArray(PresList(0)))
                Pres1Reader = New BinaryReader(Pres1Stream)
                If Pres1Stream.Length >= 27 Then Pres1Reader.ReadBytes(27)
            Else
                Pres1Stream = Nothing
                Pres1Reader = Nothing
            End If

            Dim Pres2Stream As MemoryStream
            Dim Pres2Reader As BinaryReader
            If PresList.Count > 1 AndAlso PresList(1) <> "" Then
                Pres2Stream = New MemoryStream(HexStringToByteArray(PresList(1)))
                Pres2Reader = New BinaryReader(Pres2Stream)
                If Pres2Stream.Length >= 27 Then Pres2Reader.ReadBytes(27)
            Else
                Pres2Stream = Nothing
                Pres2Reader = Nothing
            End If

            Dim Pres3Stream As MemoryStream
            Dim Pres3Reader As BinaryReader
            If PresList.Count > 2 AndAlso PresList(2) <> "" Then
                Pres3Stream = New MemoryStream(HexStringToByteArray(PresList(2)))
                Pres3Reader = New BinaryReader(Pres3Stream)
                If Pres3Stream.Length >= 27 Then Pres3Reader.ReadBytes(27)
            Else
                Pres3Stream = Nothing
                Pres3Reader = Nothing
            End If

            ' Runs while more than four depth bytes remain. Each 4-byte value goes through
            ' InvertBytes, is divided by 100, has 10.3 subtracted and is divided by SalFactor. A
            ' raw 3060 in freshwater gives 20.3.
            Do Until DepthStream.Position >= DepthStream.Length - 4
                Depth = (InvertBytes(DepthReader.ReadBytes(4)) / 100 - 10.3) / SalFactor
                If TempStream.Position < TempStream.Length - 4 Then
                    Temp = InvertBytes(TempReader.ReadBytes(4)) / 10
                End If
                If HrStream.Position < HrStream.Length - 2 Then
                    CalcTemp = InvertBytes(HrReader.ReadBytes(2))
                    ' Zero readings do not overwrite the heart rate, so the last positive value
                    ' carries forward.
                    If CalcTemp > 0 Then
                        HeartRate = CalcTemp
                    End If
                End If
                If RbtStream.Position < RbtStream.Length - 2 Then
                    RBT = InvertBytes(RbtReader.ReadBytes(2))
                End If
                If CompassStream.Position < CompassStream.Length - 2 Then
                    Deco = InvertBytes(CompassReader.ReadBytes(2))
                End If
                If AlarmStream.Position < AlarmStream.Length - 1 Then
                    ' Characters 5, 6 and 7 of the DezToBin string act as flags. Character 5 adds
                    ' a bookmark whose time is the alarm bytes read so far multiplied by 4.
                    Dim s As String = DezToBin(AlarmReader.ReadByte)
                    BreakTemp = If(Mid(s, 6, 1) = "1", True, False)
                    Bookmark = If(Mid(s, 7, 1) = "1", True, False)
                    If Mid(s, 5, 1) = "1" Then TempDive.BookmarkList.Add(New Logbook.Bookmark("Bookmark", Logbook.Bookmark.eBookmarkType.Bookmark, AlarmStream.Position * 4))
                End If

                If NdtStream.Position < NdtStream.Length - 1 Then
                    ' Only characters 2–3 of the binary string are converted back to a number.
                    ddctime = BinToDez(Mid(DezToBin(NdtReader.ReadByte), 2, 2), False)
                End If

                If Pres1Stream IsNot Nothing AndAlso Pres1Stream.Position < Pres1Stream.Length - 4 Then
                    ' Pressures are stored in thousandths, so 200000 becomes 200.
                    Pres1 = InvertBytes(Pres1Reader.ReadBytes(4)) / 1000
                End If
                If Pres2Stream IsNot Nothing AndAlso Pres2Stream.Position < Pres2Stream.Length - 4 Then
                    Pres2 = InvertBytes(Pres2Reader.ReadBytes(4)) / 1000
                End If
                If Pres3Stream IsNot Nothing AndAlso Pres3Stream.Position < Pres3Stream.Length - 4 Then
                    Pres3 = InvertBytes(Pres3Reader.ReadBytes(4)) / 1000
                End If

                ' All three builders receive one entry per depth sample, keeping the profiles
                ' aligned.
                Profile.Append1(Depth, False, False, BreakTemp, False, Bookmark)
                Profile.Append2(Temp, Pres1, HeartRate, RBT)
                Profile.Append3(Pres2, Pres3, Deco, ddctime)
            Loop
            DepthReader.Close()
            TempReader.Close()
            HrReader.Close()
            RbtReader.Close()
            CompassReader.Close()
            AlarmReader.Close()
            NdtReader.Close()
            If Pres1Reader IsNot Nothing Then Pres1Reader.Close()
            If Pres2Reader IsNot Nothing Then Pres2Reader.Close()
            If Pres3Reader IsNot Nothing Then Pres3Reader.Close()

            ' Completes the profile with a zero-depth point before the three profiles are taken
            ' out. Profile3 is assigned only when the builder reports data for it.
            Profile.EnsureZeroDepthEnd()
            TempDive.Profile = Profile(1)
            TempDive.Profile2 = Profile(2)
            If Not Profile.IsEmptyProfile(3) Then TempDive.Profile3 = Profile(3)
            TempDive.ProfileInt = 4
        End Sub


    End Class

End Namespace
