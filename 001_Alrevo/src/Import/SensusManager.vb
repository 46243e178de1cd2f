' Turns a folder of Sensus .dat files, each read as an INI file, into logbook dives. CreatePreview
' must run first: it fills m_ImportFiles from the folder named by m_ImportFile and adds one
' preview line per file in the same order, so a selected preview index equals the file index that
' Import uses. Import builds a Dive from each selected file's GENERAL and EXTRA keys and reads its
' depth and temperature samples into a ProfileBuilder. When AdjustDepth is set, GetDepthAdjustment
' shifts those depths. The dive then goes to the list, the table or both, and ImportProgress is
' raised after each one.
Imports System.IO
Imports Alrevo.Calculations
Namespace Alrevo.Import

    Public Class SensusManager
        Inherits ImportBase

        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        Public Event ImportError(ErrorMessage As String)
        Private m_DeviceIDToComments As Boolean = False
        Private m_FileIDToComments As Boolean = m_FileIDToComments

        Private m_AdjustDepth As Boolean = True

        ''' <summary>
        ''' When True, Import appends a "Device ID:" line holding the GENERAL ID key to the dive
        ''' comments.
        ''' </summary>
        Public Property DeviceIDToComments As Boolean
            Get
                Return m_DeviceIDToComments
            End Get
            Set(value As Boolean)
                m_DeviceIDToComments = value
            End Set
        End Property

        ''' <summary>
        ''' When True, Import appends a "File ID:" line holding the source file name to the dive
        ''' comments.
        ''' </summary>
        Public Property FileIDToComments As Boolean
            Get
                Return m_FileIDToComments
            End Get
            Set(value As Boolean)
                m_FileIDToComments = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True; when False, no altitude or water-type shift is added to the sampled
        ''' depths.
        ''' </summary>
        Public Property AdjustDepth As Boolean
            Get
                Return m_AdjustDepth
            End Get
            Set(value As Boolean)
                m_AdjustDepth = value
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Overrides Sub CreatePreview()
            ClearPreview()
            Dim IniF As Tools.IniFile
            Dim i As Integer
            ' m_ImportFile is treated as a folder here. Each .dat file in it becomes one
            ' candidate, and Import later walks this same array by index.
            m_ImportFiles = Directory.GetFiles(m_ImportFile, "*.dat")
            Dim s As String
            Dim fn As Double
            For i = 0 To UBound(m_ImportFiles)
                IniF = New Tools.IniFile(m_ImportFiles(i))
                s = Tools.File.FileOnly(m_ImportFiles(i), True)
                ' A numeric file name is read as a device time in seconds and is later offset
                ' against SENSUSTIME.
                If IsNumeric(s) Then fn = s
                Dim fStartTime As Integer = IniF.GetInteger("GENERAL", "SENSUSTIME")
                Dim sTime As Date
                If Date.TryParse(IniF.GetString("GENERAL", "SYSTEMTIME"), sTime) Then
                    ' The start time is SYSTEMTIME moved by the file's time minus SENSUSTIME. For
                    ' example, SYSTEMTIME 14:00:00, SENSUSTIME 100000 and file 96400 give -3600 s,
                    ' so 13:00:00.
                    sTime = sTime.AddSeconds(fn - fStartTime)
                    s = sTime.ToShortDateString & " " & Converter.Format.ToShortTimeString(sTime)
                End If
                ' When SYSTEMTIME does not parse, the preview line is just the file name.
                m_PreviewList.Add(s)
            Next
        End Sub

        Public Overrides Sub Import()
            Dim IniF As Tools.IniFile
            Dim ProfileBuilder As New Logbook.ProfileBuilder
            Dim Dive As Logbook.Dive
            Dim i, j, LoopI, DiveNumber As Integer
            Dim fn As Double
            ClearDives()
            Dim ImportCounter = 0
            Dim FileCount As Integer
            ' FileCount is only the total reported in ImportProgress; the loop below still scans
            ' every file.
            If m_ImportAll Then
                FileCount = m_ImportFiles.Length
            Else
                FileCount = m_PreviewListSel.Count
            End If
            Dim Data, s As String
            Dim ts As Double
            For LoopI = 0 To UBound(m_ImportFiles)
                ' LoopI matches the preview index, because both lists are built from m_ImportFiles
                ' in the same order.
                If m_PreviewListSel.Contains(LoopI) Or m_ImportAll Then
                    IniF = New Tools.IniFile(m_ImportFiles(LoopI))
                    Dive = New Logbook.Dive

                    ' A number is taken before each dive, so consecutive imports get increasing
                    ' numbers as long as GetLastDiveNumber sees the dives added earlier.
                    DiveNumber = GetLastDiveNumber() + 1
                    Dive.Number = DiveNumber
                    ' i is the one-based file position reported as ImportNr in ImportProgress.
                    i = LoopI + 1
                    s = Tools.File.FileOnly(m_ImportFiles(LoopI), True)
                    If IsNumeric(s) Then fn = s
                    Dim fStartTime As Integer = IniF.GetInteger("GENERAL", "SENSUSTIME")
                    Dim sTime As Date
                    If Date.TryParse(IniF.GetString("GENERAL", "SYSTEMTIME"), sTime) Then
                        sTime = sTime.AddSeconds(fn - fStartTime)
                        Dive.Divedate = sTime.ToShortDateString
                        Dive.Entrytime = Converter.Format.ToEntrytime(sTime)
                    Else
                        Dive.Divedate = Now.ToShortDateString
                        Dive.Entrytime = Converter.Format.ToEntrytime(Now)
                    End If
                    Dive.Place = IniF.GetString("EXTRA", "SITE")
                    Dive.Buddy = IniF.GetString("EXTRA", "BUDDY")
                    Dive.Altitude = IniF.GetString("EXTRA", "ALTITUDE")
                    Dim DiveLocationAltitude As Double
                    Dive.ProfileInt = IniF.GetInteger("GENERAL", "SAMPLE")
                    ' A non-numeric ALTITUDE counts as 0, which makes GetDepthAdjustment return 0.
                    If IsNumeric(Dive.Altitude) Then
                        DiveLocationAltitude = CDbl(Dive.Altitude)
                    Else
                        DiveLocationAltitude = 0.0
                    End If

                    ' Imperial tank pressures are converted to bar only when numeric; anything
                    ' else goes through ToNothingOrDouble like metric input.
                    If m_ImperialUnits AndAlso IsNumeric(IniF.GetString("EXTRA", "TANKIN")) Then
                        Dive.PresS = Units.ToBar(Converter.Format.ToNumericDbl(IniF.GetString("EXTRA", "TANKIN")))
                    Else
                        Dive.PresS = Converter.Format.ToNothingOrDouble(IniF.GetString("EXTRA", "TANKIN"))
                    End If
                    If m_ImperialUnits AndAlso IsNumeric(IniF.GetString("EXTRA", "TANKOUT")) Then
                        Dive.PresE = Units.ToBar(Converter.Format.ToNumericDbl(IniF.GetString(
                        "EXTRA", "TANKOUT")))
                    Else
                        Dive.PresE = Converter.Format.ToNothingOrDouble(IniF.GetString(
                        "EXTRA", "TANKOUT"))
                    End If

                    '===== Datenpunkte =====
                    ts = IniF.GetInteger("GENERAL", "DATAPOINTS")
                    ts = ts * IniF.GetInteger("GENERAL", "SAMPLE")
                    ' Dive time is sample count times sample interval in seconds, rounded to
                    ' minutes. For example, 300 points at 10 s give 3000 s, which is 50 minutes.
                    Dive.Divetime = Math.Round(ts / 60)

                    Dim sCom As String
                    sCom = IniF.GetString("EXTRA", "COMMENTS")
                    ' Doubled quotes collapse to single quotes first. Then runs of one, two or
                    ' three commas between quoted parts become one, two or three line breaks, so a
                    ' stored a","b ends up as a and b on separate lines.
                    sCom = Replace(sCom, """""", """")
                    sCom = Replace(sCom, """,""", Chr(13) & Chr(10))
                    sCom = Replace(sCom, """,,""", Chr(13) & Chr(10) & Chr(13) & Chr(10))
                    sCom = Replace(sCom, """,,,""", Chr(13) & Chr(10) & Chr(13) & Chr(10) & Chr(13) & Chr(10))
                    If m_DeviceIDToComments Then sCom &= Chr(13) & Chr(10) & "Device ID: " & IniF.GetString("GENERAL", "ID")
                    If m_FileIDToComments Then sCom &= Chr(13) & Chr(10) & "File ID: " & Tools.File.FileOnly(m_ImportFiles(LoopI))
                    Dive.Comments = sCom

                    Dim WaterType As Logbook.eWaterType
                    ' A missing SEAWATER key defaults to 2. Only the value 1 means salt water; any
                    ' other value is treated as fresh water.
                    If IniF.GetInteger("EXTRA", "SEAWATER", 2) = 1 Then
                        Dive.Water = 1
                        WaterType = Logbook.eWaterType.Salt
                    Else
                        Dive.Water = 2
                        WaterType = Logbook.eWaterType.Fresh
                    End If
                    ' The model is picked from the first two characters of the ID. An ID shorter
                    ' than two characters makes Substring throw.
                    Select Case IniF.GetString("GENERAL", "ID").Substring(0, 2)
                        Case "SP"
                            Dive.Computer = "Sensus Pro"
                        Case "SU"
                            Dive.Computer = "Sensus Ultra"
                        Case Else
                            Dive.Computer = "Sensus"
                    End Select

                    '===== Wasserdruck Anpassung =====
                    Dim DepthAdjustment As Double
                    ' Computed once per dive and added to every depth sample below.
                    If m_AdjustDepth Then DepthAdjustment = GetDepthAdjustment(DiveLocationAltitude, WaterType) Else DepthAdjustment = 0.0

                    ProfileBuilder.Clear()

                    If Dive.Computer = "Sensus Ultra" Then
                        ' Each sample is keyed by its elapsed seconds as a ten-digit number. With
                        ' SAMPLE 10, j = 3 reads key 0000000030. The first space-separated field
                        ' is the pressure reading and the second is temperature.
                        For j = 0 To IniF.GetInteger("GENERAL", "DATAPOINTS") - 1
                            'In die Liste setzen
                            Data = IniF.GetString("ULTRA", (Dive.ProfileInt.Value * j
                                ).ToString("0000000000"))
                            Dim ss() = Data.Split(" ")

                            If Dive.Water = 1 Then ''Wert
                                ' Example: a salt-water reading of 2030 gives (2030 - 1020) /
                                ' 101.396 ≈ 9.96 m. The fresh-water divisor gives about 10.26 m.
                                ts = (CDbl(ss(0)) - 1020.0) / 101.396
                            ElseIf Dive.Water = 2 Then
                                ts = (CDbl(ss(0)) - 1020.0) / 98.44
                            End If

                            ts = ts + DepthAdjustment
                            ' Readings at or near the surface that come out negative are clamped
                            ' to 0.
                            If ts < 0.0 Then ts = 0.0
                            ProfileBuilder.Append1(ts)

                            ''Temperatur im Wasser Wert:
                            ts = CDbl(ss(1)) / 100.0 - 273.15 ''Kelvin in Celsius
                            ' For example, a raw 29315 gives 293.15 - 273.15 = 20.0 °C.
                            ProfileBuilder.Append2(ts)
                        Next
                    Else
                        For j = 0 To IniF.GetInteger("GENERAL", "DATAPOINTS") - 1
                            'In die Liste setzen
                            Data = IniF.GetString("DATA", (Dive.ProfileInt.Value * j
                                ).ToString("0000000000"))
                            Dim ss() = Data.Split(" ")
                            ' Other models store a depth value minus ALTCORR. It is scaled by 1.03
                            ' for fresh water and converted with Units.ToMeter before the
                            ' adjustment is added.
                            ts = CDbl(ss(0)) - IniF.GetInteger("GENERAL", "ALTCORR")
                            If Dive.Water = 2 Then ts = ts * 1.03
                            ts = Units.ToMeter(ts)
                            ts = ts + DepthAdjustment
                            If ts < 0.0 Then ts = 0.0
                            ProfileBuilder.Append1(ts)

                            ''Temperatur im Wasser Wert:
                            ts = CDbl(ss(1))
                            ts = Units.ToCelsius(ts)
                            ProfileBuilder.Append2(ts)
                        Next
                    End If

                    ' CalcValues must run before the profiles, MaxDepth and MinTemp are read.
                    ProfileBuilder.CalcValues()
                    Dive.Profile = ProfileBuilder(1)
                    Dive.Profile2 = ProfileBuilder(2)

                    Dive.Depth = ProfileBuilder.MaxDepth()
                    ' Water temperature is the lowest sampled temperature, not an average.
                    Dive.Watertemp = ProfileBuilder.MinTemp

                    If m_AddToList Then m_DiveList.Add(Dive)

                    If m_AddToTable Then
                        ' In update mode, each imported dive consumes the next ID from the front
                        ' of UpdateIDs, so IDs pair with dives in file order. Once the list is
                        ' empty, dives are added as new rows.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            DiveNumber = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            DiveNumber = AddDiveToTable(Dive, m_DiveTable)
                        End If
                    End If

                    ImportCounter += 1
                    ' DiveNumber here is the value AddDiveToTable returned when the table is used;
                    ' otherwise it is the number assigned above.
                    RaiseEvent ImportProgress(i, DiveNumber, ImportCounter, FileCount)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Converts altitude to a depth offset in metres through an exponential pressure curve,
        ''' then reduces it by a factor of 0.975 for fresh water. At 0 the result is 0. At 10000 it
        ''' is about (1013.25 - 697.1) × 0.00994 ≈ 3.14 m in salt water and about 3.06 m in fresh
        ''' water.
        ''' </summary>
        Private Function GetDepthAdjustment(AltitudeInFeet As Double, WaterType As Logbook.eWaterType) As Double
            Dim pres As Double = (2.7182818 ^ (AltitudeInFeet * -0.0000374)) * 1013.25
            Dim ret As Double = (1013.25 - pres) * 0.009939562317

            'Correct pressure-effected depth for water type (pressure-effected depth/water density)
            If WaterType = Logbook.eWaterType.Fresh Then ret *= 0.975

            Return ret
        End Function

    End Class
End Namespace
