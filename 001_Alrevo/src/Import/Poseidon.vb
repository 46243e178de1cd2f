' Imports dive logs into logbook dives from a folder of CSV files, one file per dive.
' CreatePreview must run first: it fills m_ImportFiles from the folder in m_ImportFile and builds
' one date label per file. Import then walks the same array, taking either every file or the
' indices in m_PreviewListSel. Each CSV row carries a timestamp, a field ID and a value; MkPoint
' merges rows that share a timestamp into one sample, while a separate MkPoint collects the first
' nonzero value of each field. The samples are then replayed in time order with gaps filled from
' earlier values, and ProfileBuilder turns them into profiles and summary values.
Namespace Alrevo.Import
Public Class Poseidon
    Inherits ImportBase

    Sub New()
        m_DefaultPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Discovery\dive"
    End Sub
#Region "Enums..."
    ''' <summary>
    ''' One sample at one timestamp. A field that no row set stays 0, and the fill step in the outer
    ''' class later treats such zeros as missing.
    ''' </summary>
    Private Class MkPoint
        ''' <summary>
        ''' The numbers are the field IDs read from CSV column 1. SetValue handles only some of
        ''' them; any other ID, including values outside this list, is ignored.
        ''' </summary>
        Enum eFieldID
            Unknown = -1
            MouthPiecePosition = 0
            PowerOffEvent = 3
            BatteryState = 4
            PO2CellAvg1 = 6
            PO2CellAvg2 = 7
            Depth = 8
            MaxDepth = 9
            AscentDescentRate = 10
            AscentRateAlert = 11
            O2TankPressure = 13
            DiluentTankPressure = 14
            RemainingDiveTime1 = 16
            PO2Setpoint = 20
            EndOfO2Calibration = 22
            DecoTime = 25
            StartOfO2Calibration = 31
            RemainingDiveTime2 = 37
            WaterTemperature = 39
            PO2Cell1 = 250
            PO2Cell2 = 251
        End Enum
        Public Time As Integer
        Public Depth As Double
        ''' <summary>
        ''' Needed because Depth = 0 alone cannot tell a real zero reading from a timestamp that had
        ''' no depth row at all.
        ''' </summary>
        Public DepthIsZero As Boolean
        Public AscentWarning As Boolean
        Public PresO2 As Double
        Public PresDil As Double
        Public Setpoint As Double
        Public DecoTime As Double
        Public Temperature As Double
        Public PO21 As Double
        Public PO22 As Double

        Sub New()
        End Sub

        Sub New(TimeStamp As Integer, FieldID As eFieldID, Value As Double, ByRef FirstValues As MkPoint)
            Time = TimeStamp
            SetValue(FieldID, Value, FirstValues)
        End Sub

        ''' <summary>
        ''' Stores Value in the matching field. For most fields it also copies Value into
        ''' FirstValues while that field is still 0, so over a whole file FirstValues ends up
        ''' holding the first nonzero value of each field. AscentWarning is never copied, and the
        ''' unlisted IDs (battery, calibration, the single-cell PO2 IDs and others) are dropped.
        ''' </summary>
        Sub SetValue(FieldID As eFieldID, Value As Double, ByRef FirstValues As MkPoint)
            Select Case FieldID
                Case eFieldID.PO2CellAvg1
                    PO21 = Value
                    If FirstValues.PO21 = 0 AndAlso Value <> 0 Then
                        FirstValues.PO21 = Value
                    End If
                Case eFieldID.PO2CellAvg2
                    PO22 = Value
                    If FirstValues.PO22 = 0 AndAlso Value <> 0 Then
                        FirstValues.PO22 = Value
                    End If
                Case eFieldID.Depth
                    Depth = Value
                    If FirstValues.Depth = 0 AndAlso Value <> 0 Then
                        FirstValues.Depth = Value
                    End If
                    If Value = 0 Then DepthIsZero = True
                Case eFieldID.AscentRateAlert
                    AscentWarning = Converter.Format.ToBoolean(Value)
                Case eFieldID.O2TankPressure
                    PresO2 = Value
                    If FirstValues.PresO2 = 0 AndAlso Value <> 0 Then
                        FirstValues.PresO2 = Value
                    End If
                Case eFieldID.DiluentTankPressure
                    PresDil = Value
                    If FirstValues.PresDil = 0 AndAlso Value <> 0 Then
                        FirstValues.PresDil = Value
                    End If
                Case eFieldID.PO2Setpoint
                    Setpoint = Value
                    If FirstValues.Setpoint = 0 AndAlso Value <> 0 Then
                        FirstValues.Setpoint = Value
                    End If
                Case eFieldID.DecoTime
                    DecoTime = Value
                    If FirstValues.DecoTime = 0 AndAlso Value <> 0 Then
                        FirstValues.DecoTime = Value
                    End If
                Case eFieldID.WaterTemperature
                    Temperature = Value
                    If FirstValues.Temperature = 0 AndAlso Value <> 0 Then
                        FirstValues.Temperature = Value
                    End If
            End Select
        End Sub
    End Class

