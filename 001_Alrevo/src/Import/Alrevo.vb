' Copies chosen records from another Alrevo logbook file, either Access (.mdb) or SQLite, into the
' open logbook LogDB. CreatePreview must run first: it reads the tables listed in ImportDict from
' the source file into LogbookSet. Each table gets an extra ImportSelected column, which the
' caller sets row by row. Import then starts a BackgroundWorker whose DoWork reloads the same
' tables in the same order and appends the selected rows to LogDB. For Logbook rows it also copies
' the child rows of related tables through ImportSubTable. Progress, errors and completion reach
' the caller through the three events.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports Alrevo.Common
Imports Alrevo.Converter

Namespace Alrevo.Import
    Public Class AlrevoLogbook

#Region "Constant Defintion"
        ''' <summary>
        ''' Name of the Boolean column added to each preview table. DoWork filters on it with
        ''' "ImportSelected='True'", so rows left as DBNull count as not selected.
        ''' </summary>
        Public Const SelColName As String = "ImportSelected"
#End Region

#Region "Member variables"
        ''' <summary>
        ''' Connection to the source file. CreatePreview and DoWork each open it and close it again
        ''' when they finish.
        ''' </summary>
        Private ImportDB As New DBConn
        ''' <summary>
        ''' Maps each importable table name to its preview columns. Element 0 is always the ID, and
        ''' element 1 is the column both preview and import sort by. Tables not listed here are
        ''' skipped entirely.
        ''' </summary>
        Private ImportDict As New Dictionary(Of String, String())
#End Region

#Region "Events"
        ''' <summary>
        ''' Arguments follow the array built in DoWork: current table index, number of tables with
        ''' selected rows, rows copied in this table, and selected rows in this table.
        ''' </summary>
        Public Event ImportProgress(Table As Integer, TableCount As Integer, Row As Integer, RowCount As Integer)
        Public Event ImportComplete()
        Public Event ImportError(ErrorMessage As String)
#End Region

#Region "Background worker definition"
        Private WithEvents BWorker As New System.ComponentModel.BackgroundWorker
#End Region

#Region "Properties"
        Private m_ImportFile As String
        Property ImportFile() As String
            Get
                Return m_ImportFile
            End Get
            Set(ByVal value As String)
                m_ImportFile = value
            End Set
        End Property

        Private m_LogbookSet As DataSet = New DataSet
        Property LogbookSet() As DataSet
            Get
                Return m_LogbookSet
            End Get
            Set(ByVal value As DataSet)
                m_LogbookSet = value
            End Set
        End Property

        ''' <summary>
        ''' When False, a source row keeps its ID unless that ID is already taken in the target
        ''' table.
        ''' </summary>
        Private m_NewIDs As Boolean = False
        Property NewIDs As Boolean
            Get
                Return m_NewIDs
            End Get
            Set(value As Boolean)
                m_NewIDs = value
            End Set
        End Property

        ''' <summary>
        ''' When True, every copied row, including child-table rows, gets a freshly generated UUID.
        ''' </summary>
        Private m_NewUUIDs As Boolean = True
        Property NewUUIDs As Boolean
            Get
                Return m_NewUUIDs
            End Get
            Set(value As Boolean)
                m_NewUUIDs = value
            End Set
        End Property

        ''' <summary>
        ''' Only affects the Logbook table: imported dives are numbered after the last dive number
        ''' in the target.
        ''' </summary>
        Private m_Renumber As Boolean = False
        Property Renumber As Boolean
            Get
                Return m_Renumber
            End Get
            Set(value As Boolean)
                m_Renumber = value
            End Set
        End Property

        ''' <summary>
        ''' Filled from the source's DBInfo table by CreatePreview or DoWork; stays Nothing until
        ''' one of them succeeds.
        ''' </summary>
        Private m_DBVersion As Version
        ReadOnly Property DBVersion As Version
            Get
                Return m_DBVersion
            End Get
        End Property


#End Region

#Region "New class"
        Sub New()
            InitImportDict()
        End Sub
#End Region

