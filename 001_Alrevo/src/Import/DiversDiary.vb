' Reads dives from an SQLite database file into the program's Dive records. CreatePreview lists
' every ZDIVE row by immersion time so the user can pick dives. Import walks the same rows in the
' same order, so a zero-based row index lines up with the preview selection. For each chosen dive
' it fills the basic fields, then the place, tanks and depth samples from related tables, and
' stores the dive in the list and/or table as the base-class flags direct, raising a progress
' event per dive.
Imports Alrevo.Converter
Imports Alrevo.Logbook
Imports System.IO
Imports System.Windows

Namespace Alrevo.Import
Public Class DiversDiary
    Inherits ImportBase

    ' Events -------------------------------------------------------------
    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
    ''' <summary>
    ''' Only CreatePreview raises this; Import reports an open failure with a message box instead.
    ''' </summary>
    Public Event ImportError(ErrorMessage As String)

    ' Public Methods -----------------------------------------------------
    Public Overrides Sub CreatePreview()
        Dim DBConn As New DBConn
        Dim DR As DataRow
        Dim sSQL As String
        Dim n As Integer = 1

        ' Cleared first so that calling the preview again does not append a second copy of the
        ' list.
        ClearPreview()

        DBConn.DBType = DBConn.DBTypes.SQLiteDB
        DBConn.DBFile = m_ImportFile

        If Not DBConn.OpenDB Then RaiseEvent ImportError("Error opening import database!") : Exit Sub

        Try
            ' The ORDER BY must stay identical to Import's query, or selected preview positions
            ' would pick different dives.
            sSQL = "SELECT trim(ZIMMERSION) AS Divedate FROM ZDIVE ORDER BY ZIMMERSION"

            DBConn.LoadData(sSQL, "Logbook")

            With DBConn.DBTable
                For Each DR In .Rows

                    ' Entries are numbered from 1, while the selection indices Import checks
                    ' against RowNr start at 0, so entry "1 - ..." is row 0.
                    m_PreviewList.Add(n.ToString & " - " & ConvertFromCoreDataTimestamp(DR("Divedate").ToString))

                    n = n + 1
                Next
            End With

        Catch ex As Exception
            RaiseEvent ImportError("Error reading Divers Diary file.")
        End Try

        ' Reached after a caught read error as well, so the file is closed either way.
        DBConn.CloseDB()
    End Sub

    Public Overrides Sub Import()
        Dim DBConn As New DBConn
        Dim DR As DataRow, SR As DataRow
        Dim Dives As DataTable, TanksSql As String
        Dim RowNr As Integer, DiveNumber As Integer, AsNumber As Integer, Count As Integer, ImportCount As Integer
        Dim NewDive As Dive, DiveDate As Date

        Dim NewProfile As New ProfileBuilder
        Dim T As Integer, TAs As Integer
        Dim NewTank As Tank
        Dim DiveInterval As Integer = -1

        DBConn.DBType = DBConn.DBTypes.SQLiteDB
        DBConn.DBFile = m_ImportFile

        If Not DBConn.OpenDB Then
            MessageBox.Show("Error opening SQLite database!", "Converting...", MessageBoxButton.OK, MessageBoxImage.Error)

            Exit Sub
        End If

        Try
        TanksSql = "SELECT Z_PK, ZWATERTYPE, ZWEATHERCONDITION, trim(ZIMMERSION) AS Divedate, ZDURATION, ZALTITUDECLASS, "
        TanksSql &= "ZWATERCURRENT, ZSURFACEINTERVAL, ZSPOT, ZO2CNSEND, ZWATERVISIBILITY, ZTEMPWATERMIN, ZDEPTHMAX, ZTEMPAIR, ZTEMPWATERMAX, "
        TanksSql &= "ZWEIGHT, ZDCMANUFACTOR, ZDCNAME, ZDIVETYPE, ZCOMMENTS FROM ZDIVE ORDER BY ZIMMERSION"

        DBConn.LoadData(TanksSql, "Logbook")

        Dives = DBConn.DBTable

        ' RowNr counts every row read, Count only the dives actually imported.
        RowNr = 0 : Count = 0
        If m_ImportAll Then
            ImportCount = DBConn.DBTable.Rows.Count
        Else
            ImportCount = m_PreviewListSel.Count
        End If

        For Each DR In Dives.Rows

            ' Contains is tested against the zero-based row position, matching the preview order.
            If m_PreviewListSel.Contains(RowNr) Or m_ImportAll Then

                NewDive = New Dive

                ' Asked again for each dive, so numbering follows whatever the last dive number is
                ' at that moment.
                DiveNumber = GetLastDiveNumber() + 1
                NewDive.Number = DiveNumber
                AsNumber = RowNr + 1

                DiveDate = ConvertFromCoreDataTimestamp(DR("Divedate").ToString)
                NewDive.Divedate = DiveDate.ToShortDateString
                NewDive.Entrytime = Format.ToEntrytime(DiveDate)

                ' ZDURATION holds seconds, so 2700 becomes 45 minutes.
                NewDive.Divetime = Format.ToNumericInt(DR("ZDURATION")) / 60 'Value is in seconds!!!
                ' The stored value is a fraction: 0.35 becomes "35%".
                NewDive.CNS = CStr(Format.ToNumericDbl(DR("ZO2CNSEND")) * 100) & "%"

                NewDive.Watertemp = Format.ToNumericDbl(DR("ZTEMPWATERMIN"))
                NewDive.Depth = Format.ToNumericDbl(DR("ZDEPTHMAX"))
                NewDive.Airtemp = Format.ToNumericDbl(DR("ZTEMPAIR"))

                NewDive.Weight = Format.ToNumericDbl(DR("ZWEIGHT"))

                NewDive.Computer = Format.ToNormalString(DR("ZDCNAME"))

                NewDive.VisHor = CStr(Format.ToNumericDbl(DR("ZWATERVISIBILITY")))
                ' Source type 1 becomes water 2; every other value, including a missing one,
                ' becomes 1.
                If Format.ToNumericInt(DR("ZWATERTYPE")) = 1 Then
                    NewDive.Water = 2
                Else
                    NewDive.Water = 1
                End If

                ' These columns are optional in the source schema, so each is queried only when it
                ' exists.
                If DBConn.ColumnExists("ZDECODIVE", "ZDIVE") Then
                    NewDive.Deco = Format.ToBoolean(DBConn.SQLScalar("SELECT Max(ZDECODIVE) AS Deco FROM ZDIVE WHERE Z_PK=" & DR("Z_PK"), -1))
                End If
                If DBConn.ColumnExists("ZREPETITIVE", "ZDIVE") Then
                    NewDive.Rep = Format.ToBoolean(DBConn.SQLScalar("SELECT Max(ZREPETITIVE) AS Rep FROM ZDIVE WHERE Z_PK=" & DR("Z_PK"), -1))
                End If

                If DBConn.ColumnExists("ZCOMMENTSSTRING", "ZDIVE") Then
                    NewDive.Comments = Format.ToNormalString(DBConn.SQLScalar("SELECT Max(ZCOMMENTSSTRING) AS Comments FROM ZDIVE WHERE Z_PK=" & DR("Z_PK"), -1))
                End If

                'Get Places
                DBConn.LoadData("SELECT ZTITLE, ZGPSH, ZGPSV FROM ZDIVESPOT WHERE Z_PK=" & Format.ToNumericInt(DR("ZSPOT")), "Profile")

                ' The place is set only when exactly one spot row matches; otherwise Place keeps
                ' its default.
                If DBConn.DBTable.Rows.Count = 1 Then
                    SR = DBConn.DBTable.Rows(0)
                    NewDive.Place = Format.ToNormalString(SR("ZTITLE"))
                End If

                'get Tanks
                DBConn.LoadData("SELECT * FROM ZDIVETANK WHERE ZRELTANK2DIVE=" & DR("Z_PK") & " ORDER BY ZNUMBER", "Profile")

                For Each SR In DBConn.DBTable.Rows
                    ' ZNUMBER is one-based; tank 1 becomes index 0 and ZO2MIX 0.32 becomes 32.
                    TAs = Format.ToNumericInt(SR("ZNUMBER")) - 1
                    NewTank = New Tank(TAs, "", Format.ToNumericDbl(SR("ZO2MIX")) * 100)

                    ' The first tank only supplies the dive's O2 value; all other tanks go to
                    ' TankList.
                    If TAs = 0 Then
                        NewDive.O2 = NewTank.O2
                    Else
                        NewDive.TankList.Add(NewTank)
                    End If
                Next
                ' Reset for every dive so the previous dive's sample spacing is not carried over.
                DiveInterval = -1
                'get Profiles
                NewProfile.Clear()
                DBConn.LoadData("SELECT * FROM ZDIVEPROFILE WHERE ZRELPROFILE2DIVE=" & DR("Z_PK") & " ORDER BY ZTIME", "Profile")

                For Each SR In DBConn.DBTable.Rows
                    ' ZTANKUSED is turned into the same zero-based tank index used for the tanks
                    ' above.
                    TAs = Format.ToNumericInt(SR("ZTANKUSED")) - 1
                    NewProfile.Append1(Format.ToNumericSng(SR("ZDEPTH")))
                    NewProfile.Append2(Format.ToNumericSng(SR("ZTEMPERATURE")), 0, TAs, 0)
                    NewProfile.Append3(0, 0, Format.ToNumericInt(SR("ZHEARTBEAT")), 0)

                    T = Format.ToNumericInt(SR("ZTIME"))
                    ' The interval is the first positive ZTIME, which assumes evenly spaced
                    ' samples from 0: times 0, 10, 20 give 10; with no positive time it stays -1.
                    If DiveInterval = -1 AndAlso T > 0 Then DiveInterval = T
                Next
                NewProfile.Interval = DiveInterval

                ' Run after all samples are appended and before the profiles are read out.
                NewProfile.EnsureZeroDepthEnd()

                NewDive.ProfileInt = NewProfile.Interval
                NewDive.Profile = NewProfile(1)
                ' Temperature/tank and heart-rate channels are stored only when they hold data.
                If Not NewProfile.IsEmptyProfile(2) Then NewDive.Profile2 = NewProfile(2)
                If Not NewProfile.IsEmptyProfile(3) Then NewDive.Profile3 = NewProfile(3)

                If m_AddToList Then
                    m_DiveList.Add(NewDive)
                End If

                If m_AddToTable Then
                    ' Each imported dive takes the next ID from UpdateIDs and replaces that
                    ' existing entry; once the IDs run out, dives are added as new rows.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        DiveNumber = ImportBase.AddDiveToTable(NewDive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        DiveNumber = ImportBase.AddDiveToTable(NewDive, m_DiveTable)
                    End If
                End If

                Count = Count + 1
                ' DiveNumber is the number returned by AddDiveToTable when the dive went to the
                ' table, otherwise the number computed above.
                RaiseEvent ImportProgress(AsNumber, DiveNumber, Count, ImportCount)
            End If

            RowNr = RowNr + 1
        Next

        Finally
            ' The Finally closes the database even when an exception leaves the loop.
            DBConn.CloseDB()
        End Try
    End Sub
    ''' <summary>
    ''' Reads the stamp as seconds counted from 2001-01-01 UTC and converts it to local time, so "86400"
    ''' gives 2001-01-02 00:00 UTC in local time. Text that is not a number yields the base date in local time.
    ''' </summary>
    Private Function ConvertFromCoreDataTimestamp(Divedate As String) As Date
        '-978307200 Seconds Differentz von 2001 to 1970
        ' Any way Timestamps before 2001 can be ignored!!!
        ConvertFromCoreDataTimestamp = New Date(2001, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        Dim Timestamp As Double

        ' The text is the trimmed column value read by both queries.
        Timestamp = Format.ToNumericDbl(Divedate)

        ConvertFromCoreDataTimestamp = ConvertFromCoreDataTimestamp.AddSeconds(Timestamp)
        ' UTC is the base, so the result shifts with the machine's time zone.
        ConvertFromCoreDataTimestamp = ConvertFromCoreDataTimestamp.ToLocalTime()
    End Function

End Class
End Namespace