#End Region

    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)

    Public Overrides Sub CreatePreview()
        Dim FileName As String
        Dim Parts As String()
        Dim DateString As String
        Dim Dat As Date
        ClearPreview()
        ' Rebuilds the file list, so preview index n always matches m_ImportFiles(n). Import
        ' relies on this when it checks m_PreviewListSel.
        m_ImportFiles = IO.Directory.GetFiles(m_ImportFile, "*.csv")
        For n As Integer = 0 To UBound(m_ImportFiles)
            FileName = Tools.File.FileOnly(m_ImportFiles(n), True)
            Parts = FileName.Split("_"c)
            ' Expects at least four underscore-separated name parts, with part 2 as the date and
            ' part 3 as the time. A time such as 14-05-30 becomes 14:05:30. If parsing fails, the
            ' raw text is shown instead; a name with fewer parts is shown as it is.
            DateString = If(Parts.Length < 4, FileName, Parts(2) & " " & Parts(3).Replace("-", ":"))
            ' On success the label is reformatted with the current culture's date format.
            If Date.TryParse(DateString, Dat) Then DateString = Dat.ToString
            m_PreviewList.Add(DateString)
        Next
    End Sub

    Public Overrides Sub Import()
        Dim File As CSV
        Dim DatStr As String()
        Dim DiveDat As Date
        Dim Dive As Logbook.Dive
        Dim PB As New Logbook.ProfileBuilder
        Dim FNr, TNr, ANr, Count As Integer
        Dim TimeStamp, ObjectCount As Integer
        Dim Tank As Logbook.Tank
        Dim PointBefore, PointNow As MkPoint
        ' Keyed by timestamp so that iteration runs in ascending time, whatever the row order in
        ' the file.
        Dim Points As New SortedDictionary(Of Integer, MkPoint)

        ClearDives()
        Count = 0
        If m_ImportAll = True Then
            ObjectCount = m_ImportFiles.Length
        Else
            ObjectCount = m_PreviewListSel.Count
        End If

        For FNr = 0 To UBound(m_ImportFiles)
            If m_PreviewListSel.Contains(FNr) Or m_ImportAll Then
                Dive = New Logbook.Dive
                File = New CSV(m_ImportFiles(FNr))
                File.CSVQuickParse()
                ' Basisdaten erfassen ...

                DatStr = Tools.File.FileOnly(m_ImportFiles(FNr), True).Split("_"c)
                ' Uses the same file name rule as CreatePreview. If the name has fewer than four
                ' parts or the date does not parse, the current time is used instead.
                If DatStr.Length < 4 OrElse Not Date.TryParse(DatStr(2) & " " & DatStr(3).Replace("-", ":"), DiveDat) Then
                    DiveDat = Now
                End If

                ANr = FNr + 1
                ' Provisional number only. When the dive is added to the table, TNr is replaced by
                ' the number AddDiveToTable returns.
                TNr = GetLastDiveNumber() + 1
                Dive.Number = TNr
                ' Round-tripping through the short date string drops the time of day; the time is
                ' kept separately in Entrytime.
                Dive.Divedate = CDate(DiveDat.ToShortDateString)
                Dive.Entrytime = Converter.Format.ToEntrytime(DiveDat)
                Dive.Computer = "Poseidon MkVI"
                Dive.SupplyType = Logbook.eSupplyType.CCR                                    ' 2 := Rebreather
                Dive.O2 = 21

                'Profile ...
                PB.Clear()
                PB.Interval = 1
                Points.Clear()
                ' PointBefore is reset for each file and becomes the first-values collector passed
                ' to SetValue. PointNow holds the previous sample and starts as a blank point at
                ' time 0.
                PointBefore = New MkPoint
                PointNow = New MkPoint

                For NR As Integer = 0 To File.RowCount - 1
                    TimeStamp = CInt(File.CSVArray(0, NR))
                    ' Rows with a timestamp of 65531 or more are skipped. CInt and CDbl throw on
                    ' non-numeric cells, which ends the whole import.
                    If TimeStamp < 65531 Then
                        If Points.ContainsKey(TimeStamp) Then
                            Points(TimeStamp).SetValue(CType(CInt(File.CSVArray(1, NR)), MkPoint.eFieldID), CDbl(File.CSVArray(2, NR)), PointBefore)
                        Else
                            Points.Add(TimeStamp, New MkPoint(TimeStamp, CType(CInt(File.CSVArray(1, NR)), MkPoint.eFieldID), CDbl(File.CSVArray(2, NR)), PointBefore))
                        End If
                    End If
                Next
                For Each Point As KeyValuePair(Of Integer, MkPoint) In Points
                    Dim CurPoint As MkPoint = Point.Value
                    ' CurPoint is the same object as Point.Value. The values filled in here
                    ' therefore reach the profile and, through PointNow, the next iteration.
                    FillZeroValue(PointBefore, PointNow, CurPoint)
                    ' For example, with a previous time of 10 and a current time of 14, three
                    ' copies of the time-10 sample fill times 11 to 13. For the first sample the
                    ' previous point is the blank start point, so a first timestamp of 5 adds four
                    ' all-zero samples.
                    FillMissingPoints(PB, PointNow, Point.Value)
                    PointNow = Point.Value
                    AppendProfile(PB, Point.Value)
                Next

                PB.EnsureZeroDepthEnd()
                PB.CalcValues()
                Dive.Divetime = PB.DiveTime
                Dive.Depth = PB.MaxDepth(True)
                Dive.Watertemp = PB.MinTemp(True)
                Dive.PresS = PB.MaxPress1(True)
                Dive.PresE = PB.MinPress1(True)
                ' Dive-level start and end pressures come from the builder's first pressure
                ' channel; this tank takes the second.
                Tank = New Logbook.Tank(1, "", 100)
                Tank.Rebreather = True
                Tank.PresS = PB.MaxPress2(True)
                Tank.PresE = PB.MinPress2(True)
                Dive.TankList.Add(Tank)
                Dive.ProfileInt = PB.Interval
                Dive.Profile = PB(1)
                Dive.Profile2 = PB(2)
                Dive.Profile3 = PB(3)
                Dive.Profile4 = PB(4)
                Dive.Profile5 = PB(5)
                If m_AddToList = True Then m_DiveList.Add(Dive)
                If m_AddToTable = True Then
                    ' Update IDs are used up in order, one per imported dive. Once they run out,
                    ' later dives are added as new rows.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        TNr = ImportBase.AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        TNr = ImportBase.AddDiveToTable(Dive, m_DiveTable)
                    End If
                End If
                Count += 1
                ' ANr is the 1-based position of the file in m_ImportFiles; Count is the number of
                ' dives done so far out of ObjectCount.
                RaiseEvent ImportProgress(ANr, TNr, Count, ObjectCount)
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each handled field except AscentWarning, a zero in CurPoint is replaced by PrevPoint's
    ''' value, or by FirstPoint's first nonzero value when PrevPoint is zero too. For example, if
    ''' the samples are at times 1, 2 and 3, temperature appears first at time 2 as 18, and only
    ''' time 3 has another reading, then time 1 also gets 18. A zero DecoTime after a nonzero one
    ''' takes the earlier value. Depth checks DepthIsZero so that real zero readings are kept.
    ''' </summary>
    Private Sub FillZeroValue(ByRef FirstPoint As MkPoint, ByRef PrevPoint As MkPoint, ByRef CurPoint As MkPoint)
        With CurPoint
            If .DecoTime = 0 Then
                If PrevPoint.DecoTime = 0 Then
                    .DecoTime = FirstPoint.DecoTime
                Else
                    .DecoTime = PrevPoint.DecoTime
                End If
            End If
            If .Depth = 0 AndAlso .DepthIsZero = False Then
                If PrevPoint.Depth = 0 AndAlso PrevPoint.DepthIsZero = False Then
                    .Depth = FirstPoint.Depth
                Else
                    .Depth = PrevPoint.Depth
                    .DepthIsZero = PrevPoint.DepthIsZero
                End If
            End If
            If .PO21 = 0 Then
                If PrevPoint.PO21 = 0 Then
                    .PO21 = FirstPoint.PO21
                Else
                    .PO21 = PrevPoint.PO21
                End If
            End If
            If .PO22 = 0 Then
                If PrevPoint.PO22 = 0 Then
                    .PO22 = FirstPoint.PO22
                Else
                    .PO22 = PrevPoint.PO22
                End If
            End If
            If .PresDil = 0 Then
                If PrevPoint.PresDil = 0 Then
                    .PresDil = FirstPoint.PresDil
                Else
                    .PresDil = PrevPoint.PresDil
                End If
            End If
            If .PresO2 = 0 Then
                If PrevPoint.PresO2 = 0 Then
                    .PresO2 = FirstPoint.PresO2
                Else
                    .PresO2 = PrevPoint.PresO2
                End If
            End If
            If .Setpoint = 0 Then
                If PrevPoint.Setpoint = 0 Then
                    .Setpoint = FirstPoint.Setpoint
                Else
                    .Setpoint = PrevPoint.Setpoint
                End If
            End If
            If .Temperature = 0 Then
                If PrevPoint.Temperature = 0 Then
                    .Temperature = FirstPoint.Temperature
                Else
                    .Temperature = PrevPoint.Temperature
                End If
            End If
        End With
    End Sub

    Private Sub FillMissingPoints(ByRef ProfileB As Logbook.ProfileBuilder, PrevPoint As MkPoint, CurPoint As MkPoint)
        ' Only gaps wider than one interval and shorter than 1000 time units are padded. A
        ' repeated or backward timestamp adds nothing.
        If PrevPoint.Time + ProfileB.Interval < CurPoint.Time AndAlso
            CurPoint.Time > PrevPoint.Time AndAlso
            (CurPoint.Time - PrevPoint.Time) < 1000 Then ' Zwischenpunkte einfügen (für Buhlman!)
            For n As Integer = 1 To CurPoint.Time - PrevPoint.Time - 1
                AppendProfile(ProfileB, PrevPoint)
            Next
        End If
    End Sub

    Private Sub AppendProfile(ByRef ProfileB As Logbook.ProfileBuilder, CurPoint As MkPoint)
        With CurPoint
            ' Before appending, depth is divided by 2, temperature by 5, and both PO2 averages and
            ' the setpoint by 100.
            ProfileB.Append1(CSng(.Depth / 2), False, False, .AscentWarning, False, False) ' Empfindlichkeit verdoppeln
            ProfileB.Append2(CSng(.Temperature / 5), CSng(.PresDil), 0, 0)
            ProfileB.Append3(CSng(.PresO2), 0, 0, 0)
            ProfileB.Append4(CInt(.DecoTime))
            ProfileB.Append5(CSng(.PO21 / 100), CSng(.PO22 / 100), 0, 0, 0, CSng(.Setpoint / 100))
        End With
    End Sub

End Class
End Namespace
