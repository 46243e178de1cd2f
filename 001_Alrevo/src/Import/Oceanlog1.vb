' Imports dives from an Access dive-log database into the logbook. CreatePreview must run before
' Import: it fills the logbook list and one preview line per HEADER row, and it stores the query
' that Import runs again. Because the query is the same, Import's row positions line up with the
' preview indexes the user selected. For each selected row, Import builds a Dive from the HEADER
' fields, an optional memo file and the computer name. It then builds a depth and temperature
' profile from the BODY rows, adds the dive to the list and/or table, and raises ImportProgress.
Imports System.IO
Imports System.Globalization
Imports System.Windows
Imports Alrevo.Converter
Imports Alrevo.Logbook
Imports Alrevo.Calculations

Namespace Alrevo.Import

    Public Class Oceanlog1
        Inherits ImportBase

        ''' <summary>
        ''' Raised once per imported dive with the 1-based row position in the query result, the
        ''' number returned by AddDiveToTable, the count imported so far and the expected total.
        ''' </summary>
        Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
        ''' <summary>
        ''' Raised only by CreatePreview; Import reports an open failure with a message box instead.
        ''' </summary>
        Public Event ImportError(ByVal ErrorMessage As String)

        ''' <summary>
        ''' HEADER query built by CreatePreview and reused unchanged by Import, so the two walk the
        ''' same rows in the same order.
        ''' </summary>
        Private SQLstr As String

        Private m_ShowDeletedDives As Boolean = False
        Private m_DivetypeToComments As Boolean = False

        ''' <summary>
        ''' When True, the HEADER query also returns rows with a nonzero DELETED flag.
        ''' </summary>
        Public Property ShowDeletedDives() As Boolean
            Get
                Return m_ShowDeletedDives
            End Get
            Set(ByVal value As Boolean)
                m_ShowDeletedDives = value
            End Set
        End Property

        ''' <summary>
        ''' When True, the DIVETYPE value is written at the start of each dive's comments, before
        ''' any memo text.
        ''' </summary>
        Public Property DivetypeToComments() As Boolean
            Get
                Return m_DivetypeToComments
            End Get
            Set(ByVal value As Boolean)
                m_DivetypeToComments = value
            End Set
        End Property

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Previews every logbook; -1 is the same ID given to the "All Logbooks" entry.
        ''' </summary>
        Public Overrides Sub CreatePreview()
            CreatePreview(-1)
        End Sub

        Public Overloads Sub CreatePreview(ByVal LogbookID As Integer)
            Dim impDB As New DBConn

            Dim row As System.Data.DataRow

            ' Clears earlier preview results so that repeated calls do not pile up entries.
            Call ClearPreview()

            impDB.DBType = DBConn.DBTypes.AccessDB
            impDB.DBFile = m_ImportFile

            If impDB.OpenDB = False Then
                RaiseEvent ImportError("Error opening import database!")
                Exit Sub
            End If

            Try
                impDB.LoadData("SELECT * FROM PERSONS ORDER BY NAME", "Logbook")

                ' Entry -1 comes first, followed by one entry per PERSONS row with its USERID,
                ' sorted by name.
                Call m_LogbookList.Add(New ImportLogbook("All Logbooks", -1))
                For Each row In impDB.DBTable.Rows
                    Call m_LogbookList.Add(New ImportLogbook(Format.ToNormalString(row("NAME")), Format.ToNumericInt(row("USERID"))))
                Next

                ' LogbookID -1 drops the USERID filter; ShowDeletedDives drops the DELETED=0
                ' filter, giving four possible queries.
                If LogbookID = -1 Then
                    If m_ShowDeletedDives Then
                        SQLstr = "SELECT * FROM HEADER ORDER BY DIVEDATE, DIVENO"
                    Else
                        SQLstr = "SELECT * FROM HEADER WHERE DELETED=0 ORDER BY DIVEDATE, DIVENO"
                    End If
                Else
                    If m_ShowDeletedDives Then
                        SQLstr = String.Format("SELECT * FROM HEADER WHERE USERID={0} ORDER BY DIVEDATE, DIVENO", LogbookID)
                    Else
                        SQLstr = String.Format("SELECT * FROM HEADER WHERE DELETED=0 AND USERID={0} ORDER BY DIVEDATE, DIVENO", LogbookID)
                    End If
                End If

                impDB.LoadData(SQLstr, "Logbook")

                For Each row In impDB.DBTable.Rows
                    ' Preview text is the dive number and date, for example "12 - " followed by
                    ' the formatted DIVEDATE; its index in the list is the position Import later
                    ' checks in m_PreviewListSel.
                    Call m_PreviewList.Add(Format.ToNormalString(row("DIVENO")) & " - " & Format.ToDateString(row("DIVEDATE")))
                Next
            Catch ex As Exception
                ' Any failure while loading is reported through the event, and the database is
                ' still closed below.
                RaiseEvent ImportError("Error opening Oceanlog 1.x file.")
            End Try

            impDB.CloseDB()
        End Sub

        Public Overrides Sub Import()
            Dim impDB As New DBConn

            Dim row As System.Data.DataRow
            Dim dt As System.Data.DataTable
            Dim r As Logbook.Dive

            Dim nextDiveNumber As Integer
            Dim nextAbsDiveNumber As Integer
            Dim absDiveNumber As Integer
            Dim cnt As Integer, countMax As Integer

            Dim p_UnitCode As Boolean
            Dim p_UnitID As Boolean

            Dim pb As New ProfileBuilder

            impDB.DBType = DBConn.DBTypes.AccessDB
            impDB.DBFile = m_ImportFile

            If impDB.OpenDB() = False Then
                MessageBox.Show("Error opening import database!", "Importing...", MessageBoxButton.OK, MessageBoxImage.Error)

                Exit Sub
            End If

            Try
            impDB.LoadData(SQLstr, "Logbook")
            dt = impDB.DBTable

            nextAbsDiveNumber = 0
            cnt = 0

            If m_ImportAll Then
                ' The total used for progress is either all rows or the number of selected preview
                ' entries.
                countMax = dt.Rows.Count
            Else
                countMax = m_PreviewListSel.Count
            End If

            ' Column presence is checked once before the loop, because the later lookups depend on
            ' which column exists.
            p_UnitCode = impDB.ColumnExists("UNITCODE")
            p_UnitID = impDB.ColumnExists("UNITID")

            For Each row In dt.Rows
                ' nextAbsDiveNumber counts every row, selected or not, so it matches the preview
                ' index of the current row.
                If m_PreviewListSel.Contains(nextAbsDiveNumber) Or m_ImportAll Then
                    Dim sTmp As String
                    Dim dTmp As DateTime
                    r = New Logbook.Dive

                    ' Each dive takes the next number after the last one in the logbook, so
                    ' numbering continues across imported dives.
                    nextDiveNumber = GetLastDiveNumber() + 1
                    r.Number = nextDiveNumber
                    absDiveNumber = nextAbsDiveNumber + 1

                    sTmp = CStr(row("DIVEDATE"))
                    ' Parsed with the invariant culture; if parsing fails, Divedate keeps whatever
                    ' value the new Dive gives it.
                    If DateTime.TryParse(sTmp, CultureInfo.InvariantCulture, DateTimeStyles.None, dTmp) Then
                        r.Divedate = dTmp
                    End If
                    ' BTIME is parsed as a TimeSpan and rounded to whole minutes, for example
                    ' "00:45:20" becomes 45.33 and then 45.
                    r.Divetime = Math.Round(System.TimeSpan.Parse(CStr(row("BTIME"))).TotalMinutes)
                    r.Depth = Units.ToMeter(CType(row("MDEPTH"), Single))
                    r.Buddy = Format.ToNormalString(row("BUDDY"))
                    r.Deco = Format.ToBoolean(row("DECOMDIVE"))
                    r.Surfint = Format.ToNormalString(row("STIME"))
                    r.Entrytime = Format.ToEntrytime(row("DIVETIME"))
                    ' A TEMP of zero is treated as "not recorded" and leaves Watertemp unset.
                    If row("TEMP") <> 0 Then
                        r.Watertemp = Units.ToCelsius(CType(row("TEMP"), Single))
                    End If
                    Call AssignLocation(r, Format.ToNormalString(row("LOCATION")))

                    If DivetypeToComments Then
                        r.Comments = "Dive Type: " & row("DIVETYPE") & vbCrLf & vbCrLf
                    End If

                    sTmp = Format.ToNormalString(row("MEMO"))
                    If sTmp <> "" Then
                        ' Only the text before the first "*" is used as the path, so
                        ' "notes.txt*abc" becomes "notes.txt". A path that does not exist as given
                        ' is tried next to the import file.
                        If sTmp.Contains("*") Then sTmp = sTmp.Substring(0, sTmp.IndexOf("*"))
                        If (Not File.Exists(sTmp)) Then
                            sTmp = Tools.File.PathOnly(m_ImportFile) & "\" & sTmp
                        End If

                        If (File.Exists(sTmp)) Then
                            ' Memo text is appended after the optional dive-type line and its two
                            ' line breaks.
                            r.Comments &= File.ReadAllText(sTmp)
                        End If
                    End If

                    Dim ist_gemischt As Boolean

                    ' A nonzero AIRCONSUMP sets ist_gemischt. This gates the start and end
                    ' pressures, the O2 fraction and one profile flag below.
                    If row("AIRCONSUMP") = 0 Then
                        ist_gemischt = False
                    Else
                        ist_gemischt = True
                    End If

                    If (ist_gemischt And (row("SPSI") <> 0)) Then
                        r.PresS = Units.ToBar(CType(row("SPSI"), Single))
                    End If

                    If (ist_gemischt And (row("EPSI") <> 0)) Then
                        r.PresE = Units.ToBar(CType(row("EPSI"), Single))
                    End If

                    If (ist_gemischt And (row("FO2") <> 0)) Then
                        r.O2 = Format.ToNumericDbl(row("FO2"))
                    End If

                    ' UNITCODE is preferred over UNITID when both columns exist.
                    If p_UnitCode Then
                        r.Computer = GetComputerName(row("UNITCODE"))
                    ElseIf p_UnitID Then
                        r.Computer = GetComputerName(row("UNITID"))
                    End If

                    ' The "-1" result from GetComputerName means the name must come from the DC
                    ' table. A matching DCNAME gives one name, any other row gives a second name,
                    ' and no row leaves the name empty.
                    If r.Computer = "-1" Then
                        r.Computer = ""

                        sTmp = "SELECT * FROM DC WHERE DCCODE = " & CInt(If(p_UnitCode, row("UNITCODE"), row("UNITID")))
                        impDB.LoadData(sTmp, "DC")
                        If impDB.DBTable.Rows.Count > 0 Then
                            If impDB.DBTable.Rows(0)("DCNAME") = "SEEMANN XP5" Then
                                r.Computer = "Seemann XP5"
                            Else
                                r.Computer = "Atmos Elite"
                            End If
                        End If
                    End If

                    'Profile
                    pb.Clear()

                    Dim profileint As Integer = 0

                    ' Profile samples for this dive are read in BTIME order, so the first two rows
                    ' give the sample spacing.
                    sTmp = "SELECT * FROM BODY WHERE DIVEID=" & CLng(row("DIVEID")) & " ORDER BY BTIME"
                    impDB.LoadData(sTmp, "Profile")
                    If impDB.DBTable.Rows.Count > 1 Then
                        ' The interval is the BTIME gap between the first two samples. If that gap
                        ' is zero, the dive time is spread evenly over the samples, for example 45
                        ' minutes and 90 rows give 2700 / 90 = 30. With fewer than two rows, no
                        ' samples are added and the interval stays 0.
                        profileint = CType(impDB.DBTable.Rows(1)("BTIME") - impDB.DBTable.Rows(0)("BTIME"), Integer)

                        If profileint = 0 Then
                            profileint = CType((r.Divetime * 60) / impDB.DBTable.Rows.Count, Integer)
                        End If

                        Dim Depth As Single
                        Dim Temp As Single
                        Dim amon As String

                        For Each profileRow As System.Data.DataRow In impDB.DBTable.Rows
                            Depth = Units.ToMeter(CType(profileRow("DEPTH"), Single))
                            Temp = Units.ToCelsius(CType(profileRow("TEMP"), Single))

                            ' amon is a five-character flag string. The first character is set
                            ' when SDEPTH is nonzero, the second when ATRM is 0 or 1 for a mixed
                            ' dive on one particular computer, and the third when VARI matches the
                            ' code for the current computer. The last two characters are always
                            ' "00".
                            If profileRow("SDEPTH") <> 0 Then
                                amon = "1"
                            Else
                                amon = "0"
                            End If

                            If profileRow("ATRM") = 0 Or profileRow("ATRM") = 1 Then
                                If ist_gemischt And (r.Computer = "Sherwood Wisdom") Then
                                    amon = amon & "1"              'Luft
                                Else
                                    amon = amon & "0"              'Kein Luftsymbol
                                End If
                            Else
                                amon = amon & "0"
                            End If

                            ' The VARI code that sets the flag is 3 for one computer name and 5
                            ' for all others.
                            If profileRow("VARI") = 5 And r.Computer <> "Seemann XP5" Then
                                amon = amon & "1"
                            ElseIf profileRow("VARI") = 3 And r.Computer = "Seemann XP5" Then
                                amon = amon & "1"
                            Else
                                amon = amon & "0"
                            End If
                            amon = amon & "00"
                            pb.Append1(Depth, amon)
                            ' Only temperature goes into the second profile; the other three
                            ' values are always zero.
                            pb.Append2(Temp, 0, 0, 0)
                        Next
                    End If
                    ' Runs whether or not any samples were appended, before both profile strings
                    ' are read.
                    pb.Append1()
                    r.ProfileInt = profileint
                    r.Profile = pb.Profile(1)
                    r.Profile2 = pb.Profile(2)

                    If m_AddToList Then m_DiveList.Add(r)
                    If m_AddToTable Then
                        ' In update mode, UpdateIDs are used in order, one per imported dive,
                        ' until the list runs out. After that, dives are added as new.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            nextDiveNumber = AddDiveToTable(r, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            nextDiveNumber = AddDiveToTable(r, m_DiveTable)
                        End If
                    End If
                    cnt += 1
                    ' If the dive is not added to the table, the reported number is the one taken
                    ' from GetLastDiveNumber above.
                    RaiseEvent ImportProgress(absDiveNumber, nextDiveNumber, cnt, countMax)
                End If

                nextAbsDiveNumber += 1
            Next

            Finally
                ' Closes the database even when a row fails to convert partway through.
                impDB.CloseDB()
            End Try
        End Sub

        ''' <summary>
        ''' Maps a dive computer ID to a display name. Unknown IDs give an empty string, and ID 6679
        ''' gives "-1", which Import treats as a request to look the name up in the DC table.
        ''' </summary>
        Private Function GetComputerName(ByVal ComputerID As Integer) As String
            Select Case ComputerID
                Case 6335 : Return "Oceanic Datatrans Plus"
                Case 6669 : Return "Oceanic VT PRO"
                Case 6585 : Return "Oceanic Versa Pro"
                Case 6580 : Return "Datamax ProPlus"
                Case 6590 : Return "Oceanic ProPlus 2"
                Case 6674 : Return "Oceanic VEO 150"
                Case 6680 : Return "Oceanic VEO 180 NX"
                Case 6675 : Return "Oceanic VEO 200"
                Case 6676 : Return "Oceanic VEO 250"
                Case 6670 : Return "Sherwood Wisdom"
                Case 6679 : Return "-1"
                Case 6668 : Return "Atmos AI"
                Case 6588 : Return "Atmos 2"
                Case 6681 : Return "Beuchat Voyager"
                Case Else : Return ""
            End Select
        End Function

    End Class

End Namespace
