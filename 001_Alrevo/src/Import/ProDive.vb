' Imports dive records from an Access database in one of two layouts, chosen by file name: names
' ending in "pdl" are read as ProDive and any other as ProLink. CreatePreview must run first,
' because it stores the format and the logbook query in SQLstr and fills the preview list. Import
' then calls one of two routines that rerun that same query, build a Dive and its profile (through
' ProfileBuilder) from each selected row, and add it to the dive list and/or dive table.
' ImportProgress is raised after each dive, and ImportError when the database cannot be opened.
Imports Alrevo.Logbook
Imports Alrevo.Converter

Namespace Alrevo.Import
Public Class ProDive
    Inherits ImportBase

    Public Delegate Sub ImportErrorEventHandler(ByVal ErrorMessage As String)
    ''' <summary>
    ''' ImportNr is the 1-based row position in the logbook query, AsNr is the dive number from
    ''' AddDiveToTable (or the computed next number when not added to a table), and CurCount of
    ''' Count is progress so far.
    ''' </summary>
    Public Delegate Sub ImportProgressEventHandler(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)

    Public Enum eFileFormat
        ProDive
        ProLink
    End Enum

    Public Event ImportProgress As ImportProgressEventHandler
    Public Event ImportError As ImportErrorEventHandler

    ''' <summary>
    ''' Shared between CreatePreview and the import routines, so preview row i and import row i are
    ''' the same record; m_PreviewListSel relies on that order.
    ''' </summary>
    Private SQLstr As String
    ''' <summary>
    ''' Holds ProDive, the first enum member, until CreatePreview sets it from the file name.
    ''' </summary>
    Private m_FileFormat As eFileFormat

    Public ReadOnly Property FileFormat() As eFileFormat
        Get
            Return m_FileFormat
        End Get
    End Property

    Public Overrides Sub CreatePreview()
        Dim DBDMC As New DBConn
        ' The preview is cleared before opening, so a failed open leaves an empty list rather than
        ' stale entries.
        ClearPreview()
        DBDMC.DBType = DBConn.DBTypes.AccessDB
        DBDMC.DBFile = m_ImportFile
        If DBDMC.OpenDB = False Then
            RaiseEvent ImportError("Error opening import database!")
        Else
            Try
                ' The test is case-insensitive and has no dot, so any name whose last three
                ' letters are "pdl" counts.
                If m_ImportFile.ToLower.EndsWith("pdl") Then
                    m_FileFormat = eFileFormat.ProDive

                    ' Left joins keep dives that have no site, location or notes; ORDER BY LOGNUM
                    ' fixes the row order that the import depends on.
                    SQLstr = "SELECT DIVE.*, NOTES.NOTES, LOCATION.NAME, SITE.NAME "
                    SQLstr &= "FROM ((DIVE LEFT JOIN SITE ON DIVE.SITEID = SITE.ID) LEFT JOIN LOCATION ON DIVE.LOCATIONID = LOCATION.ID) LEFT JOIN NOTES ON DIVE.ID = NOTES.DIVEID "
                    SQLstr &= "ORDER BY DIVE.LOGNUM"
                    DBDMC.LoadData(SQLstr, "Logbook")
                    For Each dRow As DataRow In DBDMC.DBTable.Rows
                        m_PreviewList.Add(Format.ToNormalString(dRow("LOGNUM")) & " - " & Format.ToDateString(dRow("START")))
                    Next
                Else
                    m_FileFormat = eFileFormat.ProLink
                    SQLstr = "SELECT * FROM main ORDER BY StartDate"
                    DBDMC.LoadData(SQLstr, "Logbook")
                    For Each dRow As DataRow In DBDMC.DBTable.Rows
                        m_PreviewList.Add(Format.ToNormalString(dRow("DiveID")) & " - " & Format.ToDateString(dRow("StartDate")))
                    Next
                End If
            Catch ex As Exception
                ' Any load failure is reported here, and the database is still closed below.
                RaiseEvent ImportError("Error opening Delta P logbook file.")
            End Try
            DBDMC.CloseDB()
        End If

    End Sub

    ''' <summary>
    ''' SQLstr is set only by CreatePreview, so that call has to come first.
    ''' </summary>
    Public Overrides Sub Import()
        If m_FileFormat = eFileFormat.ProDive Then
            ImportProDive()
        Else
            ImportProLink()
        End If
    End Sub

    Private Sub ImportProDive()
        Dim asvNr, DiveID, count, max As Integer
        Dim DBDMC As New DBConn
        Dim Dt As DataTable
        Dim DR As DataRow
        Dim i As Integer
        Dim CurDive As Dive
        Dim C2, ProfileSQL As String
        Dim PBuilder As New ProfileBuilder
        Dim LastDepth As Single
        Dim RNR As DataRow

        DBDMC.DBType = DBConn.DBTypes.AccessDB
        DBDMC.DBFile = m_ImportFile
        If DBDMC.OpenDB = False Then
            RaiseEvent ImportError("Error opening import database!")
        Else
            DBDMC.LoadData(SQLstr, "Logbook")
            Dt = DBDMC.DBTable
            i = 0
            count = 0
            ' max is the total shown in progress events: all rows, or the number of selected
            ' preview indices.
            If m_ImportAll = True Then max = Dt.Rows.Count Else max = m_PreviewListSel.Count
            For Each DR In Dt.Rows
                ' i is the row position, matched against the selected preview indices.
                If m_PreviewListSel.Contains(i) Or m_ImportAll = True Then
                    CurDive = New Dive
                    ' Each dive gets the number after the current last dive number.
                    DiveID = GetLastDiveNumber() + 1
                    CurDive.Number = DiveID
                    asvNr = i + 1
                    CurDive.Divedate = Format.ToDateString(DR("START"))
                    CurDive.Entrytime = Format.ToEntrytime(DR("START"))
                    ' DURATION is taken as minutes; it is multiplied by 60 further down to get
                    ' seconds.
                    CurDive.Divetime = DR("DURATION")
                    CurDive.Place = Format.ToNormalString(DR("SITE.NAME"))
                    CurDive.Comments = Format.ToNormalString(DR("NOTES"))
                    CurDive.Computer = "VR3"
                    AssignLocation(CurDive, Format.ToNormalString(DR("LOCATION.NAME")))
                    If ImperialUnits = False Then
                        ' In metric mode MAXDEPTH is stored in tenths, so 253 becomes 25.3;
                        ' otherwise the raw value goes through ToMeter without that scaling.
                        CurDive.Depth = DR("MAXDEPTH") / 10
                    Else
                        CurDive.Depth = Calculations.Units.ToMeter(CSng(DR("MAXDEPTH")))
                    End If
                    CurDive.Buddy = Format.ToNormalString(DR("BUDDY1"))
                    C2 = Format.ToNormalString(DR("BUDDY2"))
                    If C2 <> "<none>" Then CurDive.Buddy = CurDive.Buddy & ", " & C2
                    PBuilder.Clear()
                    Dim gases As String = ""
                    Dim tmpInt As Integer = 0
                    ProfileSQL = "SELECT PROFILE.*, GAS.NAME FROM PROFILE INNER JOIN GAS ON PROFILE.GASID = GAS.ID "
                    ' Single quotes in the ID are doubled so the value cannot end the SQL literal.
                    ProfileSQL &= "WHERE (((PROFILE.DIVEID)='" & DR("ID").ToString().Replace("'", "''") & "')) ORDER BY PROFILE.PTIME"
                    DBDMC.LoadData(ProfileSQL, "Profile")
                    ' At least two samples are needed to derive the interval; with fewer, the dive
                    ' gets no profile, gas list or interval.
                    If DBDMC.DBTable.Rows.Count > 1 Then
                        ' The sample interval is the PTIME gap between the first two samples.
                        tmpInt = DBDMC.DBTable.Rows(1).Item("PTIME") - DBDMC.DBTable.Rows(0).Item("PTIME")
                        If tmpInt = 0 Then
                            ' When the first two samples share a time, the interval is the
                            ' duration spread over the samples: 40 minutes and 480 rows give 2400
                            ' / 480 = 5, rounded to an Integer.
                            tmpInt = (DR("DURATION") * 60) / DBDMC.DBTable.Rows.Count
                        End If

                        For Each RNR In DBDMC.DBTable.Rows
                            If ImperialUnits = False Then
                                LastDepth = RNR("DEPTH") / 10
                            Else
                                LastDepth = Calculations.Units.ToMeter(CSng(RNR("DEPTH")))
                            End If
                            PBuilder.Append1(LastDepth)
                            ' Each gas name is added once, one per line, in the order it first
                            ' appears in the profile.
                            If InStr(1, gases, RNR("NAME")) = 0 Then gases = gases & RNR("NAME") & vbNewLine
                        Next

                        CurDive.Gas = gases
                        CurDive.ProfileInt = tmpInt
                        CurDive.Profile = PBuilder.Profile(1)
                    End If
                    If m_AddToList = True Then m_DiveList.Add(CurDive)
                    If m_AddToTable = True Then
                        ' Update IDs are used front-first, one per dive; once they run out,
                        ' further dives are added as new rows.
                        If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then
                            DiveID = AddDiveToTable(CurDive, m_DiveTable, UpdateIDs.Item(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            DiveID = AddDiveToTable(CurDive, m_DiveTable)
                        End If
                    End If
                    count += 1
                    RaiseEvent ImportProgress(asvNr, DiveID, count, max)
                End If
                i += 1
            Next
            DBDMC.CloseDB()
        End If
    End Sub

    ''' <summary>
    ''' Maps ProLink rows onto Dive objects, loading tanks from the Gas table and the profile from
    ''' the Profile table or, failing that, from a text file.
    ''' </summary>
    Private Sub ImportProLink()
        Dim asvNr, DiveID, count, max As Integer
        Dim DBDMC As New DBConn
        Dim Dt As DataTable
        Dim DR As DataRow
        Dim i As Integer
        Dim CurDive As Dive
        Dim C2, SubSQL As String
        Dim PBuilder As New ProfileBuilder
        Dim DRow As DataRow
        Dim CurTank As Tank
        Dim HeIndex As New List(Of Integer)

        ' Per-sample values for the profile builder; they keep their last value when a text-file
        ' field is not numeric.
        Dim t0, t1, t2, t4 As Single
        Dim t26 As Boolean
        Dim t21 As Integer
        Dim t22 As Integer

        DBDMC.DBType = DBConn.DBTypes.AccessDB
        DBDMC.DBFile = m_ImportFile
        If DBDMC.OpenDB = False Then
            RaiseEvent ImportError("Error opening import database!")
        Else
            ' The Finally below closes the database even if a row throws, but the exception still
            ' propagates to the caller.
            Try
            DBDMC.LoadData(SQLstr, "Logbook")
            Dt = DBDMC.DBTable
            i = 0
            count = 0
            If m_ImportAll = True Then max = Dt.Rows.Count Else max = m_PreviewListSel.Count
            For Each DR In Dt.Rows
                If m_PreviewListSel.Contains(i) Or m_ImportAll = True Then
                    CurDive = New Dive

                    DiveID = GetLastDiveNumber() + 1
                    CurDive.Number = DiveID
                    asvNr = i + 1
                    CurDive.Divedate = Format.ToDateString(DR("StartDate"))
                    CurDive.Entrytime = Format.ToEntrytime(DR("StartDate"))
                    ' This depth is replaced by the profile's maximum when a table profile is
                    ' found.
                    CurDive.Depth = Format.ToComma(DR("MaxDepth"))
                    CurDive.Place = Format.ToNormalString(DR("Department"))
                    CurDive.Weather = Format.ToNormalString(DR("Weather"))
                    CurDive.Divesuit = Format.ToNormalString(DR("Suit"))
                    CurDive.Watertemp = Format.ToNothingOrDouble(DR("Temperature"))
                    CurDive.Computer = "VR3"
                    CurDive.ProfileInt = Format.ToNothingOrInteger(DR("Interval"))
                    C2 = Format.ToNormalString(DR("DURATION"))
                    Dim DurParts = C2.Split(":"c)
                    ' TimeSpan takes (hours, minutes, seconds), so the text is read as
                    ' minutes:seconds. "45:20" gives 45.33 minutes, stored as 45. An empty value or
                    ' one without a colon leaves the dive time at 0.
                    If DurParts.Length > 1 Then CurDive.Divetime = CInt(New TimeSpan(0, DurParts(0), DurParts(1)).TotalMinutes)
                    AssignLocation(CurDive, Format.ToNormalString(DR("Site")))

                    ' Both note fields are merged into Comments, each under its own heading.
                    C2 = "Dive Note:" & vbCrLf & Format.ToNormalString(DR("Divenote")) & vbCrLf & vbCrLf
                    C2 &= "Comments:" & vbCrLf & Format.ToNormalString(DR("coments"))
                    CurDive.Comments = C2

                    'Load tanks
                    SubSQL = "SELECT * FROM Gas WHERE Diveid='" & DR("DiveID").ToString().Replace("'", "''") & "' AND Gasstat='1" & ControlChars.Cr & "' ORDER BY GasType"
                    ' Each LoadData call replaces DBTable, so the logbook rows stay in Dt while
                    ' gas and profile rows are loaded.
                    DBDMC.LoadData(SubSQL, "Gas")
                    HeIndex.Clear()
                    If DBDMC.DBTable.Rows.Count > 0 Then
                        Dim j As Integer = 0
                        For Each DRow In DBDMC.DBTable.Rows
                            Dim testHe As Single = Format.ToNumericSng(DRow("GasHe"))
                            ' O2 is whatever remains after helium and nitrogen: He 35 and N2 44
                            ' give O2 21.
                            CurTank = New Tank(j, "", 100 - testHe - Format.ToNumericSng(DRow("GasN2")), testHe)
                            ' HeIndex collects the valid tank indices 0..n-1 used to check gas
                            ' numbers in the profile.
                            HeIndex.Add(j)
                            ' The first gas row sets the dive's own O2 and He; later rows become
                            ' extra tanks.
                            If j = 0 Then
                                CurDive.O2 = CurTank.O2
                                CurDive.He = CurTank.He
                            Else
                                CurDive.TankList.Add(CurTank)
                            End If
                            j = j + 1
                        Next
                    End If
                    'End Tanks

                    'Load Profile
                    PBuilder.Clear()
                    ' Only samples with a non-empty item2 (the depth) are read, ordered by item1.
                    SubSQL = "SELECT * FROM Profile WHERE item2 <> '' AND item2 Is Not Null AND DiveID='" & DR("DiveID").ToString().Replace("'", "''") & "' ORDER BY item1"
                    DBDMC.LoadData(SubSQL, "Profile")
                    ' With one sample or none, the profile is instead read from the text file
                    ' named in main.dbtxtname, if that column exists.
                    If DBDMC.DBTable.Rows.Count > 1 Then
                        For Each DRow In DBDMC.DBTable.Rows
                            t0 = Format.ToComma(DRow("item2"))
                            t1 = Format.ToNumericSng(DRow("item7"))
                            t2 = Format.ToComma(DRow("item13"))
                            t4 = Format.ToComma(DRow("item5")) 'temp
                            t21 = Format.ToNumericInt(DRow("item21"))
                            t22 = Format.ToNumericInt(DRow("item4")) 'gasNo
                            ' A gas number that matches no loaded tank falls back to 0: with three
                            ' gases, valid numbers are 0 to 2, so 5 becomes 0.
                            If HeIndex.Contains(t22) = False Then t22 = 0
                            ' The flag passed with each depth is true only when item21 is
                            ' positive.
                            If t21 > 0 Then t26 = True Else t26 = False

                            PBuilder.Append1(t0, t26)
                            PBuilder.Append2(t1, t2, t22)
                            PBuilder.Append4(0, 0, t21)
                            PBuilder.Append5(t4)
                        Next
                        ' The parameterless Append1 and CalcValues run once after all samples, in
                        ' both profile paths, before any profile or derived value is read.
                        PBuilder.Append1()
                        PBuilder.CalcValues()

                        'Workaround
                        CurDive.Depth = PBuilder.MaxDepth(True)
                        'End Workaround

                        CurDive.Profile = PBuilder.Profile(1)
                        CurDive.Profile2 = PBuilder.Profile(2)
                        CurDive.Profile4 = PBuilder.Profile(4)
                        CurDive.Profile5 = PBuilder.Profile(5)
                    ElseIf DBDMC.ColumnExists("dbtxtname", "main") = True Then
                        ' The text file lives in a "dbtxt" folder beside the import file.
                        C2 = Tools.File.PathOnly(m_ImportFile) & "\dbtxt\" & Format.ToNormalString(DR("dbtxtname"))
                        If IO.File.Exists(C2) Then
                            Dim dbr As New IO.StreamReader(C2)
                            Dim recordLine As String
                            Dim tmp() As String

                            Try
                            ' Lines outside a "Profile" ... "End" block are skipped; several
                            ' blocks would all be appended to the same profile.
                            Do While dbr.EndOfStream = False

                                recordLine = dbr.ReadLine()
                                If recordLine = "Profile" Then
                                    Do While dbr.EndOfStream = False
                                        recordLine = dbr.ReadLine()
                                        If recordLine = "End" Then Exit Do
                                        tmp = recordLine.Split(","c)
                                        ' Fields 5 and 6 have their first character dropped before
                                        ' parsing, and a value that does not parse keeps the
                                        ' previous sample's value.
                                        If IsNumeric(tmp(1)) = True Then t0 = CSng(tmp(1)) / 10.6667
                                        If IsNumeric(tmp(5).Substring(1)) = True Then t1 = CSng(tmp(5).Substring(1))
                                        If IsNumeric(tmp(6).Substring(1)) = True Then t21 = CSng(tmp(6).Substring(1))

                                        PBuilder.Append1(t0)
                                        PBuilder.Append2(t1)
                                        PBuilder.Append4(0, 0, t21)
                                    Loop
                                End If
                            Loop
                            PBuilder.Append1()
                            PBuilder.CalcValues()
                            CurDive.Profile = PBuilder.Profile(1)
                            CurDive.Profile2 = PBuilder.Profile(2)
                            CurDive.Profile4 = PBuilder.Profile(4)
                            ' Water temperature comes from the profile minimum only when the
                            ' logbook row had none.
                            If CurDive.Watertemp Is Nothing Then CurDive.Watertemp = PBuilder.MinTemp

                            Finally
                                ' The reader is closed even when a line cannot be parsed.
                                dbr.Close()
                            End Try
                        End If
                    End If
                    'End Profile

                    If m_AddToList = True Then m_DiveList.Add(CurDive)
                    ' Same update-or-append rule as the ProDive path.
                    If m_AddToTable = True Then
                        If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then
                            DiveID = AddDiveToTable(CurDive, m_DiveTable, UpdateIDs.Item(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            DiveID = AddDiveToTable(CurDive, m_DiveTable)
                        End If
                    End If
                    count += 1
                    RaiseEvent ImportProgress(asvNr, DiveID, count, max)
                End If
                i += 1
            Next
            Finally
                ' Runs whether the loop completes or throws.
                DBDMC.CloseDB()
            End Try
        End If
    End Sub

End Class
End Namespace
