' Imports dives from a Suunto SQLite logbook into Dive objects, with helpers to locate the default
' database and to build a selectable preview. The constructor searches several standard folders
' for the database and stores the best match in m_DefaultPath. CreatePreview and Import both read
' the Dive table ordered by StartTime, so a row's position in Import matches its index in the
' preview list, and m_PreviewListSel holds those indices. For each selected dive, Import reads the
' header, the used gas mixtures and the marks, then decodes the profile and feeds it to a
' ProfileBuilder. When a dive is finished it adds the dive to the list and/or the table and raises
' ImportProgress.
Imports System.IO
Imports System.Data.SQLite
Imports Alrevo.Tools
Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Import
    ''' <summary>
    ''' Reads a Suunto SQLite logbook (Dive, DiveMixture, divegaschange and Mark tables) through
    ''' DBConn.
    ''' </summary>
    Public Class Suunto4
        Inherits ImportBase
        ''' <summary>
        ''' ImportNr is the 1-based row position in the StartTime-ordered Dive table. AsNr is the
        ''' dive number assigned on import. CurCount and Count give progress over the rows being
        ''' imported.
        ''' </summary>
        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        Public Event ImportError(ErrorMessage As String)
        ''' <summary>
        ''' Only read by GetBookmarkText, where it enables Mark type 258.
        ''' </summary>
        Public Property ImportBookmarks As Boolean = False
        ''' <summary>
        ''' Only read by GetBookmarkText, where it enables every listed Mark type except 258.
        ''' </summary>
        Public Property ImportWarnings As Boolean = False
        Public Sub New()
            Dim DefaultDirs As String()
            Dim DatabaseFound As Boolean = False
            Dim CurPath As String
            Dim CurVer As New Version
            Dim BestVer As New Version(0, 0, 0, 0)
            ' The first search looks for dm4.db in any subfolder of the roaming ApplicationData
            ' Suunto folder.
            m_DefaultPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\Suunto\"
            If (Directory.Exists(m_DefaultPath)) Then
                DefaultDirs = Directory.GetFiles(m_DefaultPath, "dm4.db", SearchOption.AllDirectories)
                If (DefaultDirs.Length > 0) Then
                    ' Falls back to the first hit in case no folder name below parses as a
                    ' version.
                    m_DefaultPath = Tools.File.PathOnly(DefaultDirs(0))
                    DatabaseFound = True
                    For Each CurPath In DefaultDirs
                        Dim CurDir As String = Path.GetDirectoryName(CurPath)
                        ' The last folder name of each hit is parsed as a Version, and the highest
                        ' one wins. For example, a folder named 2.1 beats 1.9. A folder such as
                        ' Data fails TryParse and is ignored.
                        If Version.TryParse(CurDir.Substring(CurDir.LastIndexOf("\") + 1), CurVer) Then
                            If (CurVer > BestVer) Then
                                m_DefaultPath = Tools.File.PathOnly(CurPath)
                                BestVer = CurVer
                            End If
                        End If
                    Next
                End If
            End If
            If Not (DatabaseFound) Then
                ' The second search runs only if the first found nothing. It scans
                ' LocalApplicationData\Apps\2.0\Data and takes the first DM4.db found, with no
                ' version comparison.
                m_DefaultPath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\Apps\2.0\Data\"
                If (Directory.Exists(m_DefaultPath)) Then
                    DefaultDirs = Directory.GetFiles(m_DefaultPath, "DM4.db", SearchOption.AllDirectories)
                    If (DefaultDirs.Length > 0) Then
                        m_DefaultPath = Tools.File.PathOnly(DefaultDirs(0))
                        DatabaseFound = True
                    End If
                End If
            End If
            If Not (DatabaseFound) Then
                ' The third search does the same scan one folder level above LocalApplicationData.
                m_DefaultPath = Directory.GetParent(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)).FullName + "\Apps\2.0\Data\"
                If (Directory.Exists(m_DefaultPath)) Then
                    DefaultDirs = Directory.GetFiles(m_DefaultPath, "DM4.db", SearchOption.AllDirectories)
                    If (DefaultDirs.Length > 0) Then
                        m_DefaultPath = Tools.File.PathOnly(DefaultDirs(0))
                        DatabaseFound = True
                    End If
                End If
            End If
            If Not (DatabaseFound) Then
                ' An empty path tells callers that no database was found in any of the three
                ' places.
                m_DefaultPath = ""
            End If
        End Sub
        ''' <summary>
        ''' Fills m_PreviewList with one "n - date - time" line per dive, numbered from 1 in
        ''' StartTime order. This is the same order Import uses, so preview index i corresponds to
        ''' Import row i.
        ''' </summary>
        Public Overrides Sub CreatePreview()
            Dim db As New DBConn
            Dim row As DataRow
            Dim dtDate As Date
            Dim nr As Integer

            ' Clears earlier entries so that a second preview does not append to the first.
            ClearPreview()

            db.DBType = DBConn.DBTypes.SQLiteDB
            db.DBFile = m_ImportFile
            ' A failed open raises ImportError and leaves the preview empty.
            If Not (db.OpenDB) Then
                RaiseEvent ImportError("Error opening import database!")
                Exit Sub
            End If

            Try
                db.LoadData("SELECT trim(StartTime) AS Divedate FROM Dive ORDER BY StartTime", "Logbook")
                nr = 1
                For Each row In db.DBTable.Rows
                    ' StartTime is stored as a number of ticks. DoubleToDate turns it into a Date.
                    dtDate = DoubleToDate(CDbl(row("Divedate")))
                    m_PreviewList.Add(CStr(nr) & " - " & dtDate.ToShortDateString & " - " & dtDate.ToShortTimeString)
                    nr += 1
                Next
            Catch ex As Exception
                ' Read errors are reported through the event rather than thrown. CloseDB below
                ' still runs because the exception is caught.
                RaiseEvent ImportError("Error reading logbook file.")
            End Try

            db.CloseDB()
        End Sub
        ''' <summary>
        ''' Imports the selected dives, or all dives if m_ImportAll is set. Open failure raises
        ''' ImportError. Any other exception propagates to the caller after the Finally block closes
        ''' the database.
        ''' </summary>
        Public Overrides Sub Import()
            Dim db As New DBConn
            Dim tempDive As Dive
            Dim strQuery As String
            Dim myDT As DataTable
            Dim intRow As Integer
            Dim intNumber As Integer
            Dim intAsNumber As Integer
            Dim intCount As Integer
            Dim intAll As Integer
            Dim intCurrentTank As Integer
            Dim intTemp As Integer
            Dim row As DataRow
            Dim curDate As Date
            Dim tempTank As Tank
            Dim Filter As New ProfileBuilder
            Dim dblDepth As Single
            Dim dblTemp As Single
            Dim dblValue As Double
            Dim flt_NDL As Single
            Dim flt_Ceiling As Single
            Dim tempEntry As Integer
            Dim blnMarkSurface As Boolean
            Dim blnMarkDeco As Boolean
            Dim flt_Pressure As Single
            Dim flt_HR As Single
            Dim binProfile As BinaryReader
            Dim binTemperature As BinaryReader
            Dim binPressure As BinaryReader
            Dim intTime As Integer
            Dim rowEvent As DataRow
            Dim blnMarkerDeco As Boolean
            Dim flt_TTS As Single
            ' Indexed directly by the Weather column, so code 0 maps to an empty string. Some
            ' labels come from lngDLL.LoadText.
            Dim weather As String() = {"", "Partly Cloudy", lngDLL.LoadText(18061), lngDLL.LoadText(18062), lngDLL.LoadText(18064), "Heavy Rain", lngDLL.LoadText(18066), "Dark", "Indoor"}
            Dim vis As String()
            ' Maps a DiveMixtureId to the tank index assigned below: 0 for the first used mixture,
            ' 1 for the next, and so on.
            Dim tanks As New Dictionary(Of Integer, Integer)
            ' Maps a gas change time to the DiveMixtureId that becomes active at that time.
            Dim gas As New Dictionary(Of Integer, Integer)
            Dim PressureInProfile As Boolean
            Dim BinaryProfile As Boolean
            Dim strBookmark As String
            Dim gas_mix_nr As Integer
            Dim gas_mix_temp As Integer
            Dim profileBlob As Byte()
            Dim temperatureBlob As Byte()
            Dim pressureBlob As Byte()
            Dim sampleBlob As Byte()
            Dim sample_interval As Integer

            db.DBType = DBConn.DBTypes.SQLiteDB
            db.DBFile = m_ImportFile
            If Not (db.OpenDB) Then
                RaiseEvent ImportError("Error opening import database!")
                Exit Sub
            End If
            Try
            ' Indexed directly by the Visibility column. The labels follow the UnitFeet setting.
            If (UnitFeet) Then
                vis = {"", "Below 7 ft", "7-20 ft", "20-33 ft", "33-66 ft", "Above 66 ft"}
            Else
                vis = {"", "Below 2 m", "2-6 m", "6-10 m", "10-20 m", "Above 20 m"}
            End If
            ' Some database layouts store per-mixture pressures in DiveMixture. Those values are
            ' only read when the column exists.
            PressureInProfile = db.ColumnExists("StartPressure", "DiveMixture")
            ' Only databases whose Dive table has a SampleBlob column get the combined sample
            ' decoder. Otherwise the query leaves that column out and the three older blobs are
            ' used.
            BinaryProfile = db.ColumnExists("SampleBlob", "Dive")
            strQuery = "SELECT DiveId, trim(StartTime) AS Divedate, Duration, Source, MaxDepth, SampleInterval, Note, StartTemperature, BottomTemperature, "
            strQuery += "StartPressure, EndPressure, CylinderWorkPressure, AltitudeMode, CylinderVolume, SurfaceTime, CnsStart, CnsEnd, Weight, Weather, Visibility, Boat, DiveNumberInSerie, "
            strQuery += "ProfileBlob, TemperatureBlob, PressureBlob "
            If BinaryProfile Then
                strQuery += ", SampleBlob "
            End If
            strQuery += "FROM Dive ORDER BY StartTime"
            db.LoadData(strQuery, "Logbook")
            myDT = db.DBTable
            intRow = 0
            intCount = 0
            If (m_ImportAll) Then
                ' intAll is the total reported in ImportProgress. It is either every row or the
                ' number of selected preview entries.
                intAll = myDT.Rows.Count
            Else
                intAll = m_PreviewListSel.Count
            End If
            For Each row In myDT.Rows
                If (m_PreviewListSel.Contains(intRow) Or (m_ImportAll)) Then
                    tempDive = New Dive
                    'Append new dive at the last dive in table
                    intNumber = GetLastDiveNumber() + 1
                    tempDive.Number = intNumber
                    ' intAsNumber is 1-based to match the numbering shown by CreatePreview.
                    intAsNumber = intRow + 1
                    tanks.Clear()
                    gas.Clear()
                    'Load header data
                    curDate = DoubleToDate(CDbl(row("Divedate")))
                    ' The round trip through ToShortDateString drops the time part, which is kept
                    ' separately in Entrytime.
                    tempDive.Divedate = CDate(curDate.ToShortDateString)
                    tempDive.Entrytime = ToEntrytime(curDate)
                    ' Duration is divided by 60. For example, 2700 becomes 45.
                    tempDive.Divetime = ToNumericDbl(row("Duration")) / 60
                    tempDive.Computer = ToNormalString(row("Source"))
                    tempDive.Depth = ToNumericDbl(row("MaxDepth"))
                    tempDive.ProfileInt = ToNumericInt(row("SampleInterval"))
                    tempDive.Comments = ToNormalString(row("Note"))
                    tempDive.Airtemp = ToNumericDbl(row("StartTemperature"))
                    tempDive.Watertemp = ToNumericDbl(row("BottomTemperature"))
                    ' Pressures are stored scaled by 1000. For example, 200000 becomes 200.
                    tempDive.PresS = ToNumericDbl(row("StartPressure")) / 1000
                    tempDive.PresE = ToNumericDbl(row("EndPressure")) / 1000
                    tempDive.PresW = ToNumericDbl(row("CylinderWorkPressure")) / 1000
                    tempDive.Altitude = "A" & ToNormalString(row("AltitudeMode"))
                    tempDive.Tanksize = ToNumericDbl(row("CylinderVolume"))
                    ' SurfaceTime is taken as seconds. For example, 5400 becomes a TimeSpan of
                    ' 1:30:00.
                    tempDive.Surfint = ToSurfaceInterval(New TimeSpan(0, 0, ToNumericInt(row("SurfaceTime"))))
                    tempDive.CNS = ToNormalString(row("CnsStart")) & " - " & ToNormalString(row("CnsEnd"))
                    tempDive.Weight = ToNumericDbl(row("Weight"))
                    tempDive.Boat = ToNormalString(row("Boat"))
                    tempDive.Weather = weather(ToNumericInt(row("Weather")))
                    tempDive.VisHor = vis(ToNumericInt(row("Visibility")))
                    tempDive.RepNumber = ToNumericInt(row("DiveNumberInSerie"))
                    ' The dive is flagged as a repetitive dive whenever a surface interval string
                    ' was produced.
                    If Not (tempDive.Surfint = "") Then
                        tempDive.Rep = True
                    End If
                    'Import bookmarks
                    If (ImportBookmarks Or ImportWarnings) Then
                        ' Marks are loaded for the dive's own DiveId. GetBookmarkText decides
                        ' which types become bookmarks.
                        db.LoadData(String.Format("SELECT * FROM Mark WHERE DiveId={0} ORDER BY MarkTime", ToNumericInt(row("DiveId"))), "Mark")
                        For Each rowEvent In db.DBTable.Rows
                            strBookmark = GetBookmarkText(ToNumericInt(rowEvent("Type")))
                            If (strBookmark <> "") Then
                                ' The bookmark time is MarkTime shifted by one sample interval.
                                ' For example, a mark at 120 s with a 20 s interval is placed at
                                ' 140 s.
                                tempDive.BookmarkList.Add(New Bookmark(strBookmark, Bookmark.eBookmarkType.Bookmark, ToNumericInt(rowEvent("MarkTime")) + tempDive.ProfileInt))
                            End If
                        Next
                    End If
                    'Load tank data
                    db.LoadData(String.Format("SELECT * FROM DiveMixture WHERE DiveId={0} ORDER BY DiveMixtureId", ToNumericInt(row("DiveId"))), "Tanks")
                    ' myDT is reused here for the mixtures. The outer For Each keeps enumerating
                    ' the Rows collection it obtained at the start, so the reassignment does not
                    ' change which dive rows are visited.
                    myDT = db.DBTable
                    ' Starts at -1 so that the first mixture with a gas change becomes tank 0.
                    intCurrentTank = -1
                    'find gas changes
                    For intTemp = 0 To myDT.Rows.Count - 1
                        'check if anything was changed duing this mix - if YES, it is the actual used mix
                        gas_mix_nr = ToNumericInt(myDT.Rows(intTemp)("DiveMixtureId"))
                        ' A mixture counts as used only if divegaschange has at least one row for
                        ' it. Mixtures without changes are skipped and get no tank index.
                        db.LoadData("SELECT GasChangeTime FROM divegaschange WHERE DiveMixtureId=" & gas_mix_nr, "GasChange")
                        If (db.DBTable.Rows.Count > 0) Then
                            For Each rowEvent In db.DBTable.Rows
                                gas_mix_temp = ToNumericInt(rowEvent("GasChangeTime"))
                                ' If two changes share a time, the second one is moved one second
                                ' later. For example, two changes at 0 s become 0 s and 1 s. A
                                ' change that still collides is dropped.
                                If gas.ContainsKey(gas_mix_temp) Then
                                    gas_mix_temp += 1
                                End If
                                If Not (gas.ContainsKey(gas_mix_temp)) Then
                                    gas.Add(gas_mix_temp, gas_mix_nr)
                                End If
                            Next
                            intCurrentTank += 1
                            tanks.Add(gas_mix_nr, intCurrentTank)
                            ' The first used mixture fills the dive's own gas and pressure fields
                            ' instead of creating a Tank.
                            If (intCurrentTank = 0) Then
                                tempDive.O2 = ToNumericDbl(myDT.Rows(intTemp)("Oxygen"))
                                tempDive.He = ToNumericDbl(myDT.Rows(intTemp)("Helium"))
                                tempDive.MaxPPO2 = ToNumericDbl(myDT.Rows(intTemp)("PO2"))
                                If (PressureInProfile) Then
                                    dblValue = ToNumericDbl(myDT.Rows(intTemp)("StartPressure")) / 1000
                                    ' Per-mixture pressures replace the header values only when
                                    ' they fall strictly between 0 and 1000 after scaling.
                                    If (dblValue > 0 AndAlso dblValue < 1000) Then
                                        tempDive.PresS = dblValue
                                    End If
                                    dblValue = ToNumericDbl(myDT.Rows(intTemp)("EndPressure")) / 1000
                                    If (dblValue > 0 AndAlso dblValue < 1000) Then
                                        tempDive.PresE = dblValue
                                    End If
                                End If
                            Else
                                ' Each further used mixture becomes a Tank whose ID equals its
                                ' index in tanks.
                                tempTank = New Tank
                                tempTank.ID = intCurrentTank
                                tempTank.O2 = ToNumericDbl(myDT.Rows(intTemp)("Oxygen"))
                                tempTank.He = ToNumericDbl(myDT.Rows(intTemp)("Helium"))
                                tempTank.MaxPPO2 = ToNumericDbl(myDT.Rows(intTemp)("PO2"))
                                If (PressureInProfile) Then
                                    dblValue = ToNumericDbl(myDT.Rows(intTemp)("StartPressure")) / 1000
                                    ' Only an upper bound applies for extra tanks, so a scaled
                                    ' value of 0 is still stored.
                                    If (dblValue < 1000) Then
                                        tempTank.PresS = dblValue
                                    End If
                                    dblValue = ToNumericDbl(myDT.Rows(intTemp)("EndPressure")) / 1000
                                    If (dblValue < 1000) Then
                                        tempTank.PresE = dblValue
                                    End If
                                    dblValue = ToNumericDbl(myDT.Rows(intTemp)("Size"))
                                    If (dblValue > 0) Then
                                        tempTank.Tanksize = dblValue
                                    End If
                                End If
                                tempDive.TankList.Add(tempTank)
                            End If
                        End If
                    Next
                    'Read profile
                    Filter.Clear()
                    ' All per-sample state is reset for each dive. Values that are not refreshed
                    ' by a sample carry over from the previous sample.
                    dblTemp = 0.0F
                    dblDepth = 0.0F
                    flt_NDL = 0.0F
                    flt_Ceiling = 0.0F
                    flt_TTS = 0.0F
                    intTime = 0
                    intCurrentTank = 0
                    blnMarkSurface = False
                    blnMarkDeco = False
                    blnMarkerDeco = False
                    If IsNull(row("ProfileBlob")) Then
                        ' New Byte(0) {} has one element in VB, so a null blob becomes a one-byte
                        ' array.
                        profileBlob = New Byte(0) {}
                    Else
                        profileBlob = CType(row("ProfileBlob"), Byte())
                    End If
                    If IsNull(row("TemperatureBlob")) Then
                        temperatureBlob = New Byte(0) {}
                    Else
                        temperatureBlob = CType(row("TemperatureBlob"), Byte())
                    End If
                    If IsNull(row("PressureBlob")) Then
                        pressureBlob = New Byte(0) {}
                    Else
                        pressureBlob = CType(row("PressureBlob"), Byte())
                    End If
                    If (BinaryProfile) Then
                        If IsNull(row("SampleBlob")) Then
                            sampleBlob = New Byte(0) {}
                        Else
                            sampleBlob = CType(row("SampleBlob"), Byte())
                        End If
                    Else
                        sampleBlob = New Byte(0) {}
                    End If
                    ' The length test treats the one-byte placeholder, or an empty blob, as having
                    ' no combined sample data.
                    If sampleBlob.Length > 1 Then
                        binProfile = New BinaryReader(New MemoryStream(sampleBlob))
                        ' The first byte selects the record size through GetSampleSize. For
                        ' example, 4 gives 26 bytes per record.
                        sample_interval = GetSampleSize(sampleBlob(0))
                        ' Each record consumes exactly sample_interval bytes: 3 skipped, 4 float,
                        ' 4 depth, then the rest. With 26 that is 11 + 8 + 7 = 26, and with 19 it
                        ' is 11 + 1 + 7 = 19. The loop stops once fewer than sample_interval
                        ' bytes remain.
                        While binProfile.BaseStream.Position <= binProfile.BaseStream.Length - sample_interval
                            ' The stream starts at position 0, so the version byte read above is
                            ' one of the three bytes skipped by the first record.
                            binProfile.ReadByte()
                            binProfile.ReadByte()
                            binProfile.ReadByte()
                            ' The first float goes to Append1 as its first argument. NaN, infinity
                            ' and values outside 0 to 500 are replaced by 0.
                            flt_Pressure = binProfile.ReadSingle()
                            If Single.IsNaN(flt_Pressure) OrElse Single.IsInfinity(flt_Pressure) OrElse flt_Pressure > 500 OrElse flt_Pressure < 0 Then
                                flt_Pressure = 0.0F
                            End If
                            ' CInt throws OverflowException for raw values above Int32.MaxValue.
                            ' That exception ends the import through the Finally block.
                            tempEntry = CInt(binProfile.ReadUInt32())
                            If tempEntry = Int32.MaxValue Then
                                ' this is the surface sequence, zero out depth
                                dblDepth = 0.0F
                                flt_NDL = 0.0F
                                flt_Ceiling = 0.0F
                            Else
                                ' The raw value is divided by 1000. For example, 12345 gives
                                ' 12.345.
                                dblDepth = CSng((tempEntry / 1000.0))
                            End If
                            ' Records of 26 bytes or more (versions 4 and 5) hold two floats after
                            ' the depth. Smaller records hold one byte instead.
                            If sample_interval >= 26 Then
                                flt_HR = binProfile.ReadSingle()
                                ' The first float updates the temperature only when it lies
                                ' strictly between 0 and 100. Otherwise the previous temperature
                                ' is kept.
                                If Not Single.IsNaN(flt_HR) AndAlso Not Single.IsInfinity(flt_HR) AndAlso flt_HR < 100 AndAlso flt_HR > 0 Then
                                    dblTemp = flt_HR
                                End If
                                ' The second float becomes flt_TTS when it lies strictly between 0
                                ' and 100, and 0 otherwise. It is later passed to Append4 through
                                ' CInt.
                                flt_HR = binProfile.ReadSingle()
                                If Not Single.IsNaN(flt_HR) AndAlso Not Single.IsInfinity(flt_HR) AndAlso flt_HR < 100 AndAlso flt_HR > 0 Then
                                    flt_TTS = flt_HR
                                Else
                                    flt_TTS = 0.0F
                                End If
                                ' Reads sample_interval minus 19 padding bytes. For example, a
                                ' 30-byte record skips 11.
                                For i As Integer = 20 To sample_interval
                                    ' we never identified what the remaining 7 bytes mean, Suunto are not
                                    ' sharing the format. They are probably SBEM Status Flags but could not
                                    ' figoure out how to interpret them.
                                    binProfile.ReadByte()
                                Next
                            Else
                                ' Smaller records carry a single temperature byte. Values of 127
                                ' or more leave the previous temperature in place.
                                tempEntry = binProfile.ReadByte()
                                If tempEntry < 127 Then
                                    dblTemp = tempEntry
                                End If
                                ' Reads sample_interval minus 12 padding bytes. For example, a
                                ' 16-byte record skips 4 and a 23-byte record skips 11.
                                For i As Integer = 13 To sample_interval
                                    binProfile.ReadByte()
                                Next
                            End If
                            ' A gas change applies to the sample whose window [intTime, intTime +
                            ' ProfileInt) contains its time. For example, with a 10 s interval, a
                            ' change at 65 s switches tanks on the sample starting at 60 s.
                            ' Without a matching change, the tank from the last change is kept.
                            For Each mixture As KeyValuePair(Of Integer, Integer) In gas
                                If mixture.Key >= intTime AndAlso mixture.Key < intTime + tempDive.ProfileInt Then
                                    intCurrentTank = tanks(mixture.Value)
                                End If
                            Next
                            blnMarkSurface = False
                            blnMarkDeco = False
                            ' Marks are queried once per sample, over the window intTime to
                            ' intTime + ProfileInt - 1. For example, with a 10 s interval the
                            ' window is 60 to 69. With an interval of 0 the window is empty and
                            ' intTime never advances.
                            db.LoadData(String.Format("SELECT Type FROM mark WHERE (MarkTime BETWEEN {0} AND {1}) AND DiveId = {2} ORDER BY MarkTime", intTime, intTime + tempDive.ProfileInt - 1, ToNumericInt(row("DiveId"))), "Marks")
                            myDT = db.DBTable
                            If myDT.Rows.Count > 0 Then
                                For Each rowEvent In myDT.Rows
                                    ' Surface and start-deco flags are reset for every sample, so
                                    ' they mark single points. The deco-stop flag persists across
                                    ' samples until a type 275 mark clears it.
                                    Select Case rowEvent("Type")
                                        Case 1, 4 'surface
                                            blnMarkSurface = True
                                        Case 6 'start deco
                                            blnMarkDeco = True
                                        Case 3, 7 'deco stop
                                            blnMarkerDeco = True
                                            tempDive.Deco = True
                                        Case 275 'end deco
                                            blnMarkerDeco = False
                                    End Select
                                Next
                            End If
                            ' intTime advances before the append. The mark and gas windows above
                            ' therefore use the sample's start time.
                            intTime += tempDive.ProfileInt
                            ' All four Append calls run for every record, so the four profile
                            ' channels stay the same length.
                            Filter.Append1(flt_Pressure, blnMarkerDeco, False, blnMarkSurface, blnMarkDeco, False)
                            Filter.Append2(dblTemp, dblDepth, intCurrentTank, 0)
                            Filter.Append3(flt_NDL, flt_Ceiling, 0, 0)
                            Filter.Append4(0, 0, CInt(flt_TTS))
                        End While
                        ' The combined path needs only this reader. The three separate blobs are
                        ' left unread.
                        binProfile.Close()
                    Else
                        ' The older layout uses three parallel blobs. The profile blob drives the
                        ' loop, and each 4-byte float in it produces one sample.
                        binProfile = New BinaryReader(New MemoryStream(profileBlob))
                        binTemperature = New BinaryReader(New MemoryStream(temperatureBlob))
                        binPressure = New BinaryReader(New MemoryStream(pressureBlob))
                        ' Stops when fewer than 4 bytes remain. For example, the one-byte
                        ' placeholder yields no samples.
                        While binProfile.BaseStream.Position <= binProfile.BaseStream.Length - 4
                            'read depth
                            flt_Pressure = binProfile.ReadSingle()
                            'read temp
                            If binTemperature.BaseStream.Position <= binTemperature.BaseStream.Length - 1 Then
                                ' The temperature and pressure readers advance only while they
                                ' still hold data. Once a shorter blob runs out, its last value
                                ' carries over to the remaining samples.
                                dblTemp = binTemperature.ReadByte()
                            End If
                            'read pressure
                            If binPressure.BaseStream.Position <= binPressure.BaseStream.Length - 4 Then
                                ' Four bytes from the pressure blob are divided by 1000 and passed
                                ' to Append2 as the depth argument.
                                dblDepth = CSng(binPressure.ReadUInt32() / 1000)
                            End If
                            For Each mixture As KeyValuePair(Of Integer, Integer) In gas
                                If mixture.Key >= intTime AndAlso mixture.Key < intTime + tempDive.ProfileInt Then
                                    intCurrentTank = tanks(mixture.Value)
                                End If
                            Next
                            blnMarkSurface = False
                            blnMarkDeco = False
                            ' Here the mark window runs to intTime + ProfileInt + 1. For example,
                            ' with a 10 s interval it covers 60 to 71.
                            db.LoadData(String.Format("SELECT Type FROM mark WHERE (MarkTime BETWEEN {0} AND {1}) AND DiveId = {2} ORDER BY MarkTime", intTime, intTime + tempDive.ProfileInt + 1, ToNumericInt(row("DiveId"))), "Marks")
                            myDT = db.DBTable
                            If myDT.Rows.Count > 0 Then
                                For Each rowEvent In myDT.Rows
                                    ' This path sets the deco-stop flag but has no case that
                                    ' clears it, so the flag stays set for the rest of the dive
                                    ' once raised.
                                    Select Case rowEvent("Type")
                                        Case 1 'surface
                                            blnMarkSurface = True
                                        Case 6 'start deco
                                            blnMarkDeco = True
                                        Case 3, 7 'deco stop
                                            blnMarkerDeco = True
                                            tempDive.Deco = True
                                    End Select
                                Next
                            End If
                            ' This path never calls Append3 or Append4. The IsEmptyProfile checks
                            ' below decide whether those channels are copied.
                            intTime += tempDive.ProfileInt
                            Filter.Append1(flt_Pressure, blnMarkerDeco, False, blnMarkSurface, blnMarkDeco, False)
                            Filter.Append2(dblTemp, dblDepth, intCurrentTank, 0)
                        End While
                        binProfile.Close()
                        binTemperature.Close()
                        binPressure.Close()
                    End If
                    ' Both post-processing calls must run after every sample has been appended and
                    ' before the channels are read out.
                    Filter.FixZeroValuesAtStart()
                    Filter.EnsureZeroDepthEnd()
                    ' Filter(n) returns profile channel n. Channels 1 and 2 are always assigned.
                    ' Channels 3 and 4 are assigned only when they contain data.
                    tempDive.Profile = Filter(1)
                    tempDive.Profile2 = Filter(2)
                    If Not Filter.IsEmptyProfile(3) Then
                        tempDive.Profile3 = Filter(3)
                    End If
                    If Not Filter.IsEmptyProfile(4) Then
                        tempDive.Profile4 = Filter(4)
                    End If
                    'Save dive log
                    If (m_AddToList) Then
                        ' A dive can go to the in-memory list, the table, or both, depending on
                        ' the two flags.
                        m_DiveList.Add(tempDive)
                    End If
                    If (m_AddToTable) Then
                        ' In update mode, pending UpdateIDs are used in import order, one per
                        ' dive, so the first imported dive replaces UpdateIDs(0). Once they run
                        ' out, dives are added as new rows.
                        If (UpdateDives AndAlso UpdateIDs.Count > 0) Then
                            intNumber = AddDiveToTable(tempDive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            intNumber = AddDiveToTable(tempDive, m_DiveTable)
                        End If
                    End If
                    ' Counts only imported rows. intRow below counts every row so that it stays
                    ' aligned with the preview indices.
                    intCount += 1
                    ' If the dive is not added to the table, AsNr is the number computed from
                    ' GetLastDiveNumber.
                    RaiseEvent ImportProgress(intAsNumber, intNumber, intCount, intAll)
                End If
                intRow += 1
            Next
            Finally
                ' Closes the database even when an exception leaves the loop.
                db.CloseDB()
            End Try
        End Sub
        ''' <summary>
        ''' Treats Value as 100 ns ticks since 1 January 0001, which is 10000 ticks per millisecond.
        ''' For example, 10,000,000 ticks becomes 1000 ms, which is one second past that date.
        ''' </summary>
        Private Function DoubleToDate(Value As Double) As Date
            Dim dt As New Date(1, 1, 1)
            Return dt.AddMilliseconds(Value / 10000)
        End Function
        ''' <summary>
        ''' Maps the version byte at the start of SampleBlob to the record length in bytes. Unknown
        ''' versions fall back to 16.
        ''' </summary>
        Private Function GetSampleSize(Version As Integer) As Integer
            Select Case Version
                Case 2
                    Return 19
                Case 3
                    Return 23
                Case 4
                    Return 26
                Case 5
                    Return 30
                Case Else
                    Return 16
            End Select
        End Function

        ''' <summary>
        ''' Returns the bookmark label for a Mark type. An empty string means the mark is skipped,
        ''' either because the type is unlisted, its flag is off, or it is handled in the profile
        ''' instead.
        ''' </summary>
        Private Function GetBookmarkText(MarkType As Integer) As String
            Select Case MarkType
                ' Each case value is the type code combined with a flag using a bitwise And. True
                ' converts to -1, which keeps the code, while False gives 0. For example, 258 And
                ' ImportBookmarks equals 258 only when bookmarks are enabled.
                Case 2 And ImportWarnings
                    Return "Deepstop"
                Case 3 And ImportWarnings
                    Return "" 'Event used in profile
                Case 4 And ImportWarnings
                    Return "" 'end deco
                Case 7 And ImportWarnings
                    Return "" 'deco stop
                Case 8 And ImportWarnings
                    Return "Dive time alarm"
                Case 19 And ImportWarnings
                    Return "" 'Deepstop violation
                Case 22 And ImportWarnings
                    Return "Mandatory safety stop violation"
                Case 37 And ImportWarnings
                    Return "Tank pressure alarm"
                Case 257 And ImportWarnings
                    Return "" 'gas change
                Case 258 And ImportBookmarks
                    Return "Bookmark"
                Case 266 And ImportWarnings
                    Return "Mandatory safety stop activated"
                Case 267 And ImportWarnings
                    Return "" 'mandatory safety stop
                Case 268 And ImportWarnings
                    Return "Depth alarm"
                Case 269 And ImportWarnings
                    Return "" 'heartbeat sensor
                Case 275 And ImportWarnings
                    Return "" 'start of 3min surface interval
                Case Else
                    Return ""
            End Select
        End Function

    End Class
End Namespace