#Region "Helper Functions"

        Private Sub InitImportDict()
            ImportDict.Add("Brevets", {"ID", "Brevet", "Org"})
            ImportDict.Add("Buddy", {"ID", "Firstname", "Lastname", "City"})
            ImportDict.Add("City", {"ID", "City"})
            ImportDict.Add("Country", {"ID", "Country"})
            ImportDict.Add("Divetype", {"ID", "Typename"})
            ImportDict.Add("Equipment", {"ID", "Object", "Manufacturer"})
            ImportDict.Add("Logbook", {"ID", "Number", "Divedate", "Entrytime"})
            ImportDict.Add("Place", {"ID", "Place"})
            ImportDict.Add("Shop", {"ID", "ShopName"})
            ImportDict.Add("Trip", {"ID", "TripName"})
            ImportDict.Add("Fish", {"ID", "CommonName"})
        End Sub

#End Region

#Region "CreatePreview"
        ''' <summary>
        ''' Builds a fresh LogbookSet on every call, so any earlier row selections are lost. If
        ''' DBInfo is missing or opening fails, it raises ImportError and leaves the set empty.
        ''' </summary>
        Public Sub CreatePreview()
            Dim LogDT As DataTable
            Dim TableName, SQLCmd As String
            Dim Columns() As String

            m_LogbookSet = New DataSet
            ImportDB.DBFile = m_ImportFile
            ' The extension test ignores case, so "LOG.MDB" opens as Access; any other extension
            ' is treated as SQLite.
            If m_ImportFile.ToLower.EndsWith(".mdb") Then
                ImportDB.DBType = DBConn.DBTypes.AccessDB
            Else
                ImportDB.DBType = DBConn.DBTypes.SQLiteDB
            End If
            Try
                ImportDB.OpenDB(True)
                If ImportDB.TableExists("DBInfo") Then
                    m_DBVersion = New Version(LogDB.SQLScalar("SELECT First(DBVersion) AS Ver FROM DBInfo", -1))
                Else
                    RaiseEvent ImportError(lngDLL.LoadText(18704, m_ImportFile))
                    ImportDB.CloseDB()
                    Exit Sub
                End If
            Catch Ex As OleDbException
                RaiseEvent ImportError("Error opening logbook file: " & Ex.Message)
                Exit Sub
            Catch ex1 As Exception
                RaiseEvent ImportError("Error: " & ex1.Message)
                Exit Sub
            End Try

            ' Sorting by the second dictionary column (for example Brevet for Brevets) fixes the
            ' row order. DoWork relies on this, matching preview row j to source row j by
            ' position.
            For Each TableName In ImportDB.GetTableNamesList()
                If ImportDict.ContainsKey(TableName) Then
                    Columns = ImportDict(TableName)
                    SQLCmd = String.Format("SELECT {0} FROM {1} ORDER BY {2}", SQL.ColumnArrayToString(Columns),
                                           TableName, Columns(1))

                    ImportDB.LoadData(SQLCmd, TableName)
                    ' A copy is stored because ImportDB.DBTable is reloaded for each table in this
                    ' loop, and a DataTable can belong to only one DataSet.
                    LogDT = ImportDB.DBTable.Copy
                    LogDT.Columns.Add(SelColName, GetType(Boolean))
                    m_LogbookSet.Tables.Add(LogDT)
                End If
            Next
            ImportDB.CloseDB()
        End Sub
#End Region

