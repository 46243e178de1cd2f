Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports Microsoft.Win32

Namespace Alrevo

Public Class DBConn

    Sub New()
        SetConnString()
    End Sub

    ''' <summary>
    ''' Erstellt neue Instanz von DBConn
    ''' </summary>
    ''' <param name="DatabaseType">Typ der Datenbank</param>
    Sub New(DatabaseType As DBTypes)
        ' Me.New() already ran SetConnString for the default Access type. It runs again after the
        ' type is set so the template matches DatabaseType.
        Me.New()
        m_DBType = DatabaseType

        SetConnString()
    End Sub

#Region "Öffentliche Methoden"
    ''' <summary>
    ''' Legt die Datenbank neu an (falls noch nicht vorhanden). Im Möment nur für SQLite-DB
    ''' </summary>
    Public Sub NewDB()
        Select Case m_DBType

            Case DBTypes.SQLiteDB
                ' Other types are ignored, and no check is made for an existing file first.
                SQLiteConnection.CreateFile(m_DBFile)

        End Select
    End Sub

    ''' <summary>
    ''' Öffnet die angegebene Datenbank
    ''' </summary>
    ''' <returns>True bei Erfolg, false bei Fehler</returns>
    Public Function OpenDB() As Boolean
        'Ruft OpenDB mit Standardwert auf
        Return OpenDB(False)
    End Function

    ''' <summary>
    ''' Öffnet die angegebene Datenbank
    ''' </summary>
    ''' <param name="ThrowException">Falls true, wird eine Exception weitergegeben, sonst false</param>
    ''' <returns>True bei Erfolg, false bei Fehler</returns>
    Public Function OpenDB(ThrowException As Boolean) As Boolean
        Try
            If m_DBType = DBTypes.AccessDB Then
                ' The template keeps its placeholders so it can be filled again on every open; the
                ' filled string is not stored.
                Dim s As String = m_ConnStrOle
                s = s.Replace("%DBFILE%", m_DBFile)
                s = s.Replace("%DBPASSWORD%", m_DBPassword)

                m_ConnOle = New OleDbConnection(s)
                m_ConnOle.Open()

                Return True
            ElseIf m_DBType = DBTypes.SqlServerCE Then

                Dim s As String = m_ConnStrOle

                s = s.Replace("%DBFILE%", m_DBFile)
                s = s.Replace("%DBPASSWORD%", m_DBPassword)
                s = s.Replace("%VERSION%", m_DBDriverVersion)

                m_ConnOle = New OleDbConnection(s)
                m_ConnOle.Open()

                Return True
            ElseIf m_DBType = DBTypes.MySqlDB Then
                Dim s As String = m_ConnStrMySql

                s = s.Replace("%DBSERVER%", m_DBServer)
                s = s.Replace("%DBNAME%", m_DBName)
                s = s.Replace("%DBUSER%", m_DBUser)
                s = s.Replace("%DBPASSWORD%", m_DBPassword)
                s = s.Replace("%VERSION%", m_DBDriverVersion)

                m_ConnMySql = New OdbcConnection(s)
                m_ConnMySql.Open()

                Return True
            ElseIf m_DBType = DBTypes.SqlServerFile Then
                Dim s As String = m_ConnStrSql

                s = s.Replace("%DBFILE%", m_DBFile)

                m_ConnSql = New SqlClient.SqlConnection(s)
                m_ConnSql.Open()

                Return True
            ElseIf m_DBType = DBTypes.SqlServerDB Then
                ' This type builds its string here and never reads m_ConnStrSql. A string passed
                ' to OpenDB(ConnectionString, ...) therefore has no effect for it.
                Dim s As String
                Dim scsb As New SqlConnectionStringBuilder

                With scsb
                    .DataSource = m_DBServer

                    ' An empty name leaves Initial Catalog unset, so the login's default database
                    ' is used.
                    If m_DBName.Length > 0 Then
                        .InitialCatalog = m_DBName
                    End If

                    .PersistSecurityInfo = False

                    ' SQL authentication is used only when both user and password are set. With
                    ' either one empty, Windows authentication is used; for example, a user name
                    ' with an empty password connects as the Windows user.
                    If m_DBUser <> "" And m_DBPassword <> "" Then
                        .IntegratedSecurity = False
                        .UserID = m_DBUser
                        .Password = m_DBPassword
                    Else
                        .IntegratedSecurity = True
                    End If
                End With

                s = scsb.ConnectionString
                m_ConnSql = New SqlConnection(s)
                m_ConnSql.Open()

                Return True
            ElseIf m_DBType = DBTypes.SQLiteDB Then
                Dim s As String = m_ConnStrSqlite

                s = s.Replace("%DBFILE%", m_DBFile)

                m_ConnSqlite = New SQLiteConnection(s)

                ' The key must be set before Open, because SQLite applies it when the file is
                ' opened.
                If m_DBPassword <> "" Then
                    m_ConnSqlite.SetPassword(m_DBPassword)
                End If

                m_ConnSqlite.Open()

                ' See: http://stackoverflow.com/questions/11927932/sqlite3mc-sqlcipher-system-data-sqlite-wont-change-or-remove-password
                If m_DBPassword <> "" AndAlso m_RemovePassword Then
                    m_ConnSqlite.ChangePassword(String.Empty)
                End If
                Return True
            Else
                ' Unknown types report failure without an exception, even when ThrowException is
                ' set.
                Return False
            End If

        Catch ex As Exception
            If ThrowException Then
                Throw ex
            Else
                Return False
            End If
        End Try
    End Function

    ''' <summary>
    ''' Öffnet die angegebene Datenbank mit den angegebenen Verbindungsdaten
    ''' </summary>
    ''' <param name="ConnectionString">Verbindungszeichenfolge (nicht bei SQL Server DB)</param>
    ''' <param name="ThrowException">ThrowException Falls true, werden Exceptions weitergegeben, sonst false</param>
    ''' <returns>True bei Erfolg, false bei Fehler</returns>
    Public Function OpenDB(ConnectionString As String, ThrowException As Boolean) As Boolean
        If m_DBType = DBTypes.AccessDB OrElse m_DBType = DBTypes.SqlServerCE Then
            ' The string replaces the template of the current type, placeholders included. Every
            ' later OpenDB uses it until DBType is set again, which restores the default template.
            m_ConnStrOle = ConnectionString
        ElseIf m_DBType = DBTypes.MySqlDB Then
            m_ConnStrMySql = ConnectionString
        ElseIf m_DBType = DBTypes.SqlServerFile Then
            m_ConnStrSql = ConnectionString
        ElseIf m_DBType = DBTypes.SQLiteDB Then
            m_ConnStrSqlite = ConnectionString
        End If

        Return OpenDB(ThrowException)
    End Function

    ''' <summary>
    ''' Schliesst die aktuell geoeffnete Datenbank
    ''' </summary>
    Public Sub CloseDB()

        ' Only the connection of the current DBType is closed. Change DBType only after CloseDB,
        ' or a connection of the previous type stays open.
        Select Case m_DBType
            Case DBTypes.AccessDB, DBTypes.SqlServerCE
                If m_ConnOle IsNot Nothing Then m_ConnOle.Close()

            Case DBTypes.MySqlDB
                If m_ConnMySql IsNot Nothing Then m_ConnMySql.Close()

            Case DBTypes.SqlServerFile, DBTypes.SqlServerDB
                If m_ConnSql IsNot Nothing Then m_ConnSql.Close()

            Case DBTypes.SQLiteDB
                If CObj(m_ConnSqlite) IsNot Nothing Then
                    m_ConnSqlite.Close()
                End If
        End Select

        m_DBDataSet = Nothing

    End Sub

    ''' <summary>
    ''' Lädt Daten in ein neues Dataset
    ''' </summary>
    ''' <param name="SQLstr">SQL Command</param>
    ''' <param name="Tabelle">Tabellen-Name der korrespondierenden Datenbank-Tabelle</param>
    ''' <returns>True bei Erfolg, false bei Fehler</returns>
    Public Function LoadData(SQLstr As String, Tabelle As String) As Boolean
        ' AddWithKey also loads primary key information, which the command builders in UpdateData
        ' need to generate UPDATE and DELETE.
        Return LoadData(SQLstr, Tabelle, MissingSchemaAction.AddWithKey)
    End Function

    ''' <summary>
    '''     Lädt Daten in ein neues Dataset
    ''' </summary>
    ''' <param name="SQLstr">SQL Command</param>
    ''' <param name="Tabelle">Tabellen-Name der korrespondierenden Datenbank-Tabelle</param>
    ''' <param name="SchemaAction">Gibt an, ob das zurückgebene Resultset um fehlende Spalten erweitert werden soll</param>
    ''' <returns>True bei Erfolg, False bei Fehler</returns>
    Public Function LoadData(SQLstr As String, Tabelle As String, SchemaAction As MissingSchemaAction) As Boolean
        Dim t As String = Tabelle

        ' Every call replaces the DataSet, view and table. References taken from an earlier load
        ' no longer follow DBDataView and DBTable.
        m_DBDataView = Nothing
        m_DBDataSet = Nothing

        m_DBDataSet = New DataSet
        ' Applies the current EnforceConstraints value; changing the property affects only the
        ' next load.
        m_DBDataSet.EnforceConstraints = m_EnforceConstraints

        Try
            If m_DBType = DBTypes.AccessDB OrElse m_DBType = DBTypes.SqlServerCE Then
                If m_ConnOle.State = ConnectionState.Open Then
                    ' The adapter is kept in m_DataAdapterOle because UpdateData(DataTable) writes
                    ' through it later.
                    m_DataAdapterOle = New OleDbDataAdapter(SQLstr, m_ConnOle)
                    m_DataAdapterOle.MissingSchemaAction = SchemaAction

                    m_DataAdapterOle.Fill(m_DBDataSet, t)
                    m_DBDataView = New DataView(m_DBDataSet.Tables(t))
                    m_DBTable = m_DBDataSet.Tables(t)

                    ' Add commands to get identity for Insert
                    cmdGetIdentity = New OleDbCommand()
                    ' @@IDENTITY is scoped to the connection, so the identity command is bound to
                    ' the same m_ConnOle the adapter inserts through. On another connection it
                    ' would not see the number of the row just inserted.
                    cmdGetIdentity.CommandText = "SELECT @@IDENTITY"
                    cmdGetIdentity.Connection = m_ConnOle

                    ' Each LoadData creates a fresh adapter, so this handler is attached once per
                    ' adapter. After every inserted row, AutoIncValue holds the number Jet
                    ' assigned; any other statement sets it to -1.
                    AddHandler m_DataAdapterOle.RowUpdated, AddressOf HandleRowUpdated
                End If
            ElseIf m_DBType = DBTypes.MySqlDB Then
                If m_ConnMySql.State = ConnectionState.Open Then
                    m_DataAdapterMySql = New OdbcDataAdapter(SQLstr, m_ConnMySql)
                    m_DataAdapterMySql.MissingSchemaAction = SchemaAction
                    m_DataAdapterMySql.Fill(m_DBDataSet, t)
                    m_DBDataView = New DataView(m_DBDataSet.Tables(t))
                    m_DBTable = m_DBDataSet.Tables(t)
                End If
            ElseIf m_DBType = DBTypes.SqlServerFile Or m_DBType = DBTypes.SqlServerDB Then
                If m_ConnSql.State = ConnectionState.Open Then
                    m_DataAdapterSql = New SqlDataAdapter(SQLstr, m_ConnSql)
                    m_DataAdapterSql.MissingSchemaAction = SchemaAction
                    m_DataAdapterSql.Fill(m_DBDataSet, t)
                    m_DBDataView = New DataView(m_DBDataSet.Tables(t))
                    m_DBTable = m_DBDataSet.Tables(t)
                End If
            ElseIf m_DBType = DBTypes.SQLiteDB Then
                If m_ConnSqlite.State = ConnectionState.Open Then
                    m_DataAdapterSqlite = New SQLiteDataAdapter(SQLstr, m_ConnSqlite)
                    m_DataAdapterSqlite.MissingSchemaAction = SchemaAction
                    m_DataAdapterSqlite.Fill(m_DBDataSet, t)
                    m_DBDataView = New DataView(m_DBDataSet.Tables(t))
                    m_DBTable = m_DBDataSet.Tables(t)
                End If
            End If

            Return m_DBDataView IsNot Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error loading data", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the connection is closed. The caller owns the returned reader and must
    ''' close it.
    ''' </summary>
    Public Function GetReaderOle(SQLstr As String) As OleDbDataReader
        If m_ConnOle.State = ConnectionState.Open Then
            Dim m_Reader As New OleDbCommand(SQLstr, m_ConnOle)

            Return m_Reader.ExecuteReader()
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Schreibt Änderungen der angegebenen Tabelle über den aktuellen DataAdapter in die Datenbank.
    ''' Fehlerausgabe erfolgt per MsgBox.
    ''' </summary>
    ''' <param name="DBTable">Tabelle, deren Änderungen geschrieben werden sollen</param>
    Public Sub UpdateData(DBTable As DataTable)
        Select Case m_DBType
            Case DBTypes.AccessDB, DBTypes.SqlServerCE
                Dim m_Bld As New OleDbCommandBuilder(m_DataAdapterOle)
                Try
                    ' Brackets quote the generated table and column names, so names with spaces or
                    ' reserved words still form valid SQL. The quote characters must be set before
                    ' Update, because that is when the builder generates its commands.
                    m_Bld.QuotePrefix = "["
                    m_Bld.QuoteSuffix = "]"
                    ' OverwriteChanges makes UPDATE and DELETE match on the key only. The last
                    ' writer wins instead of getting a concurrency error when the row changed in
                    ' the database after loading.
                    m_Bld.ConflictOption = ConflictOption.OverwriteChanges

                    ' The builder derives INSERT, UPDATE and DELETE from the SELECT of the adapter
                    ' created by the last LoadData. This overload therefore writes correctly only
                    ' for the table loaded by that call, and the key columns must be in its
                    ' result, which the AddWithKey default of LoadData supplies.
                    m_DataAdapterOle.Update(DBTable)
                Catch ex As Exception
                    ' Errors end here. They are shown but not rethrown, so callers cannot tell a
                    ' failed save from a good one.
                    MessageBox.Show("Error while updating table " & DBTable.TableName & ":" & vbNewLine &
                                    ex.GetBaseException.Message, "UpdateData Error",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Error)
                End Try

            Case DBTypes.MySqlDB
                Dim m_Bld As New OdbcCommandBuilder(m_DataAdapterMySql)
                Try
                    m_Bld.QuotePrefix = "["
                    m_Bld.QuoteSuffix = "]"

                    m_DataAdapterMySql.Update(DBTable)
                Catch ex As Exception
                    MessageBox.Show(ex.GetBaseException.Message)
                End Try

            Case DBTypes.SqlServerFile, DBTypes.SqlServerDB
                Dim m_Bld As New SqlCommandBuilder(m_DataAdapterSql)
                Try
                    m_Bld.QuotePrefix = "["
                    m_Bld.QuoteSuffix = "]"

                    m_DataAdapterSql.Update(DBTable)
                Catch ex As Exception
                    MessageBox.Show(ex.GetBaseException.Message)
                End Try

            Case DBTypes.SQLiteDB
                Dim m_Bld As New SQLiteCommandBuilder(m_DataAdapterSqlite)
                Try
                    ' Neu: mit transaction um das geforderte Primary Key Verhalten zu verbessern
                    ' vgl. http://stackoverflow.com/questions/14136502/sqlite-transaction-slow-vs-multiple-separate-queries
                    Using Transaction As SQLiteTransaction = m_ConnSqlite.BeginTransaction()

                        m_Bld.QuotePrefix = "["
                        m_Bld.QuoteSuffix = "]"

                        m_DataAdapterSqlite.Update(DBTable)

                        Transaction.Commit()
                    End Using
                Catch ex As Exception
                    MessageBox.Show("Error while updating table " & DBTable.TableName & ":" & vbNewLine &
                                        ex.GetBaseException.Message, "UpdateData Error",
                                        MessageBoxButton.OK,
                                        MessageBoxImage.Error)
                End Try
        End Select

    End Sub

    ''' <summary>
    ''' Passt die Daten in der Tabelle eines beliebigen Datasets an
    ''' </summary>
    ''' <param name="NewDataSet">Dataset, dessen Anpassung in die DB geschrieben werden soll</param>
    ''' <param name="Tabelle">Tabellenname</param>
    ''' <param name="AdapterOle">Verwendeter DataAdapter</param>
    ''' <remarks>ACHTUNG: Keine Formatprüfung bei Übergabe der Parameter!</remarks>
    Public Sub UpdateData(NewDataSet As DataSet, Tabelle As String, AdapterOle As OleDbDataAdapter)
        ' Versuch den Adapter zu aktualisieren

        Dim m_Bld As New OleDbCommandBuilder(AdapterOle)
        Try
            m_Bld.QuotePrefix = "["
            m_Bld.QuoteSuffix = "]"
            m_Bld.ConflictOption = ConflictOption.OverwriteChanges

            AdapterOle.Update(NewDataSet, Tabelle)
        Catch ex As Exception
            MessageBox.Show("Error while updating table " & Tabelle & ":" & vbNewLine &
                            ex.GetBaseException.Message, "UpdateData Error",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Passt die Daten in der Tabelle eines beliebigen Datasets an
    ''' </summary>
    ''' <param name="NewDataSet">Dataset, dessen Anpassung in die DB geschrieben werden soll</param>
    ''' <param name="Tabelle">Tabellenname</param>
    ''' <param name="AdapterMySql">Verwendeter DataAdapter</param>
    ''' <remarks>ACHTUNG: Keine Formatprüfung bei Übergabe der Parameter!</remarks>
    Public Sub UpdateData(NewDataSet As DataSet, Tabelle As String, AdapterMySql As OdbcDataAdapter)
        ' Versuch den Adapter zu aktualisieren

        Dim m_Bld As New OdbcCommandBuilder(AdapterMySql)
        Try
            m_Bld.QuotePrefix = "["
            m_Bld.QuoteSuffix = "]"

            AdapterMySql.Update(NewDataSet, Tabelle)
        Catch ex As Exception
            MessageBox.Show(ex.GetBaseException.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Passt die Daten in der Tabelle eines beliebigen Datasets an
    ''' </summary>
    ''' <param name="NewDataSet">Dataset, dessen Anpassung in die DB geschrieben werden soll</param>
    ''' <param name="Tabelle">Tabellenname</param>
    ''' <param name="AdapterSql">Verwendeter DataAdapter</param>
    ''' <remarks>ACHTUNG: Keine Formatprüfung bei Übergabe der Parameter!</remarks>
    Public Sub UpdateData(NewDataSet As DataSet, Tabelle As String, AdapterSql As SqlDataAdapter)
        ' Versuch den Adapter zu aktualisieren

        Dim m_Bld As New SqlCommandBuilder(AdapterSql)
        Try
            m_Bld.QuotePrefix = "["
            m_Bld.QuoteSuffix = "]"

            AdapterSql.Update(NewDataSet, Tabelle)
        Catch ex As Exception
            MessageBox.Show(ex.GetBaseException.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Passt die Daten in der Tabelle eines beliebigen Datasets an
    ''' </summary>
    ''' <param name="NewDataSet">Dataset, dessen Anpassung in die DB geschrieben werden soll</param>
    ''' <param name="Tabelle">Tabellenname</param>
    ''' <param name="AdapterSqlite">Verwendeter DataAdapter</param>
    ''' <remarks>ACHTUNG: Keine Formatprüfung bei Übergabe der Parameter!</remarks>
    Public Sub UpdateData(NewDataSet As DataSet, Tabelle As String, AdapterSqlite As SQLiteDataAdapter)
        ' Versuch den Adapter zu aktualisieren

        Dim m_Bld As New SQLiteCommandBuilder(AdapterSqlite)
        Try

            ' Neu: mit transaction um das geforderte Primary Key Verhalten zu verbessern
            ' vgl. http://stackoverflow.com/questions/14136502/sqlite-transaction-slow-vs-multiple-separate-queries
            Using Transaction As SQLiteTransaction = m_ConnSqlite.BeginTransaction()
                m_Bld.QuotePrefix = "["
                m_Bld.QuoteSuffix = "]"

                AdapterSqlite.Update(NewDataSet, Tabelle)

                Transaction.Commit()
            End Using

        Catch ex As Exception
            MessageBox.Show(ex.GetBaseException.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Prüft bei allen neu eingefügten Dateninhalten, ob die AutoIncrement-Felder
    ''' gefüllt sind. Leeren Feldern wird ein neuer Wert zugewiesen. Dieser wird
    ''' über die Funktion GetNextID(ByVal TableName As String) berechnet.
    ''' </summary>
    ''' <param name="DBTable">Tabelle, deren Inhalte kontrolliert werden sollen</param>
    ''' <remarks>ACHTUNG: Es wird davon ausgegangen, dass die Tabelle die
    ''' AutoIncrement-Spalte "ID" auch tatsächlich hat.</remarks>
    Public Sub CheckPrimaryKeys(ByRef DBTable As DataTable)
        ' Numbers come consecutively from GetNextID and go only to added, unsaved rows whose ID is
        ' DBNull. For example, with 41 as the highest stored ID, three such rows get 42, 43 and
        ' 44. IDs already set on added rows are kept unchecked.
        Dim NewID As Long

        'Holt sich den nächsten ID-Wert
        NewID = GetNextID(DBTable.TableName)

        'Prüft alle Zeilen der Tabelle und generiert neue Werte
        For Each m_Row As DataRow In DBTable.Rows
            If m_Row.RowState = DataRowState.Added Then
                If m_Row("ID") Is DBNull.Value Then
                    m_Row("ID") = NewID
                    NewID += 1
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Führt eine einfache SQL-Operation aus
    ''' </summary>
    ''' <param name="SQLstr">Die entsprechende Abfrage</param>
    ''' <returns>Anzahl betroffener Zeilen, -1 bei Fehler</returns>
    Public Function SQLQuery(SQLstr As String) As Integer
        ' -1 stands for an error here. ExecuteNonQuery also returns -1 for statements without a
        ' row count, such as DDL on SQL Server, so -1 alone does not prove failure.
        If m_DBType = DBTypes.AccessDB OrElse m_DBType = DBTypes.SqlServerCE Then
            If m_ConnOle.State = ConnectionState.Open Then
                m_CommandOle = New OleDbCommand(SQLstr, m_ConnOle)
                Try
                    Return m_CommandOle.ExecuteNonQuery()
                Catch ex As Exception
                    Return -1
                End Try
            End If
        ElseIf m_DBType = DBTypes.MySqlDB Then
            If m_ConnMySql.State = ConnectionState.Open Then
                m_CommandMySql = New OdbcCommand(SQLstr, m_ConnMySql)
                Try
                    Return m_CommandMySql.ExecuteNonQuery()
                Catch ex As Exception
                    Return -1
                End Try
            End If
        ElseIf m_DBType = DBTypes.SqlServerFile OrElse m_DBType = DBTypes.SqlServerDB Then
            If m_ConnSql.State = ConnectionState.Open Then
                m_CommandSql = New SqlCommand(SQLstr, m_ConnSql)
                Try
                    Return m_CommandSql.ExecuteNonQuery()
                Catch ex As Exception
                    Return -1
                End Try
            End If
        ElseIf m_DBType = DBTypes.SQLiteDB Then
            If m_ConnSqlite.State = ConnectionState.Open Then
                m_CommandSqlite = New SQLiteCommand(SQLstr, m_ConnSqlite)
                Try
                    Return m_CommandSqlite.ExecuteNonQuery()
                Catch ex As Exception
                    Return -1
                End Try
            End If
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Führt eine einfache SQL-Operation aus, die ein einzelnes Ergebnis (z.B. Anzahl Treffer)
    ''' zurückgibt.
    ''' </summary>
    ''' <param name="SQLstr">Die entsprechende Abfrage</param>
    ''' <param name="ErrorValue">Wert, der als Rückgabe bei Fehler übergeben werden soll.
    ''' Standardwert ist -1</param>
    ''' <returns>Resultat als Objekt. Casting muss anschliessend vorgenommen werden. Im
    ''' Fehlerfall wird ErrorValue zurückgegeben (Default: -1)</returns>
    ''' <remarks>Beispiel: Count(*) FROM Table oder etwas aehnliches. Intern wird 
    ''' ExecuteScalar aufgerufen.</remarks>
    Public Function SQLScalar(SQLstr As String, Optional ErrorValue As Object = -1) As Object
        ' ExecuteScalar yields Nothing when the query returns no row and DBNull when the first
        ' value is NULL. Both are passed on unchanged; ErrorValue replaces only errors, a closed
        ' connection and an unknown type.
        If m_DBType = DBTypes.AccessDB OrElse m_DBType = DBTypes.SqlServerCE Then
            If m_ConnOle.State = ConnectionState.Open Then
                m_CommandOle = New OleDbCommand(SQLstr, m_ConnOle)
                Try
                    Return m_CommandOle.ExecuteScalar()
                Catch
                    Return ErrorValue
                End Try
            Else
                Return ErrorValue
            End If
        ElseIf m_DBType = DBTypes.MySqlDB Then
            If m_ConnMySql.State = ConnectionState.Open Then
                m_CommandMySql = New OdbcCommand(SQLstr, m_ConnMySql)
                Try
                    Return m_CommandMySql.ExecuteScalar()
                Catch
                    Return ErrorValue
                End Try
            Else
                Return ErrorValue
            End If
        ElseIf m_DBType = DBTypes.SqlServerFile OrElse m_DBType = DBTypes.SqlServerDB Then
            If m_ConnSql.State = ConnectionState.Open Then
                m_CommandSql = New SqlCommand(SQLstr, m_ConnSql)
                Try
                    Return m_CommandSql.ExecuteScalar()
                Catch
                    Return ErrorValue
                End Try
            Else
                Return ErrorValue
            End If
        ElseIf m_DBType = DBTypes.SQLiteDB Then
            If m_ConnSqlite.State = ConnectionState.Open Then
                m_CommandSqlite = New SQLiteCommand(SQLstr, m_ConnSqlite)
                Try
                    Return m_CommandSqlite.ExecuteScalar()
                Catch
                    Return ErrorValue
                End Try
            Else
                Return ErrorValue
            End If
        Else
            Return ErrorValue
        End If
    End Function

    ''' <summary>
    ''' Runs SQLstr with each ? filled, in order, by one of Values as a parameter. Returns the
    ''' number of rows changed, or -1 on an error or a closed connection.
    ''' </summary>
    Public Function SQLQuery(SQLstr As String, ParamArray Values() As Object) As Integer
        Try
            Return ParamCommand(SQLstr, Values).ExecuteNonQuery()
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' SQLScalar with each ? of SQLstr filled, in order, by one of Values as a parameter.
    ''' </summary>
    Public Function SQLScalar(SQLstr As String, ErrorValue As Object, ParamArray Values() As Object) As Object
        Try
            Return ParamCommand(SQLstr, Values).ExecuteScalar()
        Catch ex As Exception
            Return ErrorValue
        End Try
    End Function

    Private Function ParamCommand(SQLstr As String, Values() As Object) As IDbCommand
        Dim Command As IDbCommand
        Select Case m_DBType
            Case DBTypes.AccessDB, DBTypes.SqlServerCE
                Command = New OleDbCommand(SQLstr, m_ConnOle)
            Case DBTypes.MySqlDB
                Command = New OdbcCommand(SQLstr, m_ConnMySql)
            Case DBTypes.SQLiteDB
                Command = New SQLiteCommand(SQLstr, m_ConnSqlite)
            Case Else
                ' SqlClient takes named parameters only: each ? becomes @p0, @p1, ...
                Dim n As Integer = -1
                Command = New SqlCommand(Text.RegularExpressions.Regex.Replace(SQLstr, "\?", Function(m) "@p" & System.Threading.Interlocked.Increment(n)), m_ConnSql)
        End Select
        For i As Integer = 0 To Values.Length - 1
            Dim Param As IDbDataParameter = Command.CreateParameter()
            Param.ParameterName = "@p" & i
            Param.Value = If(Values(i), DBNull.Value)
            Command.Parameters.Add(Param)
        Next
        Return Command
    End Function

    ''' <summary>
    ''' Liest die eingestellten Microsoft SQL Server aus.
    ''' </summary>
    ''' <returns>DataTable mit Serverinformationen</returns>
    Public Function GetSQLServers() As DataTable
        Return System.Data.Sql.SqlDataSourceEnumerator.Instance.GetDataSources()
    End Function

    ''' <summary>
    ''' Liest die Datenbanken eines SQL-Servers aus.
    ''' </summary>
    ''' <returns>DataTable mit Datenbankinformationen</returns>
    ''' <remarks>SQL Server Desktop</remarks>
    Public Function GetSQLDatabases() As DataTable
        ' Uses m_ConnSql whatever the DBType, so the SQL Server connection must be open.
        Return m_ConnSql.GetSchema("Databases")
    End Function

    ''' <summary>
    ''' Liest alle Tabellennamen aus einer DB aus.
    ''' </summary>
    ''' <returns>DataTable mit Tabelleninformationen</returns>
    Public Function GetTableNames() As DataTable
        If m_DBType = DBTypes.AccessDB OrElse m_DBType = DBTypes.SqlServerCE Then
            Return m_ConnOle.GetSchema("Tables")
        ElseIf m_DBType = DBTypes.MySqlDB Then
            Return m_ConnMySql.GetSchema("Tables")
        ElseIf m_DBType = DBTypes.SqlServerFile OrElse m_DBType = DBTypes.SqlServerDB Then
            Return m_ConnSql.GetSchema("Tables")
        ElseIf m_DBType = DBTypes.SQLiteDB Then
            Return m_ConnSqlite.GetSchema("Tables")
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Liest alle Tabellennamen und speichert sie in einer Liste.
    ''' </summary>
    ''' <returns>Liste mit Tabellennamen</returns>
    Public Function GetTableNamesList() As List(Of String)
        Dim SourceTable As DataTable = GetTableNames()
        Dim Result As New List(Of String)

        For Each m_Row As DataRow In SourceTable.Rows
            ' Only rows whose TABLE_TYPE is "table" in any letter case are kept, so views and
            ' other object kinds are left out.
            If m_Row("TABLE_TYPE").ToString.ToLower = "table" Then
                Result.Add(m_Row("TABLE_NAME").ToString)
            End If
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Liest die Spaltennamen der aktuell geoeffneten Datenbank aus.
    ''' </summary>
    ''' <returns>DataTable mit Spalteninformationen</returns>
    ''' <remarks>Die Spalten werden nach der Position sortiert</remarks>
    Public Function GetColumnNames() As DataTable
        Return GetColumnNames("")
    End Function

    ''' <summary>
    ''' Liest die Spaltennamen der angegebenen Tabelle aus der aktuell geoeffneten Datenbank aus.
    ''' </summary>
    ''' <param name="TableName">Name der Tabelle, deren Spalten ausgelesen werden sollen. Falls
    ''' leere Zeichenkette übergeben wird, werden alle Spalten ausgelesen.</param>
    ''' <returns>Spalteninformationen</returns>
    ''' <remarks>Die Spalten werden nach der Position sortiert</remarks>
    Public Function GetColumnNames(TableName As String) As DataTable
        Dim RestrictionArray() As String
        Dim Result As DataTable = Nothing

        If TableName <> "" Then
            ' GetSchema restrictions are, in order, catalog, schema, table and column; only the
            ' table slot is set.
            RestrictionArray = New String() {Nothing, Nothing, TableName, Nothing}
        Else
            ' Four Nothing slots restrict nothing, so the columns of every table are returned.
            RestrictionArray = New String(3) {}
        End If

        If m_DBType = DBTypes.AccessDB OrElse m_DBType = DBTypes.SqlServerCE Then
            Result = m_ConnOle.GetSchema("Columns", RestrictionArray)
        ElseIf m_DBType = DBTypes.MySqlDB Then
            Result = m_ConnMySql.GetSchema("Columns", RestrictionArray)
        ElseIf m_DBType = DBTypes.SqlServerFile OrElse m_DBType = DBTypes.SqlServerDB Then
            Result = m_ConnSql.GetSchema("Columns", RestrictionArray)
        ElseIf m_DBType = DBTypes.SQLiteDB Then
            Result = m_ConnSqlite.GetSchema("Columns", RestrictionArray)
        End If

        ' Only the DefaultView is sorted; Rows stay in provider order. GetColumnNamesList walks
        ' Rows, so it returns that unsorted order.
        Result.DefaultView.Sort = "ORDINAL_POSITION ASC"

        Return Result
    End Function

    ''' <summary>
    ''' Liest alle Spaltennamen und speichert sie in einer String-Liste.
    ''' </summary>
    ''' <returns>Liste mit Spaltennamen</returns>
    Public Function GetColumnNamesList() As List(Of String)
        Return GetColumnNamesList("")
    End Function

    ''' <summary>
    ''' Liest alle Spaltennamen einer Tabelle und speichert sie in einer String-Liste.
    ''' </summary>
    ''' <returns>Liste mit Spaltennamen</returns>
    Public Function GetColumnNamesList(TableName As String) As List(Of String)
        Dim SourceTable As DataTable = GetColumnNames(TableName)
        Dim Result As New List(Of String)

        For Each m_Row As DataRow In SourceTable.Rows
            Result.Add(m_Row("COLUMN_NAME").ToString)
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Prüft, ob der OLEDB-Provider verfügbar ist.
    ''' </summary>
    ''' <param name="ProviderID">ID des Providers, dessen Verfügbarkeit geprüft werden soll</param>
    ''' <returns>True, falls Provider verwendet werden kann, False, falls nicht</returns>
    ''' <remarks>Prüft anhand der Installationsinformationen in der Registry.
    ''' Quelle: http://www.delphipraxis.net/206564-oledb-provider-registry-usw.html</remarks>
    Public Function CheckOLEDBProvider(ProviderID As String) As Boolean
        Dim ProviderCLSID As String

        ' Reads the default value of HKCR\<ProviderID>\CLSID, for example for
        ' "Microsoft.Jet.OLEDB.4.0". It then checks that the DLL registered under InprocServer32
        ' for that CLSID exists on disk. A missing key or a missing file gives False.
        ProviderCLSID = CStr(Registry.GetValue("HKEY_CLASSES_ROOT\" & ProviderID & "\CLSID", "", ""))

        If ProviderCLSID = "" Then
            Return False
        Else
            If IO.File.Exists(CStr(Registry.GetValue("HKEY_CLASSES_ROOT\CLSID\" & ProviderCLSID & "\InprocServer32", "", ""))) Then
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Prüft, ob die Tabelle existiert.
    ''' </summary>
    ''' <param name="TableName">Name der zu prüfenden Tabelle</param>
    ''' <returns>True bei Existenz, false sonst</returns>
    Public Function TableExists(TableName As String) As Boolean
        For Each m_Row As DataRow In GetTableNames.Rows
            ' The type test ignores case, but the name must match exactly, so "Logbook" does not
            ' match "logbook".
            If m_Row("TABLE_TYPE").ToString.ToUpper = "TABLE" Then
                If m_Row("TABLE_NAME").ToString = TableName Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    Public Function ColumnExists(ColumnName As String) As Boolean
        ' An empty table name searches the columns of all tables, so a match in any table returns
        ' True.
        Return ColumnExists(ColumnName, "")
    End Function

    ''' <summary>
    ''' Prüft, ob die Spalte in der angegebenen Tabelle vorhanden ist.
    ''' </summary>
    ''' <param name="ColumnName">Name der zu prüfenden Spalte</param>
    ''' <param name="TableName">Name der Tabelle<br />
    ''' Falls leer, wird die gesamte DB durchsucht</param>
    ''' <returns>True bei Existenz, false sonst</returns>
    Public Function ColumnExists(ColumnName As String, TableName As String) As Boolean
        For Each m_Row As DataRow In GetColumnNames(TableName).Rows
            If m_Row("COLUMN_NAME").ToString = ColumnName Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Berechnet den nächsten AutoIncrement-Wert einer Tabelle.
    ''' </summary>
    ''' <param name="TableName">Name der Tabelle</param>
    ''' <returns>Kein Datensatz vorhanden: 1, sonst MaxID + 1</returns>
    ''' <remarks>Es wird immer vom Feld "ID" als Autoincrement-Feld ausgegangen</remarks>
    Public Function GetNextID(TableName As String) As Long
        ' The IIf/IsNull form is Access SQL. An empty table gives a NULL Max, so the result is 0 +
        ' 1 = 1. A failed query returns -1 from SQLScalar, and that -1 is returned unchanged.
        Return CLng(SQLScalar("SELECT (IIf(IsNull(Max([ID])),0,Max([ID]))+1) AS NextID FROM " & TableName, -1))
    End Function

    ''' <summary>
    ''' Berechnet den nächsten AutoIncrement-Wert eines DataTable-Objekts
    ''' </summary>
    ''' <param name="Table">DataTable, dessen nächster ID-Wert berechnet werden soll</param>
    ''' <returns>Kein Datensatz vorhanden: 1, sonst MaxID + 1</returns>
    ''' <remarks>Es wird immer vom Feld "ID" als Autoincrement-Feld ausgegangen</remarks>
    Public Function GetNextID(Table As DataTable) As Long
        ' Computed from the rows held in memory, not from the database. For example, IDs 3, 7 and
        ' 5 give 8, and an empty table gives 1.
        Dim Result As Long = 0

        For Each m_Row As DataRow In Table.Rows
            If m_Row("ID") > Result Then
                Result = CLng(m_Row("ID"))
            End If
        Next

        Return Result + 1
    End Function

    ''' <summary>
    ''' Berechnet den nächsten ID-Wert einer SQLite-Datenbank.
    ''' </summary>
    ''' <param name="TableName">Name der Tabelle</param>
    ''' <returns>Kein Datensatz vorhanden: 1, sonst MaxID + 1</returns>
    ''' <remarks>Die LAST_INSERT_ROWID ist für primary keys als AUTOINCREMENT nicht
    ''' akurat. Es wird immer vom Feld "ID" als Autoincrement-Feld ausgegangen</remarks>
    Public Function GetNextSQLiteID(TableName As String) As Long
        Dim LastRowID As Object

        ' Max over an empty table returns NULL, which IsNumeric rejects, so the result is 1. A
        ' failed query returns -1, which is numeric, so the result is then 0.
        LastRowID = SQLScalar("SELECT Max(ID) AS NextID FROM " & TableName, -1)

        If IsNumeric(LastRowID) Then
            Return CLng(LastRowID) + 1
        Else
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Prüft, ob eine ID bereits vorhanden ist
    ''' </summary>
    ''' <param name="TableName">Name der Tabelle</param>
    ''' <param name="ID">Zu prüfende ID</param>
    ''' <returns>True bei Vorhandensein, false bei Fehler oder Nichtvorhandensein</returns>
    ''' <remarks>Es wird immer vom Feld "ID" als Autoincrement-Feld ausgegangen</remarks>
    Public Function IDExists(TableName As String, ID As Long) As Boolean
        Dim Result As Long = CLng(SQLScalar(String.Format("SELECT Count(ID) AS IDCount FROM {0} WHERE ID={1}", TableName, ID), -1))

        Return (Result > 0)
    End Function

    ''' <summary>
    ''' Prüft, ob eine ID bereits in DataTable vorhanden ist
    ''' </summary>
    ''' <param name="Table">Zu durchsuchendes DataTable-Objekt</param>
    ''' <param name="ID">Zu prüfende ID</param>
    ''' <returns>True bei Vorhandensein, false bei Fehler oder Nichtvorhandensein</returns>
    ''' <remarks>Es wird immer vom Feld "ID" als Autoincrement-Feld ausgegangen</remarks>
    Public Function IDExists(Table As DataTable, ID As Long) As Boolean
        For Each m_Row As DataRow In Table.Rows
            If m_Row("ID") = ID Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Prüft, ob eine SQLite-Datenbank dem typischem Format entspricht, also keine eigenen
    ''' Dateninhalte, nur default-Value vorhanden sind.
    ''' </summary>
    ''' <returns>True, wenn leer, False, wenn eigene Daten vorhanden sind</returns>
    Public Function IsEmptyDB() As Boolean
        Dim TableCountDivetype As Integer
        Dim TableCountPersonal As Integer
        Dim TableCountInfo As Integer
        Dim RowCountData As Integer = 0
        Dim Rows As Integer

        For Each CurrentTable As String In GetTableNamesList()

            ' Rows are counted through the UUID column, so every listed table is expected to have
            ' one.
            Rows = CInt(SQLScalar("SELECT Count(UUID) AS Anz FROM " & CurrentTable, -1))

            ' Table names match case-sensitively. Any table other than the three named adds to
            ' RowCountData, so a single row there makes the database count as not empty.
            Select Case CurrentTable
                Case "DBInfo"
                    TableCountInfo = Rows

                Case "Divetype"
                    TableCountDivetype = Rows

                Case "Personal"
                    TableCountPersonal = Rows

                Case Else
                    RowCountData += Rows
            End Select

        Next

        ' Empty DB is defined as only own entries in Divetype and Personal,
        ' no own entries in other tables, own info text in DBInfo and no
        ' changes to Ranges, Combobox entries, settings or vehicles
        If RowCountData = 0 AndAlso TableCountInfo = 1 AndAlso TableCountDivetype = 18 AndAlso TableCountPersonal = 1 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Startet Transaktion
    ''' </summary>
    Public Function BeginTransaction() As SQLiteTransaction
        ' SQLite only. The caller owns the transaction and must commit it; disposing it
        ' uncommitted rolls it back.
        Return m_ConnSqlite.BeginTransaction()
    End Function

#Region "MS Access Maintenance"
    ''' <summary>
    ''' Komprimiert die aktuell geöffnete Datenbank
    ''' </summary>
    Public Sub Compact()
        Dim Engine As JRO.JetEngine
        Dim TempFile As String
        Dim DBNameOldPassword As String
        Dim DBNameNewPass As String

        Engine = New JRO.JetEngine

        Mouse.OverrideCursor = Cursors.Wait

        If System.IO.File.Exists(m_DBFile) Then
            ' CompactDatabase cannot work on a file that is in use, so the open connection is
            ' closed first and reopened after success.
            If IsOpen = True Then
                CloseDB()
            End If

            ' For example, C:\Data\Log.mdb becomes C:\Data\Log.tmp. The original is moved aside so
            ' the compacted copy can be written under the original name.
            TempFile = IO.Path.ChangeExtension(m_DBFile, "tmp")

            Try
                ' If the move fails, for instance because the .tmp file already exists, the method
                ' returns with the database closed and the file unchanged.
                IO.Directory.Move(m_DBFile, TempFile)
            Catch ex As Exception
                Mouse.OverrideCursor = Cursors.Arrow
                Exit Sub
            End Try

            DBNameOldPassword = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0}", TempFile)
            ' The target string sets the Jet engine type of the compacted copy.
            DBNameNewPass = String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Engine Type=5", m_DBFile)

            Try
                Engine.CompactDatabase(DBNameOldPassword, DBNameNewPass)
            Catch ex As Exception
                ' Restores the original file name and reopens before reporting, so a failed
                ' compaction leaves the database as it was.
                IO.Directory.Move(TempFile, m_DBFile)
                OpenDB()
                Mouse.OverrideCursor = Cursors.Arrow
                MessageBox.Show(ex.Message, "Compact Database", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try

            ' The temp file is the uncompacted copy. It is deleted only after the compacted file
            ' has opened; if opening fails, it stays as the fallback.
            If OpenDB() Then
                If IO.File.Exists(TempFile) Then
                    IO.File.Delete(TempFile)
                End If
            End If

            Mouse.OverrideCursor = Cursors.Arrow
        End If
    End Sub

    ''' <summary>
    ''' Liest die Version der angegebenen MS Access-Datenbank aus.
    ''' </summary>
    ''' <param name="DBPath">Pfad der zu untersuchenden Datenbank. Aktuell geöffnete DB wird verwendet, falls "".</param>
    ''' <returns>Access-Version, "Unknown" bei unbekanntem Format, "" bei Fehler</returns>
    Public Function GetAccessVersion(Optional ByVal DBPath As String = "") As String
        ' Returns "" only when no path is given and the current file is missing. Read errors on an
        ' existing file propagate to the caller.
        Dim Fs As FileStream
        Dim Reader As BinaryReader
        Dim AccessVersion As String
        Dim FormatID As String

        'If no path, current DB is assumed 
        If DBPath = "" Then
            DBPath = m_DBFile

            If Not IO.File.Exists(DBPath) Then
                Return ""
            End If

            ' The current file is closed so it can be read, and is reopened at the end.
            If Me.IsOpen = True Then
                CloseDB()
            End If
        End If

        FileVersionInfo.GetVersionInfo(DBPath)
        Fs = New FileStream(DBPath, FileMode.Open, FileAccess.Read)
        Reader = New BinaryReader(Fs)

        ' Only the first 24 characters are needed. Mid is 1-based, so Mid(FormatID, 21, 1) is the
        ' 21st character. The tests run in order and the first match decides.
        FormatID = New String(Reader.ReadChars(24))
        Reader.Close()
        Fs.Close()

        If Mid(FormatID, 1, 1) = Chr(1) Then
            AccessVersion = "Access 2"
        ElseIf Mid(FormatID, 21, 1) = Chr(0) Then
            AccessVersion = "Access 97"
        ElseIf Mid(FormatID, 21, 1) = Chr(1) Then
            AccessVersion = "Access 2000/2002"
        Else
            AccessVersion = "Unknown"
        End If

        If DBPath = m_DBFile Then
            ' Reopens the current database closed above.
            OpenDB()
        End If

        Return AccessVersion
    End Function

    ''' <summary>
    ''' Konvertiert die angegebene Access Datenbank in eine neue Datenbank in
    ''' einem anderen Access-Format.
    ''' </summary>
    ''' <param name="SourceDB">Name der konvertierenden Datenbank</param>
    ''' <param name="TargetDB">Name der Zieldatenbank</param>
    ''' <returns>True bei Erfolg (bzw. Programmstart), false bei Misserfolg</returns>
    Function ConvertAccessVersion(SourceDB As String, TargetDB As String) As Boolean

    End Function
#End Region
#End Region

#Region "Hilfsmethoden"
    ''' <summary>
    ''' Runs after each row the Ole adapter writes. Status Continue means the row was written
    ''' without error, so only then is the identity read.
    ''' </summary>
    Private Sub HandleRowUpdated(sender As Object, e As OleDbRowUpdatedEventArgs)
        ' Retrieve the Autonumber and store it in m_AutoIncValue.
        If e.Status = UpdateStatus.Continue AndAlso e.StatementType = StatementType.Insert Then
            m_AutoIncValue = Integer.Parse(CStr(cmdGetIdentity.ExecuteScalar()))
        Else
            m_AutoIncValue = -1
        End If
    End Sub

    Public Sub ClearDefaultEntries()
        ' Deletes the standard entries from Divetype and Personal
        SQLQuery("DELETE FROM Divetype")
        ' Empties both tables completely, including the user's own rows.
        SQLQuery("DELETE FROM Personal")
    End Sub

    ''' <summary>
    ''' Setzt den ausgewählten Datenbank-Verbindungsstring. Jeder Verbindungsstring wird zudem
    ''' votgeparst und evtl. nötige Default-Werte werden eingefügt.
    ''' </summary>
    Private Sub SetConnString()
        ' Connection String basierend auf Benutzerauswahl setzen
        If m_DBType = DBTypes.AccessDB Then
            ' Only the template for the current type is written; the others keep their value.
            ' OpenDB fills the %...% placeholders.
            m_ConnStrOle = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=%DBFILE%;Jet OLEDB:Database Password=%DBPASSWORD%"
        ElseIf m_DBType = DBTypes.SqlServerFile AndAlso m_SQLVersion = eSQLVersion.Ver2012 Then
            ' From SQL Server 2012 on, a database file is attached through LocalDB.
            m_ConnStrSql = "Data Source=(LocalDB)\v11.0;AttachDbFilename=%DBFILE%;Integrated Security=True"
        ElseIf m_DBType = DBTypes.SqlServerFile Then
            m_ConnStrSql = "Data Source=.\SQLEXPRESS;AttachDbFilename=%DBFILE%;Integrated Security=True;User Instance=True"
        ElseIf m_DBType = DBTypes.SqlServerDB Then
            ' Same template as SqlServerFile, but OpenDB builds the SqlServerDB string itself and
            ' does not read this one.
            m_ConnStrSql = "Data Source=.\SQLEXPRESS;AttachDbFilename=%DBFILE%;Integrated Security=True;User Instance=True"
        ElseIf m_DBType = DBTypes.MySqlDB Then
            ' %VERSION% comes from DBDriverVersion, so the default gives the driver name "MySQL
            ' ODBC 3.51 Driver".
            m_ConnStrMySql = "Driver={MySQL ODBC %VERSION% Driver};Server=%DBSERVER%;Database=%DBNAME%;UID=%DBUSER%;PWD=%DBPASSWORD%;Option=3"
        ElseIf m_DBType = DBTypes.SQLiteDB Then
            m_ConnStrSqlite = "Data Source=%DBFILE%;"
        ElseIf m_DBType = DBTypes.SqlServerCE Then
            m_ConnStrOle = "Provider=Microsoft.SQLSERVER.CE.OLEDB.%VERSION%;Data Source=%DBFILE%;SSCE:Database Password=%DBPASSWORD%"
        End If
    End Sub
#End Region

#Region "Membervariablen"
    Public Enum DBTypes
        AccessDB
        SqlServerFile
        SqlServerDB
        MySqlDB
        SQLiteDB
        SqlServerCE
    End Enum

    ''' <summary>
    ''' Access is the default, so a parameterless DBConn uses the Jet template until DBType is set.
    ''' </summary>
    Private m_DBType As DBTypes = DBTypes.AccessDB 'Default-Datenbank ist Access
    Private m_DBFile As String = ""
    Private m_DBServer As String = ""
    Private m_DBName As String = ""
    Private m_DBUser As String = ""
    Private m_DBPassword As String = ""
    Private m_DBDriverVersion As String = "3.51" 'Default für SQL CE
    Private m_ConnStrOle As String 'Verschiedene Variablen für verschiedene
    Private m_ConnStrMySql As String 'Datenbanktypen
    Private m_ConnStrSql As String
    Private m_ConnStrSqlite As String
    Private m_ConnOle As OleDbConnection
    Private m_ConnMySql As OdbcConnection
    Private m_ConnSql As SqlConnection
    Private m_ConnSqlite As SQLiteConnection
    Private m_DataAdapterOle As OleDbDataAdapter
    Private m_DataAdapterMySql As OdbcDataAdapter
    Private m_DataAdapterSql As SqlDataAdapter
    Private m_DataAdapterSqlite As SQLiteDataAdapter
    Private m_CommandOle As OleDbCommand
    Private m_CommandMySql As OdbcCommand
    Private m_CommandSql As SqlCommand
    Private m_CommandSqlite As SQLiteCommand
    Private m_DBDataSet As DataSet
    Private m_DBDataView As DataView
    Private m_DBTable As DataTable
    Private m_DBIdentifier As String = "[]" 'Identifizierungsstring 
    'für Fields etc. Bei Jet:[]
    Private m_DBWildcard As String = "%" 'Wildcardstring für Like-Clause
    Private m_EnforceConstraints As Boolean = True 'Setzt LoadDataEnforceConstraints-Property
    ''' <summary>
    ''' Read at the next OpenDB, and has effect only when DBPassword is set.
    ''' </summary>
    Private m_RemovePassword As Boolean = False ' Entfernt das Kennwort der SQLite-DB beim Öffnen
    Private m_AutoIncValue As Integer 'Letzter AutoIncrement-Wert

    Public Enum eSQLVersion
        Ver2008
        Ver2012
    End Enum

    Private m_SQLVersion As eSQLVersion = eSQLVersion.Ver2008
    ''' <summary>
    ''' The SQL Server version that attaches a database file (SqlServerFile).
    ''' </summary>
    Public Property SQLVersion() As eSQLVersion
        Get
            Return m_SQLVersion
        End Get
        Set(ByVal vData As eSQLVersion)
            m_SQLVersion = vData
            Me.SetConnString()
        End Set
    End Property

    Public Property DBType() As DBTypes
        Get
            Return m_DBType
        End Get
        Set(ByVal vData As DBTypes)
            ' Setting the type rewrites its template and discards any string given to
            ' OpenDB(ConnectionString, ...). Set DBType first, then pass a custom string.
            m_DBType = vData
            Me.SetConnString()
        End Set
    End Property

    Public Property DBFile() As String
        Get
            Return m_DBFile
        End Get
        Set(ByVal vData As String)
            m_DBFile = vData
        End Set
    End Property

    Public Property DBName() As String
        Get
            Return m_DBName
        End Get
        Set(ByVal vData As String)
            m_DBName = vData
        End Set
    End Property

    Public Property DBServer() As String
        Get
            Return m_DBServer
        End Get
        Set(ByVal vData As String)
            m_DBServer = vData
        End Set
    End Property

    Public Property DBUser() As String
        Get
            Return m_DBUser
        End Get
        Set(ByVal vData As String)
            m_DBUser = vData
        End Set
    End Property

    Public Property DBPassword() As String
        Get
            Return m_DBPassword
        End Get
        Set(ByVal vData As String)
            m_DBPassword = vData
        End Set
    End Property

    Public Property DBDriverVersion() As String
        Get
            Return m_DBDriverVersion
        End Get
        Set(ByVal vData As String)
            m_DBDriverVersion = vData
        End Set
    End Property

    Public Property DBDataAdapterOle() As OleDbDataAdapter
        Get
            Return m_DataAdapterOle
        End Get
        Set(ByVal vData As OleDbDataAdapter)
            m_DataAdapterOle = vData
        End Set
    End Property

    Public Property DBDataAdapterMySql() As OdbcDataAdapter
        Get
            Return m_DataAdapterMySql
        End Get
        Set(ByVal vData As OdbcDataAdapter)
            m_DataAdapterMySql = vData
        End Set
    End Property

    Public Property DBDataAdapterSql() As SqlDataAdapter
        Get
            Return m_DataAdapterSql
        End Get
        Set(ByVal vData As SqlDataAdapter)
            m_DataAdapterSql = vData
        End Set
    End Property

    Public Property DBDataAdapterSqlite() As SQLiteDataAdapter
        Get
            Return m_DataAdapterSqlite
        End Get
        Set(ByVal vData As SQLiteDataAdapter)
            m_DataAdapterSqlite = vData
        End Set
    End Property

    Public Property DBDataSet() As DataSet
        Get
            Return m_DBDataSet
        End Get
        Set(ByVal vData As DataSet)
            m_DBDataSet = vData
        End Set
    End Property

    Public Property DBDataView() As DataView
        Get
            Return m_DBDataView
        End Get
        Set(ByVal vData As DataView)
            m_DBDataView = vData
        End Set
    End Property

    Public Property DBTable() As DataTable
        Get
            Return m_DBTable
        End Get
        Set(ByVal vData As DataTable)
            m_DBTable = vData
        End Set
    End Property

    Public Property DBIdentifier() As String
        Get
            Return m_DBIdentifier
        End Get
        Set(ByVal vData As String)
            m_DBIdentifier = vData
        End Set
    End Property

    Public Property DBWildcard() As String
        Get
            Return m_DBWildcard
        End Get
        Set(ByVal vData As String)
            m_DBWildcard = vData
        End Set
    End Property

    Public Property EnforceConstraints() As Boolean
        Get
            EnforceConstraints = m_EnforceConstraints
        End Get
        Set(ByVal vData As Boolean)
            m_EnforceConstraints = vData
        End Set
    End Property

    Public Property RemovePassword() As Boolean
        Get
            RemovePassword = m_RemovePassword
        End Get
        Set(ByVal vData As Boolean)
            m_RemovePassword = vData
        End Set
    End Property

    ''' <summary>
    ''' Set only through Ole adapters created in LoadData; stays unchanged for the other database
    ''' types.
    ''' </summary>
    Public ReadOnly Property AutoIncValue() As Integer
        Get
            Return m_AutoIncValue
        End Get
    End Property

    ''' <summary>
    ''' Prüft, ob die Verbindung zu geöffneter Datenbank besteht
    ''' </summary>
    ''' <value>True, falls Verbindung geöffnet, false, falls nicht</value>
    Public ReadOnly Property IsOpen() As Boolean
        Get
            ' When the connection of the current type was never created, no branch assigns a
            ' value, so the default False is returned.
            If m_DBType = DBTypes.AccessDB OrElse m_DBType = DBTypes.SqlServerCE Then
                If Not IsNothing(m_ConnOle) Then
                    If m_ConnOle.State = ConnectionState.Open Then
                        IsOpen = True
                    Else
                        IsOpen = False
                    End If
                End If
            ElseIf m_DBType = DBTypes.MySqlDB Then
                If Not IsNothing(m_ConnMySql) Then
                    If m_ConnMySql.State = ConnectionState.Open Then
                        IsOpen = True
                    Else
                        IsOpen = False
                    End If
                End If
            ElseIf m_DBType = DBTypes.SqlServerFile Or m_DBType = DBTypes.SqlServerDB Then
                If Not IsNothing(m_ConnSql) Then
                    If m_ConnSql.State = ConnectionState.Open Then
                        IsOpen = True
                    Else
                        IsOpen = False
                    End If
                End If
            ElseIf m_DBType = DBTypes.SQLiteDB Then
                If Not IsNothing(m_ConnSqlite) Then
                    If m_ConnSqlite.State = ConnectionState.Open Then
                        IsOpen = True
                    Else
                        IsOpen = False
                    End If
                End If
            End If
        End Get
    End Property

    ' Globales OleDbCommand-Objekt zur Rückgabe des primary keys
    Private cmdGetIdentity As OleDbCommand
#End Region
End Class
End Namespace
