' Loads dives from the Logbook table, turns database rows into Dive objects, and builds string
' grids of profile data on a background worker for display. Shared routines copy, delete, merge
' and split dives, renumber them, and reorder, add and delete tanks. All of them work through the
' shared LogDB object and treat LogDB.DBTable as the result of the latest LoadData call, so each
' method reads or saves that table before loading the next one. Deletions first write each removed
' row's UUID into DeletedRecords with a UTC timestamp, and copies and edits stamp Updated with UTC
' time. GetProfileData, the worker and ProfileDataLoaded form the asynchronous path that fills the
' grids returned by the default property.
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports FormatTo = Alrevo.Converter.Format

Namespace Alrevo.Logbook
''' <summary>
''' Instance members hold the cached dive list and the profile grids filled by the worker; the
''' shared members act directly on the database and need no instance.
''' </summary>
Public Class Data
    Public Delegate Sub ProfileDataLoadedEventHandler()
    ''' <summary>
    ''' Raised from BWorker_RunWorkerCompleted only when a build finished without being cancelled,
    ''' so handlers can read complete grids through the default property.
    ''' </summary>
    Public Event ProfileDataLoaded As ProfileDataLoadedEventHandler

    ''' <summary>
    ''' Runs one profile build at a time; cancellation is enabled in the constructor so
    ''' GetProfileData can stop a running build.
    ''' </summary>
    Private WithEvents BWorker As New BackgroundWorker
    ''' <summary>
    ''' Fires once, 100 ms after a cancel request, to retry the latest profile request when the
    ''' worker may be free.
    ''' </summary>
    Private WithEvents Timer1 As New Windows.Forms.Timer
    ''' <summary>
    ''' The most recently requested builder; a timer retry uses this value, so only the newest
    ''' request is built after a cancel.
    ''' </summary>
    Private ProfileB As ProfileBuilder

    Private m_DiveList As List(Of Dive)
    ''' <summary>
    ''' Each grid row is a string array whose first element is the elapsed time; grid 1 has 7
    ''' columns, grids 2 and 3 have 5, grid 4 has 4 and grid 5 has 7.
    ''' </summary>
    Private m_ProfileData1 As New List(Of String())
    Private m_ProfileData2 As New List(Of String())
    Private m_ProfileData3 As New List(Of String())
    Private m_ProfileData4 As New List(Of String())
    Private m_ProfileData5 As New List(Of String())
    ''' <summary>
    ''' Rows of three strings: bookmark time, bookmark text and comments.
    ''' </summary>
    Private m_ProfileBookmarks As New List(Of String())

    Public Property DiveList As List(Of Dive)
        Get
            Return m_DiveList
        End Get
        Set(ByVal value As List(Of Dive))
            m_DiveList = value
        End Set
    End Property

    ''' <summary>
    ''' IDs 1 to 5 select the profile grids and 6 the bookmarks; any other ID gives Nothing. These
    ''' are the same lists the worker clears and refills, so their contents are complete once
    ''' ProfileDataLoaded has fired.
    ''' </summary>
    Default Public ReadOnly Property ProfileData(ProfileID As Integer) As List(Of String())
        Get
            Select Case ProfileID
                Case 1
                    Return m_ProfileData1
                Case 2
                    Return m_ProfileData2
                Case 3
                    Return m_ProfileData3
                Case 4
                    Return m_ProfileData4
                Case 5
                    Return m_ProfileData5
                Case 6
                    Return m_ProfileBookmarks
            End Select
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Chooses the ordering SortDives uses before renumbering.
    ''' </summary>
    Public Enum eSortMode
        DateTime
        Number
    End Enum

    ''' <summary>
    ''' New Logbook Data Object.
    ''' </summary>
    Public Sub New()
        BWorker.WorkerSupportsCancellation = True
        Timer1.Interval = 100
    End Sub

    ''' <summary>
    ''' Returns the first matching row as a Dive, or Nothing when no row has this ID; every column
    ''' of the row is offered to DataRowToDive.
    ''' </summary>
    Public Function GetDive(ByVal ID As Long) As Dive
        Dim strSQL As String = "SELECT * FROM Logbook WHERE ID=" & ID.ToString
        LogDB.LoadData(strSQL, "Logbook")
        If LogDB.DBTable.Rows.Count >= 1 Then
            Return DataRowToDive(LogDB.DBTable.Rows(0), LogDB.DBTable.Columns)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The returned row belongs to LogDB.DBTable, so changes to it can be saved with UpdateData
    ''' only until the next LoadData replaces that table.
    ''' </summary>
    Public Function GetDiveRow(ByVal ID As Long) As DataRow
        Dim strSQL As String = "SELECT * FROM Logbook WHERE ID=" & ID.ToString
        LogDB.LoadData(strSQL, "Logbook")
        If LogDB.DBTable.Rows.Count >= 1 Then
            Return LogDB.DBTable.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Only Number, Divedate and Place are selected, so the Dive objects in this list have only
    ''' those properties set; the list is also cached in m_DiveList.
    ''' </summary>
    Public Function GetDiveList() As List(Of Dive)
        Dim strSQL As String = "SELECT Number, Divedate, Place FROM Logbook ORDER BY Number"
        LogDB.LoadData(strSQL, "Logbook")
        m_DiveList = DataTableToDiveList(LogDB.DBTable)
        Return m_DiveList
    End Function

    ''' <summary>
    ''' If a build is running, only a cancel is requested and the timer retries 100 ms later; when
    ''' the worker is still busy at that point, the same path repeats until it is free, and then the
    ''' worker is started with ProfileB.Clone as its argument.
    ''' </summary>
    Public Sub GetProfileData(ByVal pProfileB As ProfileBuilder)
        ProfileB = pProfileB
        If BWorker.IsBusy Then
            BWorker.CancelAsync()
            Timer1.Enabled = True
        Else
            BWorker.RunWorkerAsync(ProfileB.Clone)
        End If
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The timer is stopped before retrying, so each tick leads to exactly one new call.
        Timer1.Enabled = False
        GetProfileData(ProfileB)
    End Sub

    Private Sub BWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
        Dim NewProfile = DirectCast(e.Argument, ProfileBuilder)

        Dim i As Long
        Dim ts As TimeSpan
        Dim divetime As DateTime
        Dim strTimeFormat As String

        ' Dive times under 60 drop the hour part: DiveTime 45 gives "mm:ss" labels, DiveTime 75
        ' gives "HH:mm:ss".
        If NewProfile.DiveTime < 60 Then
            strTimeFormat = "mm:ss"
        Else
            strTimeFormat = "HH:mm:ss"
        End If
        ' A default DateTime starts at midnight, so only the time of day is formatted; because
        ' Interval seconds are added before the first row is written, with Interval 20 the rows
        ' read 00:20, 00:40, 01:00 rather than starting at 00:00.
        divetime = New DateTime

        'Neue Profildaten zusammenstellen
        m_ProfileData1.Clear()
        ' ProfilePoints gives the number of points in each profile; a count of 0 leaves that grid
        ' empty.
        For i = 0 To NewProfile.ProfilePoints(1) - 1
            Dim strDataLine(6) As String
            divetime = divetime.AddSeconds(NewProfile.Interval)
            strDataLine(0) = divetime.ToString(strTimeFormat)
            ' Feet depths are shown with one decimal and metric depths with two.
            If Common.UnitFeet Then
                strDataLine(1) = NewProfile.GetDepth(i).ToString("F1")
            Else
                strDataLine(1) = NewProfile.GetDepth(i).ToString("F2")
            End If

            ' Columns 2 to 6 are "1" or "0" flags for the Deco, RBT, Ascent, DecoIgnored and Work
            ' warnings at this point.
            strDataLine(2) = IIf(NewProfile.IsWarning(i, ProfileBuilder.eWarningType.Deco), "1", "0")
            strDataLine(3) = IIf(NewProfile.IsWarning(i, ProfileBuilder.eWarningType.RBT), "1", "0")
            strDataLine(4) = IIf(NewProfile.IsWarning(i, ProfileBuilder.eWarningType.Ascent), "1", "0")
            strDataLine(5) = IIf(NewProfile.IsWarning(i, ProfileBuilder.eWarningType.DecoIgnored), "1", "0")
            strDataLine(6) = IIf(NewProfile.IsWarning(i, ProfileBuilder.eWarningType.Work), "1", "0")

            m_ProfileData1.Add(strDataLine)
        Next

        'Neue Profildaten zusammenstellen
        divetime = New DateTime
        ' The clock is reset for each grid, so every grid starts at the first interval no matter
        ' how many rows the previous one had.
        m_ProfileData2.Clear()
        ' Grid 2 holds temperature and the first pressure with one decimal, plus tank ID and RBT
        ' as plain numbers.
        For i = 0 To NewProfile.ProfilePoints(2) - 1
            Dim strDataLine(4) As String
            divetime = divetime.AddSeconds(NewProfile.Interval)
            strDataLine(0) = divetime.ToString(strTimeFormat)
            strDataLine(1) = NewProfile.GetTemperature(i).ToString("F1")
            strDataLine(2) = NewProfile.GetPress1(i).ToString("F1")
            strDataLine(3) = NewProfile.GetTankID(i).ToString
            strDataLine(4) = NewProfile.GetRBT(i).ToString
            m_ProfileData2.Add(strDataLine)
        Next

        'Neue Profildaten zusammenstellen
        divetime = New DateTime
        m_ProfileData3.Clear()
        ' Grid 3 holds the second and third pressures, heart rate and compass.
        For i = 0 To NewProfile.ProfilePoints(3) - 1
            Dim strDataLine(4) As String
            divetime = divetime.AddSeconds(NewProfile.Interval)
            strDataLine(0) = divetime.ToString(strTimeFormat)
            strDataLine(1) = NewProfile.GetPress2(i).ToString("F1")
            strDataLine(2) = NewProfile.GetPress3(i).ToString("F1")
            strDataLine(3) = NewProfile.GetHeartrate(i).ToString
            strDataLine(4) = NewProfile.GetCompass(i).ToString
            m_ProfileData3.Add(strDataLine)
        Next

        'Neue Profildaten zusammenstellen
        divetime = New DateTime
        m_ProfileData4.Clear()
        ' Grid 4 holds deco time, stop time and stop depth without fixed formatting.
        For i = 0 To NewProfile.ProfilePoints(4) - 1
            Dim strDataLine(3) As String
            divetime = divetime.AddSeconds(NewProfile.Interval)
            strDataLine(0) = divetime.ToString(strTimeFormat)
            strDataLine(1) = NewProfile.GetDecoTime(i).ToString
            strDataLine(2) = NewProfile.GetStopTime(i).ToString
            strDataLine(3) = NewProfile.GetStopDepth(i).ToString
            m_ProfileData4.Add(strDataLine)
        Next

        'Neue Profildaten zusammenstellen
        divetime = New DateTime
        m_ProfileData5.Clear()
        ' Grid 5 holds the three PPO2 values indexed 1 to 3 with two decimals, OTU, CNS and the
        ' setpoint with one decimal.
        For i = 0 To NewProfile.ProfilePoints(5) - 1
            Dim strDataLine(6) As String
            divetime = divetime.AddSeconds(NewProfile.Interval)
            strDataLine(0) = divetime.ToString(strTimeFormat)
            strDataLine(1) = NewProfile.GetPPO2(i, 1).ToString("F2")
            strDataLine(2) = NewProfile.GetPPO2(i, 2).ToString("F2")
            strDataLine(3) = NewProfile.GetPPO2(i, 3).ToString("F2")
            strDataLine(4) = NewProfile.GetOTU(i).ToString
            strDataLine(5) = NewProfile.GetCNS(i).ToString
            strDataLine(6) = NewProfile.GetSetpoint(i).ToString("F1")
            m_ProfileData5.Add(strDataLine)
        Next

        'Neue Profildaten zusammenstellen
        m_ProfileBookmarks.Clear()
        ' Bookmark times come from each bookmark's own Divetime in seconds and are built by hand
        ' from total minutes or hours, so they do not wrap: 3725 seconds gives "62:05" for short
        ' dives and "01:02:05" otherwise.
        For i = 0 To NewProfile.BookmarkList.Count - 1
            Dim strDataLine(2) As String
            ts = TimeSpan.FromSeconds(NewProfile.BookmarkList(i).Divetime)
            If NewProfile.DiveTime < 60 Then
                strDataLine(0) = Math.Floor(ts.TotalMinutes).ToString("00") & ":" &
                                          ts.Seconds.ToString("00")
            Else
                strDataLine(0) = Math.Floor(ts.TotalHours).ToString("00") & ":" &
                                          ts.Minutes.ToString("00") & ":" &
                                          ts.Seconds.ToString("00")
            End If
            strDataLine(1) = NewProfile.BookmarkList(i).BookmarkText
            strDataLine(2) = NewProfile.BookmarkList(i).Comments
            m_ProfileBookmarks.Add(strDataLine)
        Next
        ' Cancellation is checked once, after all grids are rebuilt; setting e.Cancel makes
        ' RunWorkerCompleted report Cancelled and skip the event.
        If BWorker.CancellationPending Then e.Cancel = True
    End Sub

    Private Sub BWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        If Not e.Cancelled Then
            RaiseEvent ProfileDataLoaded()
        End If
    End Sub

    ''' <summary>
    ''' Works only when exactly one row has this ID; otherwise the function ends without a Return
    ''' and yields 0. The copy gets a new ID, the next dive number after Info.LastDive, a new UUID
    ''' and a fresh Updated time.
    ''' </summary>
    Public Shared Function CopyDive(ByVal ID As Integer) As Integer
        Dim strSQL As String = "SELECT * FROM Logbook WHERE ID=" & ID.ToString
        LogDB.LoadData(strSQL, "Logbook")
        If LogDB.DBTable.Rows.Count = 1 Then
            Dim NewDataRow As DataRow = LogDB.DBTable.NewRow
            ' All values are copied first so that the four fields set below are the only ones that
            ' differ from the source dive.
            NewDataRow.ItemArray = LogDB.DBTable.Rows(0).ItemArray

            'Create new ID
            Dim NewID As Integer = CInt(LogDB.GetNextID("Logbook"))
            NewDataRow.Item("ID") = NewID

            'Create new Divenumber
            NewDataRow.Item("Number") = Info.LastDive + 1

            'Create new UUID
            NewDataRow.Item("UUID") = Guid.NewGuid

            'Update UpdateString for synchronization
            NewDataRow.Item("Updated") = DateTime.UtcNow

            ' The new Logbook row is saved before the child rows are copied, and those child rows
            ' point to it through LogID = NewID.
            LogDB.DBTable.Rows.Add(NewDataRow)
            LogDB.UpdateData(LogDB.DBDataSet, "Logbook", LogDB.DBDataAdapterOle)

            'Bookmarks
            CopySubTable("Bookmarks", ID, NewID)
            ' Each child table is copied the same way; CopySubTable loads its own tables, so the
            ' Logbook table loaded above is not used after this point.
            CopySubTable("FishRel", ID, NewID)
            CopySubTable("Pictures", ID, NewID)
            CopySubTable("Signature", ID, NewID)
            CopySubTable("Tank", ID, NewID)
            CopySubTable("Userdefined", ID, NewID)

            Return NewID
        End If
    End Function

    ''' <summary>
    ''' The first new ID is fetched once and increased per copied row: with GetNextID giving 40 and
    ''' three source rows, the copies get IDs 40, 41 and 42, while ID, LogID and UUID are replaced
    ''' and every other column is taken from the source row.
    ''' </summary>
    Private Shared Sub CopySubTable(TableName As String, OldLogID As Integer, NewLogID As Integer)
        Dim NewID As Integer = CInt(LogDB.GetNextID(TableName))
        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE LogID={1} ORDER BY ID", TableName, OldLogID)
        LogDB.LoadData(strSQL, TableName)
        Dim oldTable As DataTable = LogDB.DBTable

        ' Loading rows for the new LogID gives a table with the right columns for NewRow, to which
        ' the copies are added and then saved.
        strSQL = String.Format("SELECT * FROM {0} WHERE LogID={1} ORDER BY ID", TableName, NewLogID)
        LogDB.LoadData(strSQL, TableName)
        Dim newTable As DataTable = LogDB.DBTable

        Dim i, j As Integer
        Dim NewDataRow As DataRow
        For i = 0 To oldTable.Rows.Count - 1
            NewDataRow = newTable.NewRow
            For j = 0 To oldTable.Columns.Count - 1
                NewDataRow.Item(j) = oldTable.Rows(i).Item(j)
            Next
            NewDataRow.Item("ID") = NewID
            NewDataRow.Item("LogID") = NewLogID
            NewDataRow.Item("UUID") = Guid.NewGuid
            NewID += 1
            newTable.Rows.Add(NewDataRow)
        Next
        ' If the source dive had no rows in this table, nothing is added and this save has no new
        ' rows to write.
        LogDB.UpdateData(newTable)
    End Sub

    ''' <summary>
    ''' Each child table is handled the same way: the UUIDs of its rows for this dive are logged to
    ''' DeletedRecords, then those rows are deleted. The Logbook row itself is handled last, after
    ''' its dependent rows are gone.
    ''' </summary>
    Public Shared Function DeleteDive(ByVal ID As Long) As Integer
        Dim strSQL As String


        'Delete tank
        LogDB.LoadData("SELECT UUID FROM Tank WHERE LogID=" & ID.ToString, "Tank")
        For Each DataRowToDelete As DataRow In LogDB.DBTable.Rows
            ' Each logged record asks GetNextID for its ID and stores the current UTC time as
            ' "yyyy-MM-dd HH:mm:ss".
            LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')",
                                        LogDB.GetNextID("DeletedRecords"),
                                        DataRowToDelete.Item("UUID"),
                                        DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
        Next

        ' The delete runs only after every UUID of this table has been logged, because the UUIDs
        ' can no longer be read once the rows are gone.
        strSQL = "DELETE FROM Tank WHERE LogID=" & ID.ToString
        LogDB.SQLQuery(strSQL)

        'Delete userdefined
        LogDB.LoadData("SELECT UUID FROM Userdefined WHERE LogID=" & ID.ToString, "Userdefined")
        For Each DataRowToDelete As DataRow In LogDB.DBTable.Rows
            LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')",
                                        LogDB.GetNextID("DeletedRecords"),
                                        DataRowToDelete.Item("UUID"),
                                        DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
        Next

        strSQL = "DELETE FROM Userdefined WHERE LogID=" & ID.ToString
        LogDB.SQLQuery(strSQL)

        'Delete pictures
        LogDB.LoadData("SELECT UUID FROM Pictures WHERE LogID=" & ID.ToString, "Pictures")
        For Each DataRowToDelete As DataRow In LogDB.DBTable.Rows
            LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')",
                                        LogDB.GetNextID("DeletedRecords"),
                                        DataRowToDelete.Item("UUID"),
                                        DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
        Next

        strSQL = "DELETE FROM Pictures WHERE LogID=" & ID.ToString
        LogDB.SQLQuery(strSQL)

        'Delete bookmark
        LogDB.LoadData("SELECT UUID FROM Bookmarks WHERE LogID=" & ID.ToString, "Bookmarks")
        For Each DataRowToDelete As DataRow In LogDB.DBTable.Rows
            LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')",
                                        LogDB.GetNextID("DeletedRecords"),
                                        DataRowToDelete.Item("UUID"),
                                        DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
        Next

        strSQL = "DELETE FROM Bookmarks WHERE LogID=" & ID.ToString
        LogDB.SQLQuery(strSQL)

        'Delete fishrel
        LogDB.LoadData("SELECT UUID FROM FishRel WHERE LogID=" & ID.ToString, "FishRel")
        For Each DataRowToDelete As DataRow In LogDB.DBTable.Rows
            LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')",
                                        LogDB.GetNextID("DeletedRecords"),
                                        DataRowToDelete.Item("UUID"),
                                        DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
        Next

        strSQL = "DELETE FROM FishRel WHERE LogID=" & ID.ToString
        LogDB.SQLQuery(strSQL)

        'Delete sign (Buddy-Signing)
        LogDB.LoadData("SELECT UUID FROM Signature WHERE LogID=" & ID.ToString, "Signature")
        For Each DataRowToDelete As DataRow In LogDB.DBTable.Rows
            LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')",
                                        LogDB.GetNextID("DeletedRecords"),
                                        DataRowToDelete.Item("UUID"),
                                        DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
        Next

        strSQL = "DELETE FROM Signature WHERE LogID=" & ID.ToString
        LogDB.SQLQuery(strSQL)

        'Delete logbook
        LogDB.LoadData("SELECT UUID FROM Logbook WHERE ID=" & ID.ToString, "Logbook")
        For Each DataRowToDelete As DataRow In LogDB.DBTable.Rows
            LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')",
                                        LogDB.GetNextID("DeletedRecords"),
                                        DataRowToDelete.Item("UUID"),
                                        DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
        Next

        strSQL = "DELETE FROM Logbook WHERE ID=" & ID.ToString
        ' The result of this final Logbook delete is the value the function returns; the
        ' child-table deletes do not affect it.
        Return LogDB.SQLQuery(strSQL)
    End Function

    ''' <summary>
    ''' Adds up the results of the single-ID overload; an empty array makes UBound return -1, so the
    ''' loop does not run and 0 is returned.
    ''' </summary>
    Public Shared Function DeleteDive(ByVal IDs() As Long) As Integer
        Dim i As Integer
        Dim erg As Integer = 0
        For i = 0 To UBound(IDs)
            erg += DeleteDive(IDs(i))
        Next
        Return erg
    End Function

    ''' <summary>
    ''' Builds one Dive per row in the table's row order, using the table's own columns.
    ''' </summary>
    Public Function DataTableToDiveList(ByVal DiveTable As DataTable) As List(Of Dive)
        Dim output As New List(Of Dive)
        Dim DiveRow As DataRow
        For Each DiveRow In DiveTable.Rows
            output.Add(DataRowToDive(DiveRow, DiveTable.Columns))
        Next
        Return output
    End Function

    ''' <summary>
    ''' Each column sets the Dive property with the same name through reflection; a column without a
    ''' matching property, or a value that cannot be assigned (such as DBNull), throws and is
    ''' skipped, leaving that property at its default.
    ''' </summary>
    Public Function DataRowToDive(ByVal DiveRow As DataRow, ByVal DiveColumns As DataColumnCollection) As Dive
        Dim objNewDive As New Dive
        Dim column As DataColumn
        For Each column In DiveColumns
            Try
                objNewDive.GetType.GetProperty(column.ColumnName).SetValue(objNewDive, DiveRow(column.ColumnName), Nothing)
            Catch ex As Exception
            End Try
        Next
        Return objNewDive
    End Function

    ''' <summary>
    ''' Parses the Gas string for the Oxygen content. If the gaz is only Air then 21 is returned.
    ''' If no percentage can be determined the value zero is returned.
    ''' </summary>
    ''' <param name="strGas"></param>
    ''' <returns></returns>
    Public Shared Function ParseGas(ByVal strGas As String) As Single
        ' The markers are tested in order and every match overwrites the result, so the last
        ' matching marker decides; Val reads the leading number after it. For "EANx 32", "EAN"
        ' leaves "x 32" and gives 0, then "EANx" and "EANx " both give 32.
        Dim strTestString(9) As String
        Dim i As Integer
        Try
            strTestString(0) = "Nitrox"
            strTestString(1) = "Nitrox "
            strTestString(2) = "EAN"
            strTestString(3) = "EAN "
            strTestString(4) = "EANx"
            strTestString(5) = "EANx "
            strTestString(6) = "O2"
            strTestString(7) = "O2 "
            strTestString(8) = "O2="
            strTestString(9) = "O2 = "
            ParseGas = 0
            For i = 0 To UBound(strTestString)
                If InStr(1, strGas, strTestString(i)) > 0 Then
                    ParseGas = Val(Mid(strGas, InStr(1, strGas, strTestString(i)) + Len(strTestString(i))))
                End If
            Next i
            ' Falls back to 21 when no number was found and the text contains "Air", and also for
            ' an empty string; any other text without a number stays 0.
            If ParseGas = 0 And InStr(1, strGas, "Air") Then
                ParseGas = 21
            End If
            If ParseGas = 0 And strGas = "" Then
                ParseGas = 21
            End If
        Catch ex As Exception
            ' On an error, a value already parsed is kept and only a zero result becomes 21.
            If ParseGas = 0 Then ParseGas = 21
        End Try
    End Function

    ''' <summary>
    ''' Sorts the Obtavan entries (the SortOrd). NumberMode = sort by Divenumber, false = sort by Date of Dive.
    ''' </summary>
    ''' <param name="SortMode">Select sort mode - Date or Number</param>
    ''' <param name="StartNumber">The divenumber to begin with (normally 1)</param>
    Public Shared Sub SortDives(ByVal SortMode As eSortMode, ByVal StartNumber As Integer)
        ' Every dive is renumbered consecutively from StartNumber in the chosen order, by date and
        ' then entry time or by the current number; with StartNumber 1 and three dives the numbers
        ' become 1, 2 and 3.
        Dim strSQL As String
        If SortMode = eSortMode.DateTime Then
            strSQL = "SELECT ID, Number, Updated FROM Logbook ORDER BY Divedate, Entrytime"
        Else ' Number
            strSQL = "SELECT ID, Number, Updated FROM Logbook ORDER BY Number"
        End If

        Dim i As Integer = StartNumber

        LogDB.LoadData(strSQL, "Sort")
        ' When no rows exist, nothing is saved.
        If LogDB.DBTable.Rows.Count > 0 Then
            For Each DiveRow As DataRow In LogDB.DBTable.Rows
                DiveRow.Item("Updated") = DateTime.UtcNow
                DiveRow.Item("Number") = i
                i += 1
            Next
            LogDB.UpdateData(LogDB.DBTable)
        End If
    End Sub

    ''' <summary>
    ''' Merge Multiple Dives into one Dive
    ''' </summary>
    ''' <param name="IDs">Array of DiveIDs</param>
    Public Shared Sub MergeDives(ByVal IDs() As Long, OwnerForm As Windows.Window)
        ' The totals are merged into the row of IDs(0): dive times are summed, the greatest depth
        ' and the lowest water temperature are kept, end pressure comes from the last dive, and
        ' the profile strings are joined in array order. The other dives are not deleted here.
        Dim DiveData As New Dive
        Dim DivePB As New ProfileBuilder()
        Dim strEndTime As DateTime
        Dim appendProfile As Boolean = False
        Dim appendAnswered As Boolean = False
        Dim AskAppend As Boolean = False
        Dim Ts As New TimeSpan(0, 5, 0)
        Dim dtStartTime As DateTime

        Dim NewDiveRow As DataRow
        ' Builds a header such as "<Dives> 12 + 13 + "; later the Substring call drops the last
        ' three characters to remove the trailing " + ".
        Dim strResult As String = LngDLL.LoadText(13273) & " " 'Dives
        ' Starting at 999 lets the first real water temperature replace it as the minimum.
        DiveData.Watertemp = 999

        For i As Integer = 0 To IDs.Length - 1
            LogDB.LoadData("SELECT * FROM Logbook WHERE ID=" & IDs(i), "Logbook")

            ' Assumes each ID exists; the first returned row is used.
            NewDiveRow = LogDB.DBTable.Rows(0)

            'Divenumber
            strResult &= FormatTo.ToNumericInt(NewDiveRow.Item("Number")) & " + "

            'Divetime
            DiveData.Divetime += FormatTo.ToNumericDbl(NewDiveRow.Item("Divetime"))

            'Depth
            If FormatTo.ToNumericDbl(NewDiveRow.Item("Depth")) > DiveData.Depth Then
                DiveData.Depth = FormatTo.ToNumericDbl(NewDiveRow.Item("Depth"))
            End If

            'Check if Dives are within one hour
            If Not FormatTo.IsNull(NewDiveRow.Item("Entrytime")) Then
                ' The gap is this dive's start minus the previous dive's end: a dive from 10:00
                ' lasting 40 minutes ends at 10:40, so a next start at 11:05 gives 25 minutes.
                ' Dives without an entry time leave the previous end unchanged.
                dtStartTime = FormatTo.CombineDateTime(NewDiveRow.Item("Divedate"), FormatTo.ToTimeString(NewDiveRow.Item("Entrytime")))
                Ts = dtStartTime.Subtract(strEndTime)
                strEndTime = dtStartTime.AddMinutes(FormatTo.ToNumericInt(NewDiveRow.Item("Divetime")))

                'Append profile if needed
                If i > 0 AndAlso Ts.TotalMinutes < 60 Then
                    ' The question is asked at most once, and the answer applies to every later
                    ' gap under 60 minutes.
                    If Not appendAnswered Then
                        Dim frmFS As New frmTaskDialog
                        frmFS.Owner = OwnerForm
                        frmFS.Buttons = System.Windows.Forms.MessageBoxButtons.YesNo
                        frmFS.Title = LngDLL.LoadText(18142) 'Merge Dives
                        frmFS.lblHeader.Text = strResult.Substring(0, strResult.Length - 3)
                        frmFS.lblMessage.Text = LngDLL.LoadText(18146, IDs.Length.ToString) 'Do you really want to merge the previous dives
                        frmFS.txtInput.Visibility = Visibility.Collapsed
                        frmFS.chkOption.Visibility = Visibility.Visible
                        frmFS.chkOption.Content = LngDLL.LoadText(18348) '<Click here to auto fill gap between dives>
                        frmFS.picIcon.Source = Tools.SystemTools.GetSystemIcon(Drawing.SystemIcons.Question)
                        AskAppend = True
                        ' Closing the dialog without confirming ends the merge before anything is
                        ' saved.
                        If frmFS.ShowDialog Then
                            appendProfile = frmFS.chkOption.IsChecked
                            appendAnswered = True
                        Else
                            Return
                        End If

                    End If
                    If appendProfile Then
                        ' The gap is added to the profile before the next dive's profile is
                        ' joined, so it falls between the two profiles, and its minutes are added
                        ' to the merged dive time.
                        DivePB.ExtendProfile(Ts)

                        'Merge merge Divetime again bacause of new divetime
                        DiveData.Divetime += Ts.TotalMinutes
                    End If
                End If
            End If

            'Merge profiles    //1st float "F1", "F2" , 2nd RBT "R", 3rd heartrate, 4th Comment, 5th Warningdata
            DivePB.Interval = FormatTo.ToNumericInt(NewDiveRow.Item("ProfileInt"))
            ' Profile strings are joined as they are stored, so each dive's points follow the
            ' previous dive's points.
            DivePB.Profile(1) &= FormatTo.ToNormalString(NewDiveRow.Item("Profile"))
            DivePB.Profile(2) &= FormatTo.ToNormalString(NewDiveRow.Item("Profile2"))
            DivePB.Profile(3) &= FormatTo.ToNormalString(NewDiveRow.Item("Profile3"))
            DivePB.Profile(4) &= FormatTo.ToNormalString(NewDiveRow.Item("Profile4"))
            DivePB.Profile(5) &= FormatTo.ToNormalString(NewDiveRow.Item("Profile5"))

            ' A dive without a main profile stops the merge; the profile text joined so far is
            ' discarded, because nothing has been saved yet.
            If FormatTo.ToNormalString(NewDiveRow.Item("Profile")) = "" Then
                MessageBox.Show(LngDLL.LoadText(18144), LngDLL.LoadText(18142), MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If
            If i > 0 Then
                ' All dives must share one profile interval, because the joined profile is saved
                ' with a single ProfileInt.
                If DiveData.ProfileInt <> FormatTo.ToNumericInt(NewDiveRow.Item("ProfileInt")) Then
                    MessageBox.Show(LngDLL.LoadText(18145), LngDLL.LoadText(18142), MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                End If
            End If

            DiveData.ProfileInt = FormatTo.ToNumericInt(NewDiveRow.Item("ProfileInt"))

            If i = IDs.Length - 1 Then
                ' Only the last dive supplies the end pressure.
                DiveData.PresE = FormatTo.ToNumericDbl(NewDiveRow.Item("PresE"))
            End If

            'Watertemp
            If FormatTo.ToNumericDbl(NewDiveRow.Item("Watertemp")) < DiveData.Watertemp Then
                DiveData.Watertemp = FormatTo.ToNumericDbl(NewDiveRow.Item("Watertemp"))
            End If

        Next

        ' When the gap dialog was never shown, the merge is confirmed here instead, with Yes as
        ' the default button.
        If Not AskAppend Then
            If Not MessageBox.Show(strResult.Substring(0, strResult.Length - 3) & vbNewLine & vbNewLine &
                LngDLL.LoadText(18146, IDs.Length.ToString), LngDLL.LoadText(18142), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                Return
            End If
        End If

        ' The first dive is loaded again, because DBTable now holds the last dive loaded in the
        ' loop.
        LogDB.LoadData("SELECT * FROM Logbook WHERE ID=" & IDs(0), "Logbook")
        NewDiveRow = LogDB.DBTable.Rows(0)
        NewDiveRow.Item("Divetime") = DiveData.Divetime
        NewDiveRow.Item("Depth") = DiveData.Depth
        NewDiveRow.Item("Profile") = DivePB.Profile(1)
        NewDiveRow.Item("Profile2") = DivePB.Profile(2)
        NewDiveRow.Item("Profile3") = DivePB.Profile(3)
        NewDiveRow.Item("Profile4") = DivePB.Profile(4)
        NewDiveRow.Item("Profile5") = DivePB.Profile(5)
        NewDiveRow.Item("ProfileInt") = DivePB.Interval
        NewDiveRow.Item("PresE") = FormatTo.ToDBNullOrDouble(DiveData.PresE)
        NewDiveRow.Item("Watertemp") = FormatTo.ToDBNullOrDouble(DiveData.Watertemp)
        NewDiveRow.Item("Updated") = DateTime.UtcNow
        LogDB.UpdateData(LogDB.DBTable)
    End Sub

    ''' <summary>
    ''' CopyDive first creates a full duplicate, including child rows, to receive the second half.
    ''' The original row keeps the profile points before Position, and the copy gets the points from
    ''' Position on, with its date and entry time moved forward by the first part's dive time.
    ''' </summary>
    Public Shared Sub SplitDive(ByVal ID As Integer, ByVal Position As Integer)

        Dim oldID As Integer = ID
        'Copy old dive
        Dim newID As Integer = CopyDive(ID)

        'Load old dive
        Dim strSQL As String = "SELECT * FROM Logbook WHERE ID=" & oldID.ToString
        ' The old dive is reloaded because CopyDive left DBTable holding a child table.
        LogDB.LoadData(strSQL, "Logbook")

        Dim oldDiveRow As DataRow = LogDB.DBTable.Rows(0)
        Dim pbOld As ProfileBuilder = New ProfileBuilder(FormatTo.ToNumericInt(oldDiveRow.Item("ProfileInt")),
                                               FormatTo.ToNormalString(oldDiveRow.Item("Profile")),
                                               FormatTo.ToNormalString(oldDiveRow.Item("Profile2")),
                                               FormatTo.ToNormalString(oldDiveRow.Item("Profile3")),
                                               FormatTo.ToNormalString(oldDiveRow.Item("Profile4")),
                                               FormatTo.ToNormalString(oldDiveRow.Item("Profile5")))
        ' Each builder runs CalcValues before its strings or computed values are read.
        pbOld.CalcValues()

        'shorten first logbook entry
        Dim pbNew1 As ProfileBuilder = New ProfileBuilder(pbOld.Interval,
                                        pbOld.GetProfileString(1, 0, Position),
                                        pbOld.GetProfileString(2, 0, Position),
                                        pbOld.GetProfileString(3, 0, Position),
                                        pbOld.GetProfileString(4, 0, Position),
                                        pbOld.GetProfileString(5, 0, Position))
        pbNew1.CalcValues()

        'shorten second logbook entry
        Dim pbNew2 As ProfileBuilder = New ProfileBuilder(pbOld.Interval,
                                        pbOld.GetProfileString(1, Position),
                                        pbOld.GetProfileString(2, Position),
                                        pbOld.GetProfileString(3, Position),
                                        pbOld.GetProfileString(4, Position),
                                        pbOld.GetProfileString(5, Position))
        pbNew2.CalcValues()

        'Get date and entrytime of first dive
        pbNew1.Append1()
        ' The second part starts where the first part ends: an entry at 10:00 with a first part of
        ' 25 minutes gives 10:25.
        Dim dt2 As DateTime = FormatTo.CombineDateTime(oldDiveRow.Item("Divedate"), FormatTo.ToTimeString(oldDiveRow.Item("Entrytime")))
        dt2 = dt2.AddMinutes(pbNew1.DiveTime)

        'Save first profile
        oldDiveRow.Item("Updated") = DateTime.UtcNow
        oldDiveRow.Item("Divetime") = pbNew1.DiveTime
        oldDiveRow.Item("Depth") = pbNew1.MaxDepth
        oldDiveRow.Item("Watertemp") = pbNew1.MinTemp
        oldDiveRow.Item("Profile") = pbNew1.Profile(1)
        oldDiveRow.Item("Profile2") = pbNew1.Profile(2)
        oldDiveRow.Item("Profile3") = pbNew1.Profile(3)
        oldDiveRow.Item("Profile4") = pbNew1.Profile(4)
        oldDiveRow.Item("Profile5") = pbNew1.Profile(5)
        ' The first row is saved before the copy is loaded, because that load replaces DBTable.
        LogDB.UpdateData(LogDB.DBTable)

        'Save second profile
        strSQL = "SELECT * FROM Logbook WHERE ID=" & newID.ToString
        LogDB.LoadData(strSQL, "Logbook")

        Dim newDiveRow As DataRow = LogDB.DBTable.Rows(0)
        newDiveRow.Item("Divedate") = dt2.ToShortDateString
        newDiveRow.Item("Entrytime") = FormatTo.ToEntrytime(dt2)
        newDiveRow.Item("Updated") = DateTime.UtcNow
        newDiveRow.Item("Divetime") = pbNew2.DiveTime
        newDiveRow.Item("Depth") = pbNew2.MaxDepth
        newDiveRow.Item("Watertemp") = pbNew2.MinTemp
        newDiveRow.Item("Profile") = pbNew2.Profile(1)
        newDiveRow.Item("Profile2") = pbNew2.Profile(2)
        newDiveRow.Item("Profile3") = pbNew2.Profile(3)
        newDiveRow.Item("Profile4") = pbNew2.Profile(4)
        newDiveRow.Item("Profile5") = pbNew2.Profile(5)
        LogDB.UpdateData(LogDB.DBTable)
    End Sub

    ''' <summary>
    ''' All tanks of the dive are renumbered 1..n in SortOrd order; the row whose ID equals TankID
    ''' swaps places with the one above. With three tanks and the second as target, the rows get 2,
    ''' 1 and 3; a target already first simply keeps 1.
    ''' </summary>
    Public Shared Sub TankMoveUp(DiveID As Integer, TankID As Integer)
        Dim strSQL As String = String.Format("SELECT * FROM Tank WHERE LogID={0} ORDER BY SortOrd", DiveID)
        LogDB.LoadData(strSQL, "Tanks")
        Dim drCurrent As DataRow
        Dim i As Integer
        If LogDB.DBTable.Rows.Count > 0 Then
            For i = 1 To LogDB.DBTable.Rows.Count
                drCurrent = LogDB.DBTable.Rows(i - 1)
                If drCurrent.Item("ID") = TankID AndAlso i > 1 Then
                    drCurrent.Item("Updated") = DateTime.UtcNow
                    drCurrent.Item("SortOrd") = i - 1 'Set current to one higher
                    ' The loop index is stepped back to update the previous row and then restored,
                    ' so the loop continues with the row after the target.
                    i -= 1
                    drCurrent = LogDB.DBTable.Rows(i - 1)
                    drCurrent.Item("Updated") = DateTime.UtcNow
                    drCurrent.Item("SortOrd") = i + 1 'Set previous one lower
                    i += 1
                Else
                    drCurrent.Item("Updated") = DateTime.UtcNow
                    drCurrent.Item("SortOrd") = i 'Make a consecutive order
                End If
            Next
            ' The changed rows are saved through the data set table named "Tanks", the name used
            ' for this load.
            LogDB.UpdateData(LogDB.DBDataSet, "Tanks", LogDB.DBDataAdapterOle)
        End If
    End Sub

    ''' <summary>
    ''' Mirror of TankMoveUp: the target swaps with the row below. With three tanks and the first as
    ''' target, the rows get 2, 1 and 3, and the index skip leaves the swapped neighbour untouched
    ''' afterwards; a target already last keeps its number.
    ''' </summary>
    Public Shared Sub TankMoveDown(DiveID As Integer, TankID As Integer)
        Dim strSQL As String = String.Format("SELECT * FROM Tank WHERE LogID={0} ORDER BY SortOrd", DiveID)
        LogDB.LoadData(strSQL, "Tanks")
        Dim drCurrent As DataRow
        Dim i As Integer
        If LogDB.DBTable.Rows.Count > 0 Then
            For i = 1 To LogDB.DBTable.Rows.Count
                drCurrent = LogDB.DBTable.Rows(i - 1)
                If drCurrent.Item("ID") = TankID AndAlso i < LogDB.DBTable.Rows.Count Then
                    drCurrent.Item("Updated") = DateTime.UtcNow
                    drCurrent.Item("SortOrd") = i + 1 'Set current to one lower
                    i += 1
                    drCurrent = LogDB.DBTable.Rows(i - 1)
                    drCurrent.Item("Updated") = DateTime.UtcNow
                    drCurrent.Item("SortOrd") = i - 1 'Set next one higher
                Else
                    drCurrent.Item("Updated") = DateTime.UtcNow
                    drCurrent.Item("SortOrd") = i 'Make a consecutive order
                End If
            Next
            LogDB.UpdateData(LogDB.DBDataSet, "Tanks", LogDB.DBDataAdapterOle)
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation first; after Yes the UUID is logged only when exactly one tank row
    ''' matches, the delete runs anyway, and True is returned. After No, False is returned and
    ''' nothing changes.
    ''' </summary>
    Public Shared Function DeleteTank(ByVal TankID As Integer) As Boolean
        If MessageBox.Show(LngDLL.LoadText(4562),
                            LngDLL.LoadText(4556),
                            MessageBoxButton.YesNo,
                            MessageBoxImage.Exclamation) = MessageBoxResult.Yes Then

            'Delete tank
            LogDB.LoadData("SELECT UUID FROM Tank WHERE ID=" & TankID.ToString, "Tank")
            If LogDB.DBTable.Rows.Count = 1 Then
                LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')",
                                        LogDB.GetNextID("DeletedRecords"),
                                        LogDB.DBTable.Rows(0).Item("UUID"),
                                        DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
            End If

            Dim strSQL As String = "DELETE FROM Tank WHERE ID=" & TankID.ToString
            LogDB.SQLQuery(strSQL)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The new ID, sort position and tank number are read before the limit check. The values fill
    ''' the INSERT placeholders in order, with 21 as O2 and the PPO2 limits inserted as unquoted
    ''' numbers.
    ''' </summary>
    Public Shared Function AddTank(ByVal DiveID As Integer) As Boolean
        Dim NewID As Integer = CInt(LogDB.GetNextID("Tank"))
        Dim NewSort As Integer = Tank.GetNextSortOrd(DiveID)
        Dim NewTankID As Integer = Tank.GetNextID(DiveID)
        Dim parameters() = New Object() {NewID, DiveID, NewTankID, NewSort, 21, "0.19", "1.6", Guid.NewGuid, DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")}
        ' The main tank is kept in the Logbook row, so nine rows here make ten tanks (TankIDs 0 to 9).
        If CInt(LogDB.SQLScalar("SELECT Count(ID) FROM Tank WHERE LogID=" & DiveID, -1)) >= 9 Then
            MessageBox.Show("You can add only 10 tanks per dive.", "Add Tank", MessageBoxButton.OK, MessageBoxImage.Information)
            Return False
        Else
            Dim strSQL As String = String.Format("INSERT INTO Tank (ID, LogID, TankID, SortOrd, O2, MinPPO2, MaxPPO2, UUID, Updated) VALUES ({0}, {1}, {2}, {3}, {4}, {5}, {6}, '{7}', '{8}')", parameters)
            ' Returns True once the insert has been issued; the result of SQLQuery is not checked.
            LogDB.SQLQuery(strSQL)
            Return True
        End If
    End Function


End Class
End Namespace
