' Merges a SQLite logbook file into the database held by LogDB, and also builds a short preview of
' the dives in that file. Import reads the target's table names, keeps those the source also has,
' and handles DBInfo separately. It first takes the source DBInfo's UUID and, when the source is
' newer, its DivetimeOffset. Then, per table, it optionally deletes target rows whose UUID is
' absent from the source, inserts or overwrites rows matched by UUID, and writes the table back.
' The DeleteRows property switches the deletion step, and both progress events fire once per
' merged table.
Imports System.Data
Imports System.IO
Imports System.Windows
Imports Alrevo.Converter

Namespace Alrevo.Import
    Public Class SQLite
        Inherits Import.ImportBase

        ''' <summary>
        ''' CurCount counts tables merged so far. Count is the number of target tables other than
        ''' DBInfo, including those the source lacks, so CurCount can finish below Count.
        ''' </summary>
        Public Event ImportProgress(ByVal CurCount As Integer, ByVal Count As Integer)
        Public Event ImportProgress2(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
        ''' <summary>
        ''' Orphaned rows in these tables are deleted without asking the user. Every other table
        ''' needs a Yes in the confirmation dialog.
        ''' </summary>
        Private ExcludeTableConfirm() As String = {"FishRel", "DeletedRecords", "Signature", "Userdefined"}
        Private m_DeleteRows As Boolean = True

        ''' <summary>
        ''' When False, Import skips the deleted-record check entirely, so it only adds and updates
        ''' rows.
        ''' </summary>
        Public Property DeleteRows As Boolean
            Get
                Return m_DeleteRows
            End Get
            Set(Value As Boolean)
                m_DeleteRows = Value
            End Set
        End Property

        ''' <summary>
        ''' Fills m_PreviewList with one "Number - short date" entry per logbook dive in the source
        ''' file, ordered by dive number. On an open failure it shows an error and leaves the list
        ''' cleared.
        ''' </summary>
        Public Overrides Sub CreatePreview()
            Dim DBtemp As New DBConn
            Dim DRow As DataRow

            ClearPreview()

            DBtemp.DBType = DBConn.DBTypes.SQLiteDB
            DBtemp.DBFile = m_ImportFile

            If Not DBtemp.OpenDB Then
                MessageBox.Show("Error opening SQLite database!", "Converting...", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            Try
            DBtemp.LoadData("SELECT Number, Divedate FROM Logbook ORDER BY Number", "Logbook")
            For Each DRow In DBtemp.DBTable.Rows
                ' Divedate goes through Format.ToNormalString before Date.Parse, so a value the
                ' parser rejects throws here; Finally still closes the source.
                m_PreviewList.Add(DRow("Number") & " - " & Date.Parse(Format.ToNormalString(DRow("Divedate"))).ToShortDateString)
            Next
            Finally
                DBtemp.CloseDB()
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing when the import file is missing or empty. Any exception after opening the
        ''' source passes to the caller, and the Finally block still closes the source.
        ''' </summary>
        Public Overrides Sub Import()
            Dim DBtemp As New DBConn
            Dim DRowSQ As DataRow
            Dim DRowMdb As DataRow
            Dim DRowsMdb() As DataRow
            Dim DTable As DataTable
            Dim Tables As New List(Of String)
            Dim TablesSQ As List(Of String)
            Dim strTable As String
            Dim Exists As Boolean
            Dim cnt As Integer
            Dim Updated1 As DateTime
            Dim Updated2 As DateTime
            Dim TimeDiff As TimeSpan
            Dim i As Integer
            Dim strDataInfo As Date
            Dim strDataInfo2 As Date
            Dim UUID As Guid
            Dim DeletedList As New List(Of String)

            If File.Exists(m_ImportFile) Then
                Dim fInfo As New FileInfo(m_ImportFile)
                If fInfo.Length <> 0 Then
                    'Open old SQLite database
                    DBtemp.DBType = DBConn.DBTypes.SQLiteDB
                    DBtemp.DBFile = m_ImportFile
                    If Not DBtemp.OpenDB Then
                        MessageBox.Show("Error opening SQLite database!", "Converting...", MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If

                    Try
                    ' Table names come from the target. Loop entries are later skipped when the
                    ' source has no table of the same name.
                    DTable = LogDB.GetTableNames
                    For Each DRowSQ In DTable.Rows
                        If DRowSQ("TABLE_TYPE").ToString.ToUpper = "TABLE" Then
                            Tables.Add(DRowSQ("TABLE_NAME").ToString)
                        End If
                    Next
                    ' DBInfo is not merged row by row; only its UUID and DivetimeOffset are copied
                    ' below.
                    Tables.Remove("DBInfo")

                    DBtemp.LoadData("SELECT * FROM DBInfo", "DBInfo")
                    ' Expects the source DBInfo to hold at least one row; only the first is read.
                    DRowSQ = DBtemp.DBTable.Rows(0)

                    'Check dive time offset
                    strDataInfo = Format.ToDateOrEmptyDate(LogDB.SQLScalar("SELECT Updated FROM DBInfo", -1))
                    If IsDate(DRowSQ("Updated")) Then
                        strDataInfo2 = Date.Parse(DRowSQ("Updated").ToString)
                    End If
                    ' Target Updated minus source Updated. A source Updated that is not a date
                    ' leaves strDataInfo2 at Date.MinValue, which makes the difference
                    ' non-negative. A source one day newer gives minus one day.
                    TimeDiff = strDataInfo.Subtract(strDataInfo2)

                    'Check and correct UUIDs
                    Try
                        ' An unreadable source UUID is replaced by a fresh Guid, so the target
                        ' DBInfo always gets a valid value.
                        UUID = New Guid(DRowSQ("UUID").ToString)
                    Catch ex As Exception
                        UUID = Guid.NewGuid
                    End Try
                    ' No WHERE clause, so every DBInfo row in the target gets this UUID.
                    LogDB.SQLQuery(String.Format("UPDATE DBInfo SET UUID='{0}'", UUID.ToString))

                    'Check DivetimeOffset
                    If TimeDiff.TotalSeconds < 0 Then
                        ' Runs only when the source is newer.
                        LogDB.SQLQuery(String.Format("UPDATE DBInfo SET DivetimeOffset={0}", Format.ToNULLStringOrValue(DRowSQ("DivetimeOffset"), True)))
                    End If

                    'Clear default values if new database
                    If LogDB.IsEmptyDB Then
                        ' Runs before any table is merged, while the target still counts as empty.
                        LogDB.ClearDefaultEntries()
                    End If

                    'Loop and import tables
                    TablesSQ = DBtemp.GetTableNamesList
                    ' cnt counts merged tables for the progress events.
                    cnt = 0
                    DeletedList.Clear()
                    For Each strTable In Tables
                        If TablesSQ.Contains(strTable) Then
                            DBtemp.LoadData("SELECT * FROM " & strTable, strTable)
                            LogDB.LoadData("SELECT * FROM " & strTable, strTable)

                            If m_DeleteRows Then
                                'Check for deleted records
                                DeletedList.Clear()
                                ' The loop reads a snapshot of the target rows rather than
                                ' LogDB.DBTable itself.
                                DTable = LogDB.DBTable.Copy
                                For Each DRowMdb In DTable.Rows
                                    Try
                                        ' A local row without a valid UUID cannot be addressed by
                                        ' UUID, so it is not queued for deletion.
                                        UUID = New Guid(DRowMdb("UUID").ToString)
                                    Catch ex As Exception
                                        Continue For
                                    End Try
                                    ' DataTable.Select compares against the default hyphenated
                                    ' Guid string, so source UUIDs must be stored in that form to
                                    ' match.
                                    DRowsMdb = DBtemp.DBTable.Select("UUID='" & UUID.ToString & "'")
                                    If DRowsMdb.GetLength(0) = 0 Then
                                        ' The DELETE uses the braced "B" form of the Guid, unlike
                                        ' the filter above.
                                        DeletedList.Add(String.Concat("DELETE FROM ", strTable, " WHERE UUID=", UUID.ToString("B")))
                                    End If
                                Next
                                If DeletedList.Count > 0 Then
                                    ' OrElse skips the dialog for excluded tables. The dialog
                                    ' defaults to Yes.
                                    If ExcludeTableConfirm.Contains(strTable) OrElse _
                                        MessageBox.Show(GetDeleteMessage(strTable, DeletedList.Count), "Importing...", MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                                        'Delete rows
                                        For i = 0 To DeletedList.Count - 1
                                            LogDB.SQLQuery(DeletedList(i))
                                        Next
                                        ' Reloads so the update pass below does not match rows
                                        ' that were just deleted.
                                        LogDB.LoadData("SELECT * FROM " & strTable, strTable)
                                    End If
                                End If
                            End If

                            'Update rows
                            For Each DRowSQ In DBtemp.DBTable.Rows
                                Try
                                    ' A source row with an unreadable UUID gets a fresh Guid. That
                                    ' Guid matches nothing, so the row is always inserted as new.
                                    UUID = New Guid(DRowSQ("UUID").ToString)
                                Catch ex As Exception
                                    UUID = Guid.NewGuid
                                End Try
                                'Find matching rows
                                DRowsMdb = New DataRow() {}
                                ' Linear scan comparing string forms. Only the first match is
                                ' kept, and DRowsMdb stays empty when none is found.
                                For Each DRowMdb In LogDB.DBTable.Rows
                                    If DRowMdb("UUID").ToString = UUID.ToString Then ReDim DRowsMdb(0) : DRowsMdb(0) = DRowMdb : Exit For
                                Next

                                'New or updated row
                                If DRowsMdb.GetLength(0) = 0 Then
                                    DRowMdb = LogDB.DBTable.NewRow
                                    Exists = False
                                Else
                                    DRowMdb = DRowsMdb(0)
                                    Exists = True
                                    ' The reset keeps a value left from an earlier row or from the
                                    ' DBInfo check out of this comparison.
                                    TimeDiff = TimeSpan.Zero
                                    Updated1 = Nothing
                                    Updated2 = Nothing
                                    If IsDate(DRowMdb("Updated")) Then
                                        Updated1 = CType(DRowMdb("Updated"), Date)
                                    End If
                                    If IsDate(DRowSQ("Updated")) Then
                                        Updated2 = Date.Parse(DRowSQ("Updated").ToString)
                                    End If
                                    ' An Updated value that is not a date counts as Date.MinValue.
                                    ' A target without one and a source with one gives a negative
                                    ' difference, so the target row is overwritten. If both are
                                    ' missing the difference is zero and the row is kept.
                                    TimeDiff = Updated1.Subtract(Updated2)
                                End If

                                ' New rows are always filled. Matched rows are overwritten only
                                ' when the source copy is strictly newer.
                                If (Exists = False) Or (TimeDiff.TotalSeconds < 0) Then
                                    For i = 0 To DBtemp.DBTable.Columns.Count - 1
                                        ' Only columns present in both tables are copied; the
                                        ' others keep their target value or default.
                                        If DRowMdb.Table.Columns.IndexOf(DBtemp.DBTable.Columns(i).ColumnName) > -1 Then
                                            If Format.IsNull(DRowSQ(i)) Then
                                                DRowMdb(DBtemp.DBTable.Columns(i).ColumnName) = DBNull.Value
                                            Else
                                                Select Case Type.GetTypeCode(DBtemp.DBTable.Columns(i).DataType)
                                                    'Important: Single does not use the decimal comma!!!
                                                    Case TypeCode.Single
                                                        ' The source value is parsed as Double from its
                                                        ' string form.
                                                        DRowMdb(DBtemp.DBTable.Columns(i).ColumnName) = Double.Parse(DRowSQ(DBtemp.DBTable.Columns(i).ColumnName))
                                                    Case Else
                                                        Select Case DBtemp.DBTable.Columns(i).ColumnName
                                                            Case "ID"
                                                                ' Only new rows get a fresh ID when the source ID is
                                                                ' taken. Existing matched rows take the source ID
                                                                ' only while no row holds it, else keep their own.
                                                                If LogDB.IDExists(LogDB.DBTable, CType(DRowSQ("ID"), Long)) Then
                                                                    If Not Exists Then DRowMdb("ID") = LogDB.GetNextID(LogDB.DBTable)
                                                                Else
                                                                    Try
                                                                        DRowMdb("ID") = DRowSQ("ID")
                                                                    Catch ex As Exception
                                                                        DRowMdb("ID") = LogDB.GetNextID(LogDB.DBTable)
                                                                    End Try
                                                                End If
                                                            Case "UUID"
                                                                ' Writes the Guid used for matching, which is a
                                                                ' fresh one when the source UUID was unreadable.
                                                                DRowMdb("UUID") = UUID
                                                            Case "Entrytime"
                                                                ' The parsed time passes through
                                                                ' Format.ToShortTimeString and is converted back to
                                                                ' Date.
                                                                DRowMdb("Entrytime") = CType(Format.ToShortTimeString(Date.Parse(CType(DRowSQ(i), String))), Date)
                                                            Case "Updated"
                                                                ' Updated1 is reused here as the TryParse output. An
                                                                ' unparseable value stores DBNull, not a default
                                                                ' date.
                                                                If Date.TryParse(DRowSQ(i), Updated1) Then
                                                                    DRowMdb("Updated") = Updated1
                                                                Else
                                                                    DRowMdb("Updated") = DBNull.Value
                                                                End If
                                                            Case "Divedate", "CertDate", "Birthdate", "DateP", "DateR", "DateRN", "LastMediCheck"
                                                                ' These date columns are parsed and then passed
                                                                ' through Format.ToDateWithoutTime.
                                                                DRowMdb(DBtemp.DBTable.Columns(i).ColumnName) = Format.ToDateWithoutTime(Date.Parse(DRowSQ(DBtemp.DBTable.Columns(i).ColumnName)))
                                                            Case Else
                                                                DRowMdb(DBtemp.DBTable.Columns(i).ColumnName) = DRowSQ(DBtemp.DBTable.Columns(i).ColumnName)
                                                        End Select
                                                End Select
                                            End If
                                        End If
                                    Next
                                    ' A matched row is edited in place and is already in the
                                    ' table; only new rows need adding.
                                    If Not Exists Then LogDB.DBTable.Rows.Add(DRowMdb)
                                End If
                            Next
                            ' Pushes inserts, updates and any earlier deletions of this table back
                            ' through LogDB's adapter.
                            LogDB.UpdateData(LogDB.DBDataSet, strTable, LogDB.DBDataAdapterOle)
                            cnt += 1
                            RaiseEvent ImportProgress(cnt, Tables.Count)
                            ' The first two arguments are always zero here.
                            RaiseEvent ImportProgress2(0, 0, cnt, Tables.Count)
                        End If
                    Next
                    Finally
                        DBtemp.CloseDB()
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the text for the delete confirmation dialog: a shared template filled with the
        ''' row count and a label chosen per table. Tables not listed use the label at ID2 + 12.
        ''' </summary>
        Private Function GetDeleteMessage(ByVal TableName As String, ByVal Count As Integer) As String
            Const ID1 = 22000, ID2 = 22001

            ' The template is loaded with "{0}" and "{1}" as arguments. String.Format below then
            ' fills {0} with Count and {1} with the table label.
            GetDeleteMessage = lngDLL.LoadText(ID1, "{0}", "{1}")

            Select Case TableName
                Case "Brevets" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2))
                ' Bookmarks takes its label from a text id outside the ID2 range.
                Case "Bookmarks" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(18333))
                Case "Buddy" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2 + 1))
                Case "City" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2 + 2))
                Case "Country" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2 + 3))
                Case "Divetype" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2 + 4))
                Case "Equipment" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2 + 5))
                Case "Fish" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2 + 13))
                Case "Logbook" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2 + 6))
                Case "Pictures" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2 + 7))
                Case "Place" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2 + 8))
                Case "Shop" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2 + 9))
                Case "Tank" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2 + 10))
                Case "Trip" : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2 + 11))
                Case Else : GetDeleteMessage = String.Format(GetDeleteMessage, Count, lngDLL.LoadText(ID2 + 12))
            End Select
        End Function
    End Class
End Namespace
