Imports System.IO

Namespace Alrevo.Import
    ''' <summary>
    ''' Importer for binary Garmin dive logs (*.fit)
    ''' </summary>
    Public Class Garmin
        Inherits ImportBase
        ''' <summary>
        ''' Raised once for each dive that is kept: the file's position among the files handled so
        ''' far, the dive number that AddDiveToTable returned, the running count of files processed,
        ''' and the total to process.
        ''' </summary>
        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        ''' <summary>
        ''' Carries the message of an exception caught while reading one file; Import then goes on
        ''' with the next file.
        ''' </summary>
        Public Event ImportError(ErrorMessage As String)

        ''' <summary>
        ''' When set, the Session handler passes the end-of-dive coordinates to ParseLatLon.
        ''' </summary>
        Public Property ImportStartPos As Boolean
        ''' <summary>
        ''' When set, the Session handler passes the start coordinates to ParseLatLon. Those are
        ''' handled after the end position, so with both options on, the start position sets Place
        ''' last.
        ''' </summary>
        Public Property ImportEndPos As Boolean

        ''' <summary>
        ''' Seconds between local time and UTC. It comes from message 2 or from the Activity
        ''' message, and TimestampToDate(Double) adds it.
        ''' </summary>
        Dim TimeOffset As Double
        ''' <summary>
        ''' Set by the FileID or Sport handler when the file is rejected. The later handlers except
        ''' HRV check it and stop, and Import then drops the dive.
        ''' </summary>
        Dim FileError As Boolean
        ''' <summary>
        ''' The dive being built for the current file. Decoder.Read fills it through OnMesg, and
        ''' Import finishes it afterwards.
        ''' </summary>
        Dim TempDive As Logbook.Dive
        ''' <summary>
        ''' Builds the profile channels. The Record handler appends one sample per elapsed second,
        ''' which is why Import sets Interval to 1.
        ''' </summary>
        Dim ProfileB As New Logbook.ProfileBuilder
        ''' <summary>
        ''' UTC timestamp up to which samples exist. Zero means no Record has arrived yet for this
        ''' file.
        ''' </summary>
        Dim TimeStampOld As Long
        ''' <summary>
        ''' Last known heart rate, held and repeated into later samples until a newer value arrives.
        ''' </summary>
        Dim HeartR As Integer
        ''' <summary>
        ''' Pres1 to Pres3 hold the last pressure (field value / 100) for sensor slots 0, 1 and 2.
        ''' Each sample carries them forward.
        ''' </summary>
        Dim Pres1 As Single
        Dim Pres2 As Single
        Dim Pres3 As Single
        ''' <summary>
        ''' Index reused by the Event, TankUpdate, sensor and TankSummary handlers. It keeps its
        ''' value between messages, so a message that gives no index falls back to the previous one.
        ''' </summary>
        Dim TID As Integer
        ''' <summary>
        ''' Tank slot of the gas in use (0 = main gas). It is written into every sample's second
        ''' channel.
        ''' </summary>
        Dim TankID As Integer
        ''' <summary>
        ''' Maps a sensor ID to the order in which its sensor message arrived (the first is 0).
        ''' TankUpdate and TankSummary use it to find the slot.
        ''' </summary>
        Dim TankDict As New Dictionary(Of Long, Integer)
        ''' <summary>
        ''' Maps a gas message index to a tank slot: 0 for the main gas, n for TankList(n - 1). Only
        ''' enabled gases get an entry.
        ''' </summary>
        Dim GasDict As New Dictionary(Of Integer, Integer)
        ''' <summary>
        ''' Heart rate per second since the session start, taken from HRV messages. Import uses it
        ''' only when no Record carried a heart rate.
        ''' </summary>
        Dim HeartDict As New Dictionary(Of Long, Integer)
        ''' <summary>
        ''' Timestamp of the first HRV message that has both time fields; zero until then. Together
        ''' with EventTimestamp it links the beat clock to UTC.
        ''' </summary>
        Dim ExHRTimeS As Long
        ''' <summary>
        ''' Session start timestamp, used to measure HRV beats from the start of the dive.
        ''' </summary>
        Dim ActTimeS As Long
        Dim EventTimestamp As Long

        ''' <summary>
        ''' Adds one entry per import file in the same order, so a preview index equals the file
        ''' index that Import checks against m_PreviewListSel.
        ''' </summary>
        Public Overrides Sub CreatePreview()
            ClearPreview()
            For i = 0 To UBound(m_ImportFiles)
                m_ImportFile = m_ImportFiles(i)
                m_PreviewList.Add(Tools.File.FileOnly(m_ImportFile, True))
            Next
        End Sub

        ''' <summary>
        ''' For each selected file: resets the per-file state, lets the FIT decoder feed every
        ''' message to OnMesg, then finishes the profile and stores the dive.
        ''' </summary>
        Public Overrides Sub Import()
            Dim NumApp As Integer
            Dim DiveNR As Integer
            Dim Count As Integer
            Dim CountAll As Integer
            Dim connect As FileStream = Nothing
            Dim Decoder As New Dynastream.Fit.Decode
            Dim MesgBroadcaster As New Dynastream.Fit.MesgBroadcaster

            ' The decoder raises raw messages and the broadcaster passes each one to OnMesg during
            ' Decoder.Read, so all state is filled in by the time Read returns.
            AddHandler Decoder.MesgEvent, AddressOf MesgBroadcaster.OnMesg
            AddHandler MesgBroadcaster.MesgEvent, AddressOf OnMesg

            ClearDives()
            Count = 0
            NumApp = 0
            ' Total used by ImportProgress: every file, or only the selected ones.
            If m_ImportAll Then
                CountAll = m_ImportFiles.Length
            Else
                CountAll = m_PreviewListSel.Count
            End If

            For ImportNum = 0 To UBound(m_ImportFiles)
                ' m_PreviewListSel holds preview indexes, which match the file indexes (see
                ' CreatePreview).
                If m_PreviewListSel.Contains(ImportNum) Or m_ImportAll Then
                    Try
                        m_ImportFile = m_ImportFiles(ImportNum)
                        TempDive = New Logbook.Dive
                        ' Provisional number; when the dive goes into the table, the value
                        ' returned by AddDiveToTable replaces it.
                        DiveNR = GetLastDiveNumber() + 1
                        NumApp = NumApp + 1

                        TempDive.Number = DiveNR
                        TempDive.Computer = "Garmin Descent"
                        ' Clears all state that OnMesg shares, so pressures, heart rates and map
                        ' entries from the previous file can't leak in. Dictionary.Add on the maps
                        ' would also throw on a key left over from the last file.
                        ProfileB.Clear()
                        ProfileB.Interval = 1
                        ' Zero makes the first Record of this file start a new timeline instead of
                        ' filling the gap since the previous file.
                        TimeStampOld = 0
                        FileError = False
                        HeartR = 0
                        Pres1 = 0
                        Pres2 = 0
                        Pres3 = 0
                        TID = 0
                        TankID = 0
                        TankDict.Clear()
                        GasDict.Clear()
                        HeartDict.Clear()
                        ExHRTimeS = 0
                        ActTimeS = 0

                        ' Opened read-only and closed in the Finally block below.
                        connect = New FileStream(m_ImportFile, FileMode.Open, FileAccess.Read)

                        ' A file that passes the FIT and integrity checks is read normally.
                        ' Otherwise it is read normally when the decoder reports an invalid data
                        ' size, or in InvalidHeader mode. A decode error there is reported, but
                        ' the dive is still finished from whatever messages arrived before it.
                        If (Decoder.IsFIT(connect) And Decoder.CheckIntegrity(connect)) Then
                            Decoder.Read(connect)
                        Else
                            Try
                                If (Decoder.InvalidDataSize) Then
                                    Decoder.Read(connect)
                                Else
                                    Decoder.Read(connect, Dynastream.Fit.DecodeMode.InvalidHeader)
                                End If
                            Catch ex As Dynastream.Fit.FitException
                                RaiseEvent ImportError(ex.Message)
                            End Try
                        End If

                        ' Rejected files (wrong type or sub sport) are counted but neither stored
                        ' nor reported through ImportProgress.
                        If FileError = False Then
                            'Hr
                            If HeartDict.Count > 0 Then
                                'Fehlende Herzfrequenzen nachladen
                                ProfileB.CalcValues()
                                ' HRV heart rates fill the profile only when no Record gave one.
                                ' CalcValues runs first so that MaxHeartRate is current.
                                If ProfileB.MaxHeartRate = 0 Then
                                    ' Creates the heart-rate channel if it has no points, so there
                                    ' are positions to fill.
                                    If ProfileB.ProfilePoints(3) = 0 Then
                                        ProfileB.CreateEmptyProfile(3)
                                    End If
                                    ' Step-hold fill: each second takes the HRV value for that
                                    ' second, or keeps the previous one. Example: HeartDict {3:70,
                                    ' 6:72} gives 0 for seconds 0–2, 70 for 3–5 and 72 from 6 on.
                                    For i = 0 To ProfileB.ProfilePoints(3) - 1
                                        If HeartDict.ContainsKey(i) Then
                                            HeartR = HeartDict(i)
                                        End If
                                        ProfileB.SetHeartrate(CInt(i), HeartR)
                                    Next
                                End If
                            End If

                            ' Order matters: close the profile at zero depth and fix the leading
                            ' zero values before CalcValues, so the maxima and dive time reflect
                            ' the final samples.
                            ProfileB.EnsureZeroDepthEnd()
                            ProfileB.FixZeroValuesAtStart()
                            ProfileB.CalcValues()
                            TempDive.Depth = ProfileB.MaxDepth(True)
                            ' A BottomTime from the DiveSummary message wins; the profile dive
                            ' time is only a fallback.
                            If TempDive.Divetime = 0 Then TempDive.Divetime = ProfileB.DiveTime
                            TempDive.Watertemp = ProfileB.MinTemp(True)
                            TempDive.ProfileInt = ProfileB.Interval
                            ' Only channels that hold data are copied onto the dive.
                            If Not ProfileB.IsEmptyProfile(1) Then TempDive.Profile = ProfileB(1)
                            If Not ProfileB.IsEmptyProfile(2) Then TempDive.Profile2 = ProfileB(2)
                            If Not ProfileB.IsEmptyProfile(3) Then TempDive.Profile3 = ProfileB(3)
                            If Not ProfileB.IsEmptyProfile(4) Then TempDive.Profile4 = ProfileB(4)
                            If Not ProfileB.IsEmptyProfile(5) Then TempDive.Profile5 = ProfileB(5)
                            ' A CNS range from DiveSummary wins; otherwise the profile's range is
                            ' stored as "min-max".
                            If TempDive.CNS = "" Then TempDive.CNS = ProfileB.MinCNS & "-" & ProfileB.MaxCNS

                            If m_AddToList Then m_DiveList.Add(TempDive)
                            If m_AddToTable Then
                                ' In update mode each imported dive takes the next queued ID, and
                                ' that ID is removed so it isn't used twice.
                                If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                                    DiveNR = AddDiveToTable(TempDive, m_DiveTable, UpdateIDs(0))
                                    UpdateIDs.RemoveAt(0)
                                Else
                                    DiveNR = AddDiveToTable(TempDive, m_DiveTable)
                                End If
                            End If

                            Count = Count + 1
                            RaiseEvent ImportProgress(NumApp, DiveNR, Count, CountAll)
                        Else
                            Count = Count + 1
                        End If

                    Catch ex As Dynastream.Fit.FitException
                        ' Any failure is reported as an event, and the loop goes on with the next
                        ' file.
                        RaiseEvent ImportError("FitException: " & ex.Message)
                    Catch ex As Exception
                        RaiseEvent ImportError("Exception: " & ex.Message)
                    Finally
                        ' The stream is closed even when decoding or storing fails.
                        If connect IsNot Nothing Then
                            connect.Close()
                            connect.Dispose()
                        End If
                    End Try
                End If
            Next
        End Sub

        ''' <summary>
        ''' Dispatches each decoded message by its global number, filling TempDive, ProfileB and the
        ''' shared maps. Message order matters. FileID and Sport must come first for FileError to
        ''' gate the rest. Tank messages build GasDict before gas-switch Events use it. Sensor
        ''' messages build TankDict before TankUpdate and TankSummary. Session sets Divedate before
        ''' Activity shifts it.
        ''' </summary>
        Private Sub OnMesg(ByVal sender As Object, ByVal e As Dynastream.Fit.MesgEventArgs)
            Dim WaterType As Integer
            Dim Sport As Integer
            Dim SubSport As Integer
            Dim Tank As Logbook.Tank
            Dim Depth As Single
            Dim Temp As Single
            Dim ActivBottom As Boolean
            Dim NDL As Integer
            Dim TTS As Integer
            Dim DecoDepth As Integer
            Dim CnsLoad As Single
            Dim NumHRV As Integer
            Dim ActToLocTimeS As Long
            Dim ActBeatTimeS As Long
            Dim HeartRate As Integer

            Select Case e.mesg.Num
                'FileID
                Case 0
                    ' Any file type other than 4 rejects the file.
                    If e.mesg.GetField("Type").GetValue <> 4 Then FileError = True
                'TimeOffset
                Case 2
                    TimeOffset = e.mesg.GetField("TimeOffset").GetValue
                'SportMessage
                Case 12
                    ' Only these sub sports are accepted; 63 also sets SupplyType to 2.
                    Dim SportType As New List(Of Integer) From {53, 54, 55, 56, 57, 63}
                    Sport = e.mesg.GetField("Sport").GetValue
                    SubSport = e.mesg.GetField("SubSport").GetValue
                    If SubSport = 63 Then TempDive.SupplyType = 2
                    If SportType.Contains(SubSport) = False Then FileError = True
                'DiveSettings
                Case 258
                    If FileError Then Exit Select
                    WaterType = e.mesg.GetField("WaterType").GetValue
                    ' Water type 0 or 2 becomes Water 2, and 1 becomes Water 1. Other values leave
                    ' Water unchanged.
                    Select Case WaterType
                        Case 0, 2
                            TempDive.Water = 2
                        Case 1
                            TempDive.Water = 1
                    End Select
                'Tank
                Case 259
                    If FileError Then Exit Select
                    ' The gas at index 0 sets the dive's main O2/He and maps to slot 0. Each other
                    ' enabled gas (status 1 or 2) becomes an extra tank at its 1-based list
                    ' position. Example: enabled gases 0, 2 and 3 give GasDict {0:0, 2:1, 3:2}.
                    If e.mesg.GetField("MessageIndex").GetValue = 0 Then
                        If e.mesg.GetField("Status").GetValue = 1 OrElse e.mesg.GetField("Status").GetValue = 2 Then
                            TempDive.O2 = CDbl(e.mesg.GetField("OxygenContent").GetValue)
                            TempDive.He = CDbl(e.mesg.GetField("HeliumContent").GetValue)
                            GasDict.Add(0, 0)
                        End If
                    Else
                        If e.mesg.GetField("Status").GetValue = 1 OrElse e.mesg.GetField("Status").GetValue = 2 Then
                            Tank = New Logbook.Tank
                            Tank.O2 = CDbl(e.mesg.GetField("OxygenContent").GetValue)
                            Tank.He = CDbl(e.mesg.GetField("HeliumContent").GetValue)
                            TempDive.TankList.Add(Tank)
                            GasDict.Add(e.mesg.GetField("MessageIndex").GetValue, TempDive.TankList.Count)
                        End If
                    End If
                'Record
                Case 20
                    Dim ActTimeUTC As Long
                    If FileError Then Exit Select
                    ActTimeUTC = e.mesg.GetField("Timestamp").GetValue
                    ' The first Record seeds the timeline one second back, so it appends exactly
                    ' one sample.
                    If TimeStampOld = 0 Then TimeStampOld = ActTimeUTC - 1
                    ' The first altitude found is kept as value plus unit. Field 2 is checked
                    ' before field 78, so it wins when a record has both.
                    If e.mesg.HasField(2) Then
                        If TempDive.Altitude = "" Then TempDive.Altitude = e.mesg.GetField("Altitude").GetValue & e.mesg.GetField("Altitude").GetUnits
                    End If
                    If e.mesg.HasField(78) Then
                        If TempDive.Altitude = "" Then TempDive.Altitude = e.mesg.GetField("EnhancedAltitude").GetValue & e.mesg.GetField("EnhancedAltitude").GetUnits
                    End If

                    ' A missing field defaults to 0, except NDL, which defaults to 999.
                    If e.mesg.HasField(92) Then
                        Depth = e.mesg.GetField("Depth").GetValue
                    Else
                        Depth = 0
                    End If
                    If e.mesg.HasField(13) Then
                        Temp = e.mesg.GetField("Temperature").GetValue
                    Else
                        Temp = 0
                    End If
                    If e.mesg.HasField(96) Then
                        ' Seconds to minutes. Assigning the Double result to an Integer rounds to
                        ' the nearest even number, e.g. 90 s gives 1.5, which becomes 2.
                        NDL = CInt(e.mesg.GetField("NdlTime").GetValue) / 60
                    Else
                        NDL = 999
                    End If
                    If e.mesg.HasField(94) Then
                        TTS = CInt(e.mesg.GetField("NextStopTime").GetValue) / 60
                    Else
                        TTS = 0
                    End If
                    If e.mesg.HasField(93) Then
                        DecoDepth = e.mesg.GetField("NextStopDepth").GetValue
                    Else
                        DecoDepth = 0
                    End If
                    ' Not reset when absent, so the last heart rate is held for following records.
                    If e.mesg.HasField(3) Then HeartR = e.mesg.GetField("HeartRate").GetValue
                    If e.mesg.HasField(97) Then
                        CnsLoad = e.mesg.GetField("CnsLoad").GetValue
                    Else
                        CnsLoad = 0
                    End If

                    ' Any pending stop marks the sample as deco and flags the whole dive as a deco
                    ' dive.
                    If TTS > 0 OrElse DecoDepth > 0 Then
                        ActivBottom = True
                        TempDive.Deco = True
                    Else
                        ActivBottom = False
                    End If
                    ' Gap fill: one sample per second from TimeStampOld up to ActTimeUTC - 1, all
                    ' with this record's values. Example: old 1000, now 1003 gives three samples.
                    ' A repeated or earlier timestamp appends none.
                    While TimeStampOld < ActTimeUTC
                        ProfileB.Append1(Depth, ActivBottom, False, False, False, False)
                        ProfileB.Append2(Temp, Pres1, TankID, 0)
                        ProfileB.Append3(Pres2, Pres3, HeartR, 0)
                        ProfileB.Append4(NDL, TTS, DecoDepth)
                        ProfileB.Append5(0, 0, 0, 0, CnsLoad, 0)
                        TimeStampOld += 1
                    End While
                    TimeStampOld = ActTimeUTC

                'Event
                Case 21
                    If FileError = True Then Exit Select
                    ' Event 57 is a gas switch: its data holds the gas index, which GasDict turns
                    ' into TankID. An index without an entry (a disabled gas) leaves TankID
                    ' unchanged.
                    If e.mesg.HasField(0) AndAlso e.mesg.HasField(3) = True Then
                        Dim TankEvent As Integer = e.mesg.GetField("Event").GetValue
                        If TankEvent = 57 Then
                            TID = e.mesg.GetField("Data").GetValue
                            If GasDict.ContainsKey(TID) Then TankID = GasDict(TID) Else Exit Select
                        End If
                    End If

                'HRV-Daten
                Case 132
                    'Zeitstempel des Events
                    If e.mesg.HasField(253) AndAlso e.mesg.HasField(9) AndAlso ExHRTimeS = 0 Then
                        ' The first HRV message with both time fields fixes the reference pair.
                        ' Later messages are measured against it.
                        ExHRTimeS = e.mesg.GetField("Timestamp").GetValue
                        EventTimestamp = e.mesg.GetField("EventTimestamp").GetValue
                    End If
                    ' One message carries several beats; each is placed on its own second.
                    NumHRV = e.mesg.GetNumFieldValues("FilteredBpm")
                    For i = 0 To NumHRV - 1
                        ' The beat time comes out as (beat − EventTimestamp) + (ExHRTimeS −
                        ' ActTimeS), i.e. seconds since the session start. Example: ActTimeS 1000,
                        ' ExHRTimeS 1010, EventTimestamp 500, beat 503 gives 13. This holds only
                        ' if the Session message has already set ActTimeS.
                        ActToLocTimeS = ActTimeS - ExHRTimeS 'Zeitdifferenz Startzeit und Herzfrequenzmesssung
                        ActBeatTimeS = e.mesg.GetFieldValue("EventTimestamp", i) - ActToLocTimeS - EventTimestamp
                        HeartRate = e.mesg.GetFieldValue("FilteredBpm", i)
                        ' Beats before the session start are dropped, and for each second the
                        ' first beat's rate is kept.
                        If ActBeatTimeS >= 0 AndAlso (HeartDict.ContainsKey(ActBeatTimeS) = False) Then
                            HeartDict.Add(ActBeatTimeS, HeartRate)
                        End If
                    Next
                'DiveSummary
                Case 268
                    If FileError Then Exit Select
                    ' The surface interval (seconds) is formatted, and its presence marks the dive
                    ' as repetitive.
                    If e.mesg.HasField(4) Then TempDive.Surfint = Converter.Format.ToSurfaceInterval(TimeSpan.FromSeconds(e.mesg.GetField("SurfaceInterval").GetValue)) : TempDive.Rep = True

                    ' Setting CNS here stops Import from replacing it with the profile range.
                    If e.mesg.HasField(5) AndAlso e.mesg.HasField(6) Then TempDive.CNS = e.mesg.GetField("StartCns").GetValue & "-" & e.mesg.GetField("EndCns").GetValue

                    ' BottomTime seconds are rounded, then divided into minutes; e.g. 2730.4 gives
                    ' 2730, then 45.5.
                    If e.mesg.HasField(11) Then TempDive.Divetime = Math.Round(e.mesg.GetField("BottomTime").GetValue) / 60
                'TankUpdate
                Case 319
                    If FileError Then Exit Select
                    ' A known sensor ID gives the slot; an unknown one leaves TID from the
                    ' previous message. Only slots 0–2 are stored; pressures are field value /
                    ' 100.
                    Dim TankUpd As Long = e.mesg.GetField(0).GetValue
                    If TankDict.ContainsKey(TankUpd) Then TID = TankDict(TankUpd)
                    Select Case TID
                        Case 0
                            Pres1 = e.mesg.GetField(1).GetValue / 100
                        Case 1
                            Pres2 = e.mesg.GetField(1).GetValue / 100
                        Case 2
                            Pres3 = e.mesg.GetField(1).GetValue / 100
                    End Select
                    ' Resets TID to the main tank when it points past the tank list.
                    If TID > TempDive.TankList.Count Then TID = 0

                'Lap
                Case 19
                'Session
                Case 18
                    If FileError Then Exit Select
                    ActTimeS = e.mesg.GetField("StartTime").GetValue
                    ' Uses the library DateTime overload, so TimeOffset is not added here; the
                    ' Activity message later shifts the date to local time.
                    Dim StartTime As Dynastream.Fit.DateTime = e.mesg.TimestampToDateTime(e.mesg.GetField("StartTime").GetValue)
                    'Startzeit im Divedate speichern
                    Dim Startdate As Date = TimestampToDate(StartTime)
                    TempDive.Divedate = Startdate
                    'Entrytime speichern
                    TempDive.Entrytime = Converter.Format.ToEntrytime(Startdate)
                    ' Elapsed seconds, used to label Place with the end time of the dive.
                    Dim ActTimeLoc As Double = e.mesg.GetField("TotalElapsedTime").GetValue
                    'Startposition of end of dive
                    If ImportEndPos Then
                        ' Fields 38 and 39 hold the end position in semicircles; they are
                        ' converted to degrees before ParseLatLon.
                        If e.mesg.HasField(38) AndAlso e.mesg.HasField(39) Then
                            Dim Lat As Double = Converter.Geo.SemicirclesToDegree(e.mesg.GetField(38).GetValue)
                            Dim Lon As Double = Converter.Geo.SemicirclesToDegree(e.mesg.GetField(39).GetValue)
                            TempDive.Place = "Garmin " & Startdate.AddSeconds(ActTimeLoc).ToString
                            ParseLatLon(TempDive, Lat, Lon, AddToTable)
                        End If
                    End If

                    If ImportStartPos Then
                        If e.mesg.HasField(3) AndAlso e.mesg.HasField(4) Then
                            Dim Lat As Double = Converter.Geo.SemicirclesToDegree(e.mesg.GetField("StartPositionLat").GetValue)
                            Dim Lon As Double = Converter.Geo.SemicirclesToDegree(e.mesg.GetField("StartPositionLong").GetValue)
                            TempDive.Place = "Garmin " & Startdate.ToString
                            ParseLatLon(TempDive, Lat, Lon, AddToTable)
                        End If
                    End If
                'Activity
                Case 34
                    If FileError Then Exit Select
                    ' Local minus UTC timestamp gives the offset. Example: 43200 − 36000 shifts
                    ' the date by 7200 s. It relies on Session having set Divedate first; Place is
                    ' relabelled only if a position was found.
                    If e.mesg.HasField(253) AndAlso e.mesg.HasField(5) Then
                        TimeOffset = e.mesg.GetField("LocalTimestamp").GetValue - e.mesg.GetField("Timestamp").GetValue
                        TempDive.Divedate = TempDive.Divedate.AddSeconds(TimeOffset)
                        TempDive.Entrytime = Converter.Format.ToEntrytime(TempDive.Divedate)
                        If TempDive.Place <> "" Then TempDive.Place = "Garmin " & TempDive.Divedate.ToString
                    End If
                    ' Reassigned from its short date string, so only the date remains; the time of
                    ' day is kept in Entrytime.
                    TempDive.Divedate = TempDive.Divedate.ToShortDateString
                'Tank sensor
                Case 147
                    If FileError Then Exit Select
                    ' Only sensors with field 52 = 28 and field 3 = 1 are registered.
                    If e.mesg.HasField(52) AndAlso e.mesg.GetField(52).GetValue = 28 AndAlso e.mesg.GetField(3).GetValue = 1 Then
                        Dim SensorID As Long = e.mesg.GetField(0).GetValue
                        Dim SensorName As String = System.Text.Encoding.Default.GetString(e.mesg.GetField(2).GetValue)
                        Dim PresUnit As Integer = e.mesg.GetField(74).GetValue
                        ' Each registered sensor gets the next slot in arrival order. Slot 0 sets
                        ' the dive's own tank; slot n fills TankList(n − 1).
                        TankDict.Add(SensorID, TankDict.Count)
                        If TankDict.ContainsKey(SensorID) Then TID = TankDict(SensorID)
                        If TID = 0 Then
                            If e.mesg.HasField(75) AndAlso e.mesg.HasField(77) Then
                                ' With unit 0 the values go through ToBar/ToLiter; otherwise they
                                ' are taken as they are. The size field is divided by 10 in both
                                ' cases.
                                If PresUnit = 0 Then
                                    TempDive.PresW = Calculations.Units.ToBar(e.mesg.GetField(75).GetValue)
                                    TempDive.Tanksize = Calculations.Units.ToLiter(e.mesg.GetField(77).GetValue / 10, TempDive.PresW)
                                Else
                                    TempDive.PresW = Converter.Format.ToNumericDbl(e.mesg.GetField(75).GetValue)
                                    TempDive.Tanksize = e.mesg.GetField(77).GetValue / 10
                                End If
                            End If
                        Else
                            ' At most one tank is appended per message. If the list is still short
                            ' after that, the check below skips setting pressure and size.
                            If TempDive.TankList.Count < TID Then TempDive.TankList.Add(New Logbook.Tank(TID))
                            If TempDive.TankList.Count >= TID AndAlso e.mesg.HasField(75) AndAlso e.mesg.HasField(77) Then
                                If PresUnit = 0 Then
                                    TempDive.TankList(TID - 1).PresW = Calculations.Units.ToBar(e.mesg.GetField(75).GetValue)
                                    TempDive.TankList(TID - 1).Tanksize = Calculations.Units.ToLiter(e.mesg.GetField(77).GetValue / 10, TempDive.TankList(TID - 1).PresW)
                                Else
                                    TempDive.TankList(TID - 1).PresW = Converter.Format.ToNumericDbl(e.mesg.GetField(75).GetValue)
                                    TempDive.TankList(TID - 1).Tanksize = e.mesg.GetField(77).GetValue / 10
                                End If
                            End If
                        End If
                        ' Resets TID to the main tank when it points past the tank list.
                        If TID > TempDive.TankList.Count Then TID = 0
                    End If
                'TankSummary
                Case 323
                    If FileError Then Exit Select
                    ' Start and end pressure (field value / 100) go to the main tank for slot 0,
                    ' or to the matching TankList entry. An unknown sensor keeps the previous TID.
                    Dim TankSum As Long = e.mesg.GetField(0).GetValue
                    If TankDict.ContainsKey(TankSum) Then TID = TankDict(TankSum)
                    If TID > TempDive.TankList.Count Then TID = 0
                    If TID = 0 Then
                        TempDive.PresS = e.mesg.GetField(1).GetValue / 100
                        TempDive.PresE = e.mesg.GetField(2).GetValue / 100
                    ElseIf TempDive.TankList.Count >= TID Then
                        TempDive.TankList(TID - 1).PresS = e.mesg.GetField(1).GetValue / 100
                        TempDive.TankList(TID - 1).PresE = e.mesg.GetField(2).GetValue / 100
                    End If
                ' These message numbers are matched but ignored.
                Case 260, 261, 262
            End Select
        End Sub

        ''' <summary>
        ''' Counts the timestamp in seconds from 31 Dec 1989 UTC. TimeOffset is added only when it
        ''' is within ±43200 seconds (12 hours).
        ''' </summary>
        Private Function TimestampToDate(ByVal Timestamp As Double) As Date
            Dim BaseDate As Date = New Date(1989, 12, 31, 0, 0, 0, DateTimeKind.Utc)

            If Math.Abs(TimeOffset) <= 43200 Then
                Return BaseDate.AddSeconds(Timestamp).AddSeconds(TimeOffset)
            Else
                Return BaseDate.AddSeconds(Timestamp)
            End If
        End Function

        ''' <summary>
        ''' Returns the library's own conversion of the FIT timestamp; this overload is the one the
        ''' Session handler uses, so TimeOffset is not added.
        ''' </summary>
        Private Function TimestampToDate(ByVal Timestamp As Dynastream.Fit.DateTime) As Date
            Return Timestamp.GetDateTime
        End Function
    End Class
End Namespace
