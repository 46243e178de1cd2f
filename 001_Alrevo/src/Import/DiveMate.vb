' Copies dives from a SQLite logbook file into the application's LogDB table. CreatePreview lists
' the source Logbook rows in Number order. Import reads the same rows in the same order, so a
' row's position matches the indexes stored in m_PreviewListSel. Each imported row is matched
' against LogDB by UUID or, for Logbook, by the same dive date and entry time. With AutoMerge on,
' a matched row is left unchanged; otherwise a new row is built column by column, and each table
' is written back with progress reported through two events.
Imports System.Data.OleDb
Imports System.IO
Imports System.Data.SQLite
Imports System.Windows
Imports Alrevo.Converter

Namespace Alrevo.Import
Public Class DiveMate
    Inherits ImportBase

    ''' <summary>
    ''' Raised once per processed table: CurCount is the number of tables done and Count is the
    ''' number of names in m_ImportLB.
    ''' </summary>
    Public Event ImportProgress(ByVal CurCount As Integer, ByVal Count As Integer)
    ''' <summary>
    ''' Raised for each handled row with its source number, the number it has in the log, the
    ''' running count and the expected total.
    ''' </summary>
    Public Event ImportProgress2(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
    ''' <summary>
    ''' Defaults to True, so every source row is handled whatever the selection, and matched rows
    ''' are skipped rather than added twice.
    ''' </summary>
    Private _AutoMerge As Boolean = True
    Public Property AutoMerge() As Boolean
        Set(ByVal value As Boolean)
            _AutoMerge = value
        End Set
        Get
            Return _AutoMerge
        End Get
    End Property

    ''' <summary>
    ''' Entries follow Number order, so rows numbered 3 and 5 give "3 - date" at index 0 and "5 -
    ''' date" at index 1; Import relies on these positions.
    ''' </summary>
    Public Overrides Sub CreatePreview()
        Dim m_DB As New DBConn
        Dim DBRow As DataRow

        ClearPreview()

        m_DB.DBType = DBConn.DBTypes.SQLiteDB

        m_DB.DBFile = m_ImportFile
        ' ClearPreview has already run, so a failed open leaves an empty preview.
        If Not m_DB.OpenDB Then
            MessageBox.Show("Error opening SQLite database!", "Converting...", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        m_DB.LoadData("SELECT Number, Divedate FROM Logbook ORDER BY Number", "Logbook")

        Try
        For Each DBRow In m_DB.DBTable.Rows
            ' A Divedate that DateTime.Parse cannot read throws out of the loop, but the Finally
            ' still closes the database.
            m_PreviewList.Add(DBRow("Number") & " - " & DateTime.Parse(Format.ToNormalString(DBRow("Divedate"))).ToShortDateString())
        Next

        Finally
            m_DB.CloseDB()
        End Try
    End Sub

    Public Overrides Sub Import()
        Dim m_TableNr As Integer = 0
        Dim m_ImportDB As New DBConn
        Dim ImportDBRow As DataRow
        Dim ImportNr As Integer
        Dim ImportCnt As Integer = 0
        Dim ImportAsNr As Integer
        Dim SourceRows() As DataRow
        Dim m_LDBRow As DataRow
        Dim LogDBRow As DataRow
        Dim FoundRow As Boolean
        Dim m_ColName As String
        Dim m_ColNr As Integer
        Dim m_ImportLB As New List(Of String)

        ' A missing file ends the import with no message, unlike a failed open.
        If Not File.Exists(m_ImportFile) Then Exit Sub

        ' A zero-length file is also skipped silently.
        If New FileInfo(m_ImportFile).Length = 0 Then Exit Sub

        m_ImportDB.DBType = DBConn.DBTypes.SQLiteDB
        m_ImportDB.DBFile = m_ImportFile
        If Not m_ImportDB.OpenDB Then
            MessageBox.Show("Error opening SQLite database!", "Converting...", MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Try
        ''Get all Tables to import into m_ImportLB
        m_ImportLB.Add("Logbook")

        'Read actual table names
        Dim Tables As List(Of String) = m_ImportDB.GetTableNamesList

        Dim LBImportCnt As Integer = 0
        Dim WPImportCnt As Integer = 0
        Dim NotImportCnt As Integer = 0
        ' Only Logbook is listed, and a name is processed only if the source file has that table.
        For Each m_TableName As String In m_ImportLB
            Dim ATI As Integer = 0
            'Only execute if table exists
            If Tables.Contains(m_TableName) Then
                ' The ORDER BY must match CreatePreview's query so that ATI equals the preview
                ' index of each row.
                m_ImportDB.LoadData("SELECT * FROM " & m_TableName & " ORDER BY Number", m_TableName)
                ' The whole target table is loaded; the matching loop below scans it once per
                ' imported row.
                LogDB.LoadData("SELECT * FROM " & m_TableName, m_TableName)

                Dim m_CountImports As Integer
                ' Sets the progress total: all source rows when importing everything or merging,
                ' otherwise the number of selected rows.
                If m_ImportAll OrElse AutoMerge Then
                    m_CountImports = m_ImportDB.DBTable.Rows.Count
                Else
                    m_CountImports = m_PreviewListSel.Count
                End If

                Try
                For Each ImportDBRow In m_ImportDB.DBTable.Rows
                    ' While AutoMerge is True this condition holds for every row, so the preview
                    ' selection only limits the import when AutoMerge is off.
                    If m_PreviewListSel.Contains(ATI) Or m_ImportAll Or AutoMerge Then
                        ImportNr = Format.ToNumericInt(ImportDBRow("Number"))

                        'UUID
                        Dim uuid As Guid
                        ' A missing or unreadable UUID gets a new Guid, so such a row can only
                        ' match an existing dive by date and time.
                        Try
                            uuid = New Guid(ImportDBRow("UUID").ToString)
                        Catch e As Exception
                            uuid = Guid.NewGuid
                        End Try

                        'Search for identical
                        Dim m_LDBRows(-1) As DataRow
                        ' The first match wins, either the same UUID or, for Logbook, an equal
                        ' combined Divedate and Entrytime; the GoTo ends the scan at that row.
                        For Each m_LDBRow In LogDB.DBTable.Rows
                            If m_LDBRow("UUID").ToString = uuid.ToString Then
                                ReDim m_LDBRows(0)
                                m_LDBRows(0) = m_LDBRow
                                GoTo Ende
                            ElseIf m_TableName = "Logbook" Then
                                ''Check for same Date and Time
                                If Format.CombineDateTime(m_LDBRow("Divedate"), m_LDBRow("Entrytime")) = Format.CombineDateTime(ImportDBRow("Divedate"), ImportDBRow("Entrytime")) Then
                                    ReDim m_LDBRows(0)
                                    m_LDBRows(0) = m_LDBRow
                                    GoTo Ende
                                End If
                            End If
                        Next
Ende:
                        ' A new row is built when nothing matched or AutoMerge is off, so with
                        ' AutoMerge off a duplicate dive is added again as a new row.
                        If m_LDBRows.GetLength(0) = 0 OrElse Not AutoMerge Then
                            LogDBRow = LogDB.DBTable.NewRow
                            FoundRow = False
                        Else
                            LogDBRow = m_LDBRows(0)
                            FoundRow = True
                        End If

                        If Not FoundRow Then
                            ' Only columns present in both tables are copied; source-only columns
                            ' are dropped and target-only columns keep their defaults.
                            For ColNr = 0 To m_ImportDB.DBTable.Columns.Count - 1
                                m_ColName = m_ImportDB.DBTable.Columns(ColNr).ColumnName

                                'Column exists?
                                m_ColNr = LogDBRow.Table.Columns.IndexOf(m_ColName)
                                If m_ColNr > -1 Then
                                    'Insert if not empty
                                    If Not Format.IsNull(ImportDBRow(ColNr)) Then
                                        'Conversion

                                        Select Case Type.GetTypeCode(m_ImportDB.DBTable.Columns(ColNr).DataType)
                                            ' Single source columns are stored as a Double parsed
                                            ' from the value.
                                            Case TypeCode.Single
                                                LogDBRow(m_ImportDB.DBTable.Columns(ColNr).ColumnName) = Double.Parse(ImportDBRow(m_ImportDB.DBTable.Columns(ColNr).ColumnName))
                                            Case Else
                                                Select Case m_ImportDB.DBTable.Columns(ColNr).ColumnName
                                                    Case "ID"
                                                        ' The source ID is kept unless LogDB already uses it
                                                        ' or the assignment fails; in those cases the next
                                                        ' free ID is used.
                                                        If Not FoundRow Then
                                                            If LogDB.IDExists(LogDB.DBTable, CLng(ImportDBRow("ID"))) Then
                                                                LogDBRow("ID") = LogDB.GetNextID(LogDB.DBTable)
                                                            Else
                                                                Try
                                                                    LogDBRow("ID") = ImportDBRow("ID")
                                                                Catch e As Exception
                                                                    LogDBRow("ID") = LogDB.GetNextID(LogDB.DBTable)
                                                                End Try
                                                            End If
                                                        End If
                                                    Case "UUID"
                                                        ' Stores the UUID resolved above, so a newly
                                                        ' generated one is saved with the row.
                                                        LogDBRow("UUID") = uuid
                                                    Case "Entrytime"
                                                        ' Keeps only the time part via
                                                        ' Format.ToShortTimeString and converts it back to a
                                                        ' Date.
                                                        LogDBRow("Entrytime") = CDate(Format.ToShortTimeString(DateTime.Parse(ImportDBRow(ColNr))))
                                                    Case "Updated"
                                                        Dim m_updDate As DateTime
                                                        ' An unparsable Updated value becomes DBNull instead
                                                        ' of throwing.
                                                        If DateTime.TryParse(ImportDBRow(ColNr), m_updDate) Then
                                                            LogDBRow("Updated") = m_updDate
                                                        Else
                                                            LogDBRow("Updated") = DBNull.Value
                                                        End If
                                                    ' These date columns are stored without their time
                                                    ' part.
                                                    Case "Divedate", "CertDate", "Birthdate", "DateP", "DateR", "DateRN", "LastMediCheck"
                                                        LogDBRow(m_ImportDB.DBTable.Columns(ColNr).ColumnName) = Format.ToDateWithoutTime(DateTime.Parse(ImportDBRow(m_ImportDB.DBTable.Columns(ColNr).ColumnName)))
                                                    Case Else
                                                        LogDBRow(m_ImportDB.DBTable.Columns(ColNr).ColumnName) = ImportDBRow(m_ImportDB.DBTable.Columns(ColNr).ColumnName)
                                                End Select
                                        End Select
                                    Else
                                        LogDBRow(m_ImportDB.DBTable.Columns(ColNr).ColumnName) = DBNull.Value
                                    End If
                                End If
                            Next

                            If Not FoundRow Then
                                ' With m_KeepDiveNumbers the Number copied by the column loop
                                ' stays; otherwise, if the log's highest number is 120, this row
                                ' gets 121.
                                If m_KeepDiveNumbers Then
                                    ImportAsNr = ImportNr
                                Else
                                    ImportAsNr = GetLastDiveNumber(LogDB.DBTable) + 1
                                    LogDBRow("Number") = ImportAsNr
                                End If

                                ' The row is added at once, so GetLastDiveNumber and IDExists see
                                ' it for the next row; two new rows become 121 and 122.
                                LogDB.DBTable.Rows.Add(LogDBRow)
                            Else
                                ImportAsNr = ImportNr
                            End If
                        Else
                            ' A merged row keeps its source number in the progress report.
                            ImportAsNr = ImportNr
                        End If

                        ' Merged rows are counted as well as added ones.
                        ImportCnt = ImportCnt + 1
                        RaiseEvent ImportProgress2(ImportNr, ImportAsNr, ImportCnt, m_CountImports)
                    End If
                    ' Advances for every source row, selected or not, to keep in step with the
                    ' preview positions.
                    ATI += 1
                Next
                Finally
                ' Because this runs in Finally, rows added before an exception are still written
                ' to the log.
                LogDB.UpdateData(LogDB.DBDataSet, m_TableName, LogDB.DBDataAdapterOle)
                End Try

                m_TableNr += 1

                ' Reports progress once the table has been written back.
                RaiseEvent ImportProgress(m_TableNr, m_ImportLB.Count)
            End If
        Next

        Finally
            ' Only the source database is closed here; LogDB is left as it was.
            m_ImportDB.CloseDB()
        End Try

    End Sub

End Class
End Namespace
