' Imports dives from a pair of SharkPoint CSV exports: a dive summary file chosen by the user and
' an optional DiveProfiles.csv that shares its name prefix. FileOpened parses both and sets
' ProfileAvailable, and it must run before CreatePreview and Import, which read the parsed tables.
' CreatePreview lists one line per summary row. Import turns each selected row into a Dive and
' builds its profile from the profile rows whose dive number matches, then hands the dive to the
' list or table and raises ImportProgress.
Imports System.IO
Imports Alrevo.Calculations
Namespace Alrevo.Import
    Public Class SharkPoint
        Inherits ImportBase

        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        Public Event ImportError(ErrorMessage As String)

        ''' <summary>
        ''' Parsed summary table, looked up by row index and header name.
        ''' </summary>
        Private DivesCSV As CSV
        ''' <summary>
        ''' Parsed profile table; it is only used while ProfileAvailable is True.
        ''' </summary>
        Private ProfileCSV As CSV

        Private ProfileAvailable As Boolean

        Protected Overrides Sub FileOpened()
            Dim s As String
            s = m_ImportFile.Substring(0, m_ImportFile.LastIndexOf("_") + 1)
            DivesCSV = New CSV(m_ImportFile)
            DivesCSV.CSVtoArray()
            ' Header indexes must be filled before GetValue can look up columns by name.
            DivesCSV.FillHeaderIndizies()
            If File.Exists(s & "DiveProfiles.csv") Then
                ProfileCSV = New CSV(s & "DiveProfiles.csv")
                ' The profile file is parsed with CSVQuickParse, while the summary file is parsed
                ' with CSVtoArray.
                ProfileCSV.CSVQuickParse()
                ProfileCSV.FillHeaderIndizies()
                ProfileAvailable = True
            Else
                ProfileAvailable = False
            End If
        End Sub

        Public Overrides Sub CreatePreview()
            ClearPreview()
            ' Rows start at 1, so preview entry i - 1 stands for summary row i. Import relies on
            ' the same offset when checking the selection.
            For i = 1 To DivesCSV.RowCount - 1
                m_PreviewList.Add(DivesCSV.GetValue(i, "Dive Number") & " - " & DivesCSV.GetValue(i, "Dive Date"))
            Next
        End Sub

        Public Sub New()
        End Sub

        Public Overrides Sub Import()
            Dim DiveNumber, UWDiveNr, i, j As Integer
            Dim Dive As Logbook.Dive
            Dim ProfileBuilder As New Logbook.ProfileBuilder
            Dim dep, temp, pres As Single
            Dim interval As Integer
            Dim DiveDate As DateTime
            Dim DiveTime As New TimeSpan

            ClearDives()

            Dim ImportCounter = 0
            Dim FileCount As Integer
            If m_ImportAll Then
                ' Counts every summary row except row 0, matching the rows the loop visits.
                FileCount = DivesCSV.RowCount - 1
            Else
                FileCount = m_PreviewListSel.Count
            End If


            For i = 1 To DivesCSV.RowCount - 1
                ' i - 1 converts the table row back to the preview index.
                If m_PreviewListSel.Contains(i - 1) Or m_ImportAll Then
                    Dive = New Logbook.Dive
                    DiveNumber = GetLastDiveNumber() + 1
                    Dive.Number = DiveNumber

                    ' The file's own dive number is kept for matching profile rows and is reported
                    ' as ImportNr in progress events.
                    UWDiveNr = DivesCSV.GetValue(i, "Dive Number")
                    ' Any value containing "Yes" marks the dive as repetitive.
                    Dive.Rep = DivesCSV.GetValue(i, "Dive Repetitive").Contains("Yes")
                    Dive.Place = DivesCSV.GetValue(i, "Dive End Time") 'actually DiveLocation
                    Dive.Weather = DivesCSV.GetValue(i, "Dive Weather")
                    Dive.Surface = DivesCSV.GetValue(i, "Dive Sea")
                    Dive.UWCurrent = DivesCSV.GetValue(i, "Dive Current")
                    ' An unparsable date or start time falls back to the current moment.
                    If Not Date.TryParse(DivesCSV.GetValue(i, "Dive Date"), DiveDate) Then DiveDate = Now
                    Dive.Divedate = DiveDate
                    If Not Date.TryParse(DivesCSV.GetValue(i, "Dive Start Time"), DiveDate) Then DiveDate = Now
                    Dive.Entrytime = Converter.Format.ToShortTimeString(DiveDate)
                    ' Imperial exports are converted to bar, metres, Celsius and kilograms. Metric
                    ' values are taken as they are, with unparsable ones left as Nothing.
                    If m_ImperialUnits Then
                        Dive.PresS = Units.ToBar(Converter.Format.ToNumericDbl(DivesCSV.GetValue(i, "Dive Pressure In 1")))
                        Dive.PresE = Units.ToBar(Converter.Format.ToNumericDbl(DivesCSV.GetValue(i, "Dive Pressure Out 1")))
                        Dive.PresW = Units.ToBar(Converter.Format.ToNumericDbl(DivesCSV.GetValue(i, "Dive Tank Work 1")))
                        Dive.Depth = Units.ToMeter(Converter.Format.ToNumericDbl(DivesCSV.GetValue(i, "Dive Max. Depth")))
                        Dive.DepthAvg = Units.ToMeter(Converter.Format.ToNumericDbl(DivesCSV.GetValue(i, "Dive Avg. Depth")))
                        Dive.Airtemp = Units.ToCelsius(Converter.Format.ToNumericDbl(DivesCSV.GetValue(i, "Dive Air Temp.")))
                        Dive.Watertemp = Units.ToCelsius(Converter.Format.ToNumericDbl(DivesCSV.GetValue(i, "Dive On Depth Temp.")))
                        Dive.Weight = Units.ToKg(Converter.Format.ToNumericDbl(DivesCSV.GetValue(i, "Dive Weight")))
                    Else
                        Dive.PresS = Converter.Format.ToNothingOrDouble(DivesCSV.GetValue(i, "Dive Pressure In 1"))
                        Dive.PresE = Converter.Format.ToNothingOrDouble(DivesCSV.GetValue(i, "Dive Pressure Out 1"))
                        Dive.PresW = Converter.Format.ToNothingOrDouble(DivesCSV.GetValue(i, "Dive Tank Work 1"))
                        Dive.Depth = Converter.Format.ToNothingOrDouble(DivesCSV.GetValue(i, "Dive Max. Depth"))
                        Dive.DepthAvg = Converter.Format.ToNothingOrDouble(DivesCSV.GetValue(i, "Dive Avg. Depth"))
                        Dive.Airtemp = Converter.Format.ToNothingOrDouble(DivesCSV.GetValue(i, "Dive Air Temp."))
                        Dive.Watertemp = Converter.Format.ToNothingOrDouble(DivesCSV.GetValue(i, "Dive On Depth Temp."))
                        Dive.Weight = Converter.Format.ToNothingOrDouble(DivesCSV.GetValue(i, "Dive Weight"))
                    End If
                    ' TimeSpan.Parse throws on a malformed TBT. For example, 00:45:30 gives 45.5
                    ' total minutes.
                    DiveTime = TimeSpan.Parse(DivesCSV.GetValue(i, "Dive TBT"))
                    Dive.Divetime = DiveTime.TotalMinutes
                    ' "None" means no buddy. Two real buddies are joined as "A, B", and a lone
                    ' second buddy is used alone.
                    If Not DivesCSV.GetValue(i, "Dive Buddy 1") = "None" Then
                        Dive.Buddy = DivesCSV.GetValue(i, "Dive Buddy 1")
                    End If
                    If Not DivesCSV.GetValue(i, "Dive Buddy 2") = "None" Then
                        If String.IsNullOrEmpty(Dive.Buddy) Then
                            Dive.Buddy = DivesCSV.GetValue(i, "Dive Buddy 2")
                        Else
                            Dive.Buddy &= ", " & DivesCSV.GetValue(i, "Dive Buddy 2")
                        End If
                    End If
                    ' Surface interval is only copied when the export gives one rather than the
                    ' no-repetitive-dive text.
                    If Not DivesCSV.GetValue(i, "Dive S.I. Time") = "No repetitive dive" Then Dive.Surfint = DivesCSV.GetValue(i, "Dive S.I. Time")

                    If ProfileAvailable Then
                        ProfileBuilder.Clear()
                        ' The whole profile table is scanned for every dive, and only rows with
                        ' this dive number are used. CDbl throws if that column is not numeric.
                        For j = 1 To ProfileCSV.RowCount - 1
                            If CDbl(ProfileCSV.GetValue(j, "Profile Dive Number")) = UWDiveNr Then
                                If m_ImperialUnits Then
                                    dep = Units.ToMeter(Converter.Format.ToNumericDbl(ProfileCSV.GetValue(j, "Profile Depth")))
                                    temp = Units.ToCelsius(Converter.Format.ToNumericDbl(ProfileCSV.GetValue(j, "Profile Temperature")))
                                    pres = Units.ToBar(Converter.Format.ToNumericDbl(ProfileCSV.GetValue(j, "Profile Presssure")))
                                Else
                                    ' In metric mode, the strings are converted implicitly to
                                    ' Single.
                                    dep = ProfileCSV.GetValue(j, "Profile Depth")
                                    temp = ProfileCSV.GetValue(j, "Profile Temperature")
                                    pres = ProfileCSV.GetValue(j, "Profile Presssure")
                                End If
                                interval = ProfileCSV.GetValue(j, "Profile Time Frame")
                                ProfileBuilder.Append1(dep)
                                ' Temperature and pressure are appended as a pair only when
                                ' temperature is above 0, so samples reading 0 add nothing to the
                                ' second channel.
                                If temp > 0.0 Then ProfileBuilder.Append2(temp, pres)
                                ' The interval comes from the last matching row with a positive
                                ' time frame.
                                If interval > 0 Then ProfileBuilder.Interval = interval
                            End If
                        Next
                        ' A profile is stored only when the depth channel is longer than
                        ' BlockLength(1); otherwise the dive keeps no profile or profile interval.
                        If ProfileBuilder(1).Length > ProfileBuilder.BlockLength(1) Then
                            Dive.Profile = ProfileBuilder(1)
                            Dive.Profile2 = ProfileBuilder(2)
                            Dive.ProfileInt = ProfileBuilder.Interval
                        End If
                    End If

                    If m_AddToList Then m_DiveList.Add(Dive)
                    If m_AddToTable Then
                        ' Update IDs are consumed from the front, one per imported row, until the
                        ' list runs out.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            DiveNumber = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            DiveNumber = AddDiveToTable(Dive, m_DiveTable)
                        End If
                    End If

                    ImportCounter += 1

                    RaiseEvent ImportProgress(UWDiveNr, DiveNumber, ImportCounter, FileCount)
                End If
            Next
        End Sub

    End Class
End Namespace