#Region "Import"
        Public Sub Import()
            ' WorkerReportsProgress must be True before the worker runs, otherwise the
            ' ReportProgress calls in DoWork throw.
            BWorker.WorkerReportsProgress = True

            ' A call made while an import is still running is ignored, with no event raised.
            If Not (BWorker.IsBusy) Then
                BWorker.RunWorkerAsync()
            End If
        End Sub

        ''' <summary>
        ''' Runs on the worker thread. First it counts the tables that have selected rows, which
        ''' gives the total for progress. Then, for each dictionary table that also exists in LogDB,
        ''' it appends the selected rows, and for Logbook it copies the child rows. The source
        ''' connection is closed in the Finally block whether this succeeds or throws.
        ''' </summary>
        Private Sub BWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles BWorker.DoWork
            Dim TableName As String
            Dim LogCount, LogCountAll As Integer
            Dim ImportDT As DataTable
            Dim DS As DataTable
            Dim i, j As Integer

            Dim diveColumns As List(Of String)
            Dim SQLcmd As String
            Dim ColIndex, TabIndex As Integer
            Dim TableRow As DataRow
            Dim Col As Long
            Dim ColName As String
            Dim NewLogIDDict As New Dictionary(Of Integer, Integer)

            Try
                ImportDB.OpenDB(True)
                If ImportDB.TableExists("DBInfo") Then
                    m_DBVersion = New Version(LogDB.SQLScalar("SELECT First(DBVersion) AS Ver FROM DBInfo", -1))
                Else
                    RaiseEvent ImportError(lngDLL.LoadText(18704, m_ImportFile))
                    ImportDB.CloseDB()
                    Exit Sub
                End If


            Catch einc As OleDbException
                RaiseEvent ImportError("Error opening logbook file: " & einc.Message)
                Exit Sub
            Catch ex As Exception
                RaiseEvent ImportError("Error: " & ex.Message)
                Exit Sub
            End Try

            Try
            LogCount = 0
            ' LogCount includes tables with selections even when LogDB lacks that table, so the
            ' reported total can exceed the tables actually imported.
            For Each TableName In ImportDB.GetTableNamesList()
                If ImportDict.ContainsKey(TableName) AndAlso
                    m_LogbookSet.Tables(TableName).Select("ImportSelected='True'").Length > 0 Then
                    LogCount += 1
                End If
            Next

            For Each TableName In ImportDB.GetTableNamesList()
                If ImportDict.ContainsKey(TableName) Then
                    If LogDB.TableExists(TableName) Then
                        LogCountAll = m_LogbookSet.Tables(TableName).Select("ImportSelected='True'").Length

                        If LogCountAll > 0 Then
                            NewLogIDDict.Clear()
                            i = 0
                            diveColumns = LogDB.GetColumnNamesList(TableName)
                            ' The ORDER BY matches the one in CreatePreview, so row j here is the
                            ' same record as row j in the preview table.
                            SQLcmd = String.Format("SELECT * FROM {0} ORDER BY {1}", TableName, ImportDict(TableName)(1))
                            ImportDB.LoadData(SQLcmd, TableName)
                            ImportDT = ImportDB.DBTable

                            SQLcmd = String.Format("SELECT * FROM {0} ORDER BY {1}", TableName, ImportDict(TableName)(1))
                            LogDB.LoadData(SQLcmd, TableName)
                            DS = LogDB.DBTable
                            ' Example: if preview rows 0 and 2 are ticked, only source rows 0 and
                            ' 2 are appended, and i ends at 2.
                            For j = 0 To ImportDT.Rows.Count - 1
                                If Format.ToBoolean(LogbookSet.Tables(TableName).Rows(j).Item(SelColName)) Then
                                    TableRow = DS.NewRow
                                    Col = ImportDT.Rows(j).Item("ID")
                                    ' Example: source ID 5 is kept if NewIDs is False and the
                                    ' target has no ID 5. If 5 already exists, or NewIDs is True,
                                    ' the row takes LogDB.GetNextID(DS) instead.
                                    If Not m_NewIDs AndAlso
                                        Not LogDB.IDExists(DS, Col) Then
                                        TableRow.Item("ID") = Col
                                    Else
                                        TableRow.Item("ID") = LogDB.GetNextID(DS)
                                    End If

                                    ' Übertragung auf Kopie der DataRow
                                    For ColIndex = 0 To ImportDT.Columns.Count - 1
                                        ' Only columns present in both tables are copied. ID is
                                        ' skipped because it was chosen above, and target columns
                                        ' unknown to the source keep their defaults.
                                        ColName = ImportDT.Columns(ColIndex).ColumnName
                                        If diveColumns.Contains(ColName) AndAlso
                                            Not ColName = "ID" Then
                                            TableRow.Item(ColName) = ImportDT.Rows(j).Item(ColName)
                                        End If
                                    Next

                                    ' The number is computed from DS, which already holds the rows
                                    ' added earlier in this loop.
                                    If m_Renumber AndAlso TableName = "Logbook" Then
                                        TableRow("Number") = ImportBase.GetLastDiveNumber(DS) + 1
                                    End If

                                    If m_NewUUIDs Then TableRow("UUID") = Guid.NewGuid
                                    ' Bei Logbuch-Dateinen die neue ID in Dictionary aufnehmen
                                    If TableName = "Logbook" Then NewLogIDDict.Add(Col, TableRow.Item("ID"))
                                    ' The row is added to DS only after NewLogIDDict records old
                                    ' ID to new ID, so the mapping covers every copied dive.
                                    i += 1
                                    DS.Rows.Add(TableRow)
                                    BWorker.ReportProgress(0, New Integer() {TabIndex, LogCount, i, LogCountAll})
                                End If
                            Next
                            ' The rows are written back before the child tables are copied, so the
                            ' new logbook IDs exist when the child rows point to them.
                            LogDB.UpdateData(DS)

                            ' * add BookMark entries
                            ' * add FishRel entries
                            ' * add Pictures entries
                            ' * add Signature entries
                            ' * add Tank entries
                            ' * add UserDefined entries

                            TabIndex += 1
                            ' This is filled only for the Logbook table. For each old→new pair,
                            ' the related rows of the six child tables are copied and repointed.
                            If NewLogIDDict.Count > 0 Then
                                For Each x As KeyValuePair(Of Integer, Integer) In NewLogIDDict
                                    ImportSubTable("Bookmarks", x.Key, x.Value)
                                    ImportSubTable("FishRel", x.Key, x.Value)
                                    ImportSubTable("Pictures", x.Key, x.Value)
                                    ImportSubTable("Signature", x.Key, x.Value)
                                    ImportSubTable("Tank", x.Key, x.Value)
                                    ImportSubTable("Userdefined", x.Key, x.Value)
                                Next
                            End If
                            BWorker.ReportProgress(0, New Integer() {TabIndex, LogCount, i, LogCountAll})
                        End If
                    End If
                End If
            Next TableName

            Finally
                ' Runs on early returns and on exceptions too. An exception still reaches
                ' RunWorkerCompleted through e.Error.
                ImportDB.CloseDB()
            End Try
        End Sub

        ''' <summary>
        ''' Unpacks the four-integer array passed as UserState. The percentage argument is always 0
        ''' and is not used.
        ''' </summary>
        Private Sub BWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles BWorker.ProgressChanged
            Dim WorkerProg() As Integer

            WorkerProg = e.UserState
            RaiseEvent ImportProgress(WorkerProg(0), WorkerProg(1), WorkerProg(2), WorkerProg(3))
        End Sub

        ''' <summary>
        ''' ImportComplete is raised even after an error, so listeners receive ImportError followed
        ''' by ImportComplete.
        ''' </summary>
        Private Sub BWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) _
            Handles BWorker.RunWorkerCompleted
            If e.Error IsNot Nothing Then
                RaiseEvent ImportError("Error: " & e.Error.Message)
            End If
            RaiseEvent ImportComplete()
        End Sub

        ''' <summary>
        ''' Copies every row of TableName whose LogID equals OldLogID from the source into LogDB,
        ''' rewriting LogID to NewLogID. If the source file lacks the table, nothing happens.
        ''' </summary>
        Private Sub ImportSubTable(TableName As String, OldLogID As Integer, NewLogID As Integer)
            If Not ImportDB.TableExists(TableName) Then Exit Sub

            Dim ImportData, TargetData As DataTable
            Dim ColIndex, RowIndex, ID As Integer
            Dim DataColumns As List(Of String)
            Dim TableRow As DataRow
            Dim Col As String
            Dim SQLCmd As String

            ' New IDs are consecutive from this start. Example: with a start of 30 and three Tank
            ' rows, they get 30, 31 and 32, all with LogID NewLogID.
            ID = LogDB.GetNextID(TableName)
            DataColumns = LogDB.GetColumnNamesList(TableName)

            SQLCmd = String.Format("SELECT * FROM {0} WHERE LogID={1} ORDER BY ID", TableName, OldLogID)
            ImportDB.LoadData(SQLCmd, TableName)
            ImportData = ImportDB.DBTable

            ' Loading the target filtered by the new LogID gives a table with the target schema to
            ' append the rows to.
            SQLCmd = String.Format("SELECT * FROM {0} WHERE LogID={1} ORDER BY ID", TableName, NewLogID)
            LogDB.LoadData(SQLCmd, TableName)
            TargetData = LogDB.DBTable

            For RowIndex = 0 To ImportData.Rows.Count - 1
                TableRow = TargetData.NewRow
                TableRow.Item("ID") = ID
                For ColIndex = 0 To ImportData.Columns.Count - 1
                    Col = ImportData.Columns(ColIndex).ColumnName
                    If DataColumns.Contains(Col) AndAlso Not Col = "ID" Then
                        TableRow.Item(Col) = ImportData.Rows(RowIndex).Item(Col)
                    End If
                Next

                ' Set after the column loop, so it overrides the LogID copied from the source row.
                TableRow.Item("LogID") = NewLogID
                If m_NewUUIDs Then TableRow("UUID") = Guid.NewGuid
                ID += 1
                TargetData.Rows.Add(TableRow)
            Next
            LogDB.UpdateData(TargetData)
        End Sub

#End Region

    End Class
End Namespace
