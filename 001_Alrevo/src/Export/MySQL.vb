Imports System.Data.OleDb
Imports System.IO
Imports System.Net
Imports System.Text
Imports Ionic.Zip
Imports Alrevo.Tools
Imports Alrevo.Converter
Imports System.ComponentModel
Imports System.Windows

Namespace Alrevo.Export
    ''' <summary>
    ''' Builds a MySQL dump from the tables of Common.LogDB and then writes it to ExportFile or
    ''' sends it to a server, all on a BackgroundWorker; the shared static Import method reads such
    ''' a dump back into the local database.
    ''' </summary>
    Public Class MySQL
        Inherits ExportBase

        ''' <summary>
        ''' Progress and completion are raised from the worker's ProgressChanged and
        ''' RunWorkerCompleted handlers, but ExportError is also raised directly inside DoWork when
        ''' opening the ODBC connection or the POST upload fails.
        ''' </summary>
        Public Event ExportProgress(ByVal Progress As Integer, ByVal Message As String)
        Public Event ExportComplete()
        Public Event ExportError(ByVal Message As String)

        ''' <summary>
        ''' Buffer of finished SQL statements, one per entry: CreateSQL clears and fills it, and
        ''' DoWork then writes, posts or executes it in the same order.
        ''' </summary>
        Dim SQLCommands As New List(Of String)
        Private WithEvents BWorker As New ComponentModel.BackgroundWorker()

        Public Enum eCompression
            None
            Zip
            GZip
        End Enum

        Public Enum eDriverVersion
            Version351
            Version51
            Version52
            Version53
            Version53_ANSI
            Version53_UNICODE
            Version80_ANSI
            Version80_UNICODE
        End Enum

        Public Enum eEncoding
            ANSI
            UTF8
        End Enum

        Public Enum eUploadType
            ODBC
            PostString
        End Enum

        Public Const SaveFileFilter = "MySQL Dump (*.sql;*.txt)|*.sql;*.txt"

        <Category("General")>
        Public Property TablePrefix As String = "DL_"
        <Category("General")>
        Public Property DropTable As Boolean = True
        <Category("General")>
        Public Property ExportStructure As Boolean = True
        <Category("General")>
        Public Property ExportData As Boolean = True
        <Category("Graphics"), Description("Replace \ with / in path names")>
        Public Property BackslashToForwardslash As Boolean = False
        <Category("Graphics"), Description("Remove all pathnames (export only filenames)")>
        Public Property RemovePath As Boolean = False
        <Category("Graphics"), Description("Edit Path Names")>
        Public Property ReplacePath As Boolean = False
        <Category("Graphics"), Description("Part of the local path to be replaced")>
        Public Property LocalPath As String = ""
        <Category("Graphics"), Description("Replace local part with this path on the server")>
        Public Property ServerPath As String = ""

        <Category("Server"), Description("The version of the 32-bit MySQL ODBC Connector driver")>
        Public Property DriverVersion As eDriverVersion = eDriverVersion.Version51
        <Category("General")>
        Public Property RTF2Plaintext As Boolean = True
        <Category("General")>
        Public Property NamesInBackquotes As Boolean = False
        <Category("General")>
        Public Property Compression As MySQL.eCompression = eCompression.GZip
        <Category("General")>
        Public Property Encoding As MySQL.eEncoding = eEncoding.ANSI
        <Category("Server")>
        Public Property UploadType As eUploadType = eUploadType.ODBC
        <Category("Server")>
        Public Property Server As String = ""
        <Category("Server")>
        Public Property Database As String = ""
        <Category("Server")>
        Public Property User As String = ""
        <Category("Server"), PasswordPropertyText(True), Description("Optional, leave it blank to get a password promt before the upload")>
        Public Property Password As String = ""
        <Category("Server"), Description("When using POST upload, MySQL Dump String will be sent to this URL")>
        Public Property PostStringUrl As String = ""
        ''' <summary>
        ''' StartNumber and EndNumber bound the Logbook rows by their Number column, inclusive at
        ''' both ends; other tables are always exported whole.
        ''' </summary>
        <Browsable(False), Category("General")>
        Public Property StartNumber As Integer = 0
        <Browsable(False), Category("General")>
        Public Property EndNumber As Integer = 0
        ''' <summary>
        ''' Only tables that are in this list and also returned by GetTableNamesList are exported;
        ''' its Count is the denominator of the "n/m" table counter in the progress text.
        ''' </summary>
        <Browsable(False), Category("General")>
        Public Property ExportTables As New List(Of String)

        Public Sub New()
        End Sub

        Public Overrides Sub Export()
            BWorker.WorkerReportsProgress = True
            ' The string argument picks the branch in BWorker_DoWork; a call made while the worker
            ' is still busy is silently ignored.
            If BWorker.IsBusy = False Then BWorker.RunWorkerAsync("Export")
        End Sub

        Public Sub Upload()
            BWorker.WorkerReportsProgress = True
            If BWorker.IsBusy = False Then BWorker.RunWorkerAsync("Upload")
        End Sub

        ''' <summary>
        ''' For each selected table, CreateSQL adds an optional DROP, then a CREATE TABLE, then one
        ''' INSERT per row, keeping the table order of GetTableNamesList so that each table is
        ''' dropped and created before it is filled.
        ''' </summary>
        Private Sub CreateSQL()
            SQLCommands.Clear()

            Dim Tables As List(Of String) = Common.LogDB.GetTableNamesList()
            Dim Table As String
            Dim ColumnNames As DataTable
            Dim NewRow As DataRow
            Dim Command As StringBuilder
            Dim PrimaryKey As String
            Dim SQL As String
            Dim dl_Type As OleDbType
            Dim i, j As Integer
            Dim Value As String
            Dim tableCount As Integer = 0
            Dim BackQuote As String

            ' With NamesInBackquotes on, table and column names are wrapped as `DL_Logbook`;
            ' otherwise they are written bare.
            If NamesInBackquotes Then BackQuote = "`" Else BackQuote = ""

            For Each Table In Tables
                If ExportTables.Contains(Table) Then
                    ColumnNames = Common.LogDB.GetColumnNames(Table)
                    tableCount += 1
                    If ExportStructure Then
                        Command = New StringBuilder
                        PrimaryKey = ""

                        If DropTable Then SQLCommands.Add("DROP TABLE IF EXISTS " & BackQuote & TablePrefix & Table & BackQuote & ";")
                        Command.Append("CREATE TABLE " & BackQuote & TablePrefix & Table & BackQuote & " (")
                        ' Columns are emitted in DefaultView order, which must match the column
                        ' order of the loaded data because the INSERT statements list values
                        ' without column names.
                        For j = 0 To ColumnNames.DefaultView.Count - 1
                            NewRow = ColumnNames.DefaultView.Item(j).Row
                            Command.Append(BackQuote & NewRow("COLUMN_NAME") & BackQuote)
                            dl_Type = NewRow("DATA_TYPE")
                            If Table = "Logbook" And NewRow("COLUMN_NAME") = "Comments" Then
                                Dim Flags As String = NewRow("COLUMN_FLAGS")
                            End If
                            Select Case dl_Type
                                Case OleDbType.WChar
                                    If NewRow("COLUMN_FLAGS") = 234 Then    'Memo field
                                        Command.Append(" text, ")
                                    ElseIf NewRow("COLUMN_NAME") = "Lat" OrElse NewRow("COLUMN_NAME") = "Lon" Then
                                        Command.Append(" double default NULL, ")
                                    Else
                                        Command.Append(" varchar(" & NewRow("CHARACTER_MAXIMUM_LENGTH") & ") default '', ")
                                    End If
                                Case OleDbType.Integer
                                    ' A column named ID becomes the auto_increment key, and its
                                    ' PRIMARY KEY clause is appended after the last column.
                                    If NewRow("COLUMN_NAME") = "ID" Then
                                        PrimaryKey = " PRIMARY KEY (" & BackQuote & NewRow("COLUMN_NAME") & BackQuote & ")"
                                        Command.Append(" int(11) auto_increment, ")
                                    Else
                                        Command.Append(" int(11) default NULL, ")
                                    End If
                                Case OleDbType.Double
                                    Command.Append(" double default NULL, ")
                                Case OleDbType.Date
                                    ' Entrytime holds only a time of day, matching the HH:mm:ss
                                    ' text written for it in the INSERT statements.
                                    If NewRow("COLUMN_NAME") = "Entrytime" Then
                                        Command.Append(" time default NULL, ")
                                    Else
                                        Command.Append(" date default NULL, ")
                                    End If
                                Case OleDbType.Boolean
                                    ' Booleans are stored as an enum whose members are exactly the
                                    ' 'True' and 'False' literals that ToBooleanString produces
                                    ' for the data.
                                    Command.Append(" enum('True','False') default 'False', ")
                                Case OleDbType.Currency
                                    Command.Append(" double default NULL, ")
                                Case OleDbType.Binary
                                    Command.Append(" blob default NULL, ")
                                Case OleDbType.Guid
                                    Command.Append(" char(36) default '', ")
                                Case Else
                                    Command.Append(" varchar(255) default '', ")
                            End Select
                        Next
                        ' The trailing ", " is removed only when there is no primary key;
                        ' otherwise it separates the last column from the key clause, e.g. "(ID
                        ' int(11) auto_increment, Call varchar(20) default '', PRIMARY KEY (ID))".
                        If Command.ToString.EndsWith(", ") AndAlso PrimaryKey = "" Then
                            Command.Remove(Command.Length - 2, 2)
                        End If
                        ' ANSI maps to the MySQL charset latin1; UTF8 uses the enum name itself,
                        ' giving "CHARSET=UTF8".
                        Command.Append(PrimaryKey & ") ENGINE=MyISAM DEFAULT CHARSET=" & If(Me.Encoding = eEncoding.ANSI, "latin1", Me.Encoding.ToString()) & ";")
                        SQLCommands.Add(Command.ToString)
                    End If
                    If ExportData Then
                        If Table = "Logbook" Then
                            SQL = "SELECT * FROM " & Table & " WHERE Number BETWEEN " & StartNumber & " AND " & EndNumber
                        Else
                            SQL = "SELECT * FROM " & Table
                        End If
                        ' LoadData fills Common.LogDB.DBTable, which the loop below reads; the
                        ' statement is replaced by the next table's query on the next pass.
                        Common.LogDB.LoadData(SQL, Table)

                        ' j counts rows within the current table only, so the percentage restarts
                        ' at zero for every table.
                        j = 0
                        For Each NewRow In Common.LogDB.DBTable.Rows
                            Command = New StringBuilder
                            Command.Append("INSERT INTO " & BackQuote & TablePrefix & Table & BackQuote & " VALUES (")
                            For i = 0 To Common.LogDB.DBTable.Columns.Count - 1
                                ' The branch is chosen by the .NET type of the loaded DataTable
                                ' column, not by the OleDb type used for the CREATE statement.
                                Select Case Type.GetTypeCode(Common.LogDB.DBTable.Columns(i).DataType)
                                    Case TypeCode.Boolean
                                        Command.Append(ToBooleanString(NewRow(i), "'True'", "'False'"))
                                    Case TypeCode.Int32, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                                        ' Numbers go through ToNumericString with "NULL" as its
                                        ' fallback text and then CommaToPeriod, and are written
                                        ' without quotes.
                                        Command.Append(CommaToPeriod(ToNumericString(NewRow(i), "NULL")))
                                    Case TypeCode.DateTime
                                        ' Null dates become an unquoted NULL; otherwise Entrytime
                                        ' keeps only the time, Updated keeps date and time joined
                                        ' by a literal T, and every other date keeps only
                                        ' yyyy-MM-dd.
                                        If IsNull(NewRow(i)) Then
                                            Command.Append("NULL")
                                        ElseIf Common.LogDB.DBTable.Columns(i).ColumnName = "Entrytime" Then
                                            Value = "'" & DateTime.Parse(ToNormalString(NewRow(i))).ToString("HH\:mm\:ss") & "'"
                                            Command.Append(Value)

                                        ElseIf Common.LogDB.DBTable.Columns(i).ColumnName = "Updated" Then
                                            ' This T-separated form is the pattern that Import
                                            ' later replaces with NULL.
                                            Value = "'" & DateTime.Parse(ToNormalString(NewRow(i))).ToString("yyyy-MM-ddTHH\:mm\:ss") & "'"
                                            Command.Append(Value)
                                        Else
                                            Value = "'" & DateTime.Parse(ToNormalString(NewRow(i))).ToString("yyyy-MM-dd") & "'"
                                            Command.Append(Value)
                                        End If
                                    Case TypeCode.String
                                        ' With RTF2Plaintext set, Logbook Comments are converted
                                        ' from RTF to plain text and then to HTML before quoting.
                                        If Table = "Logbook" AndAlso Common.LogDB.DBTable.Columns(i).ColumnName = "Comments" AndAlso RTF2Plaintext Then
                                            Value = Format.ToNormalString(NewRow(i))
                                            Value = RTF.ToText(Value)
                                            Value = Converter.HTML.TextToHTML(Value)
                                            Command.Append("'" & Value & "'")
                                        ElseIf Common.LogDB.DBTable.Columns(i).ColumnName = "Lat" OrElse Common.LogDB.DBTable.Columns(i).ColumnName = "Lon" Then
                                            If IsNull(NewRow(i)) Then
                                                Command.Append("NULL")
                                            Else
                                                ' Lat and Lon are stored as text locally and are
                                                ' converted by Geo.WG84ToDouble into an unquoted
                                                ' number with a period as decimal mark.
                                                Command.Append(CommaToPeriod(Geo.WG84ToDouble(NewRow(i).ToString)))
                                            End If
                                        Else
                                            ' Any column whose name contains "Path" is rewritten
                                            ' by PathReplace and has its single quotes doubled;
                                            ' all other text goes through TextToHTML instead.
                                            If Common.LogDB.DBTable.Columns(i).ColumnName.Contains("Path") Then
                                                Dim path As String = PathReplace(ToNormalString(NewRow(i)))
                                                Command.Append("'" & path.Replace("'", "''") & "'")
                                            Else
                                                Command.Append("'" & Converter.HTML.TextToHTML(NewRow(i)) & "'")
                                            End If
                                        End If
                                    Case Else
                                        If Common.LogDB.DBTable.Columns(i).ColumnName = "UUID" AndAlso Not IsNull(NewRow(i)) Then
                                            ' A non-null UUID is normalized to the 36-character
                                            ' hyphenated "D" form in upper case, matching the
                                            ' char(36) column.
                                            Dim guid As New Guid(NewRow(i).ToString)
                                            Command.Append("'" & guid.ToString("D").ToUpper & "'")

                                        Else
                                            Command.Append("'" & Converter.HTML.TextToHTML(NewRow(i)) & "'")
                                        End If
                                End Select
                                ' Separators go between values only, so the last value is followed
                                ' directly by ");".
                                If i < Common.LogDB.DBTable.Columns.Count - 1 Then Command.Append(", ")
                            Next
                            Command.Append(");")
                            SQLCommands.Add(Command.ToString)
                            j += 1
                            ' Percentage of rows done in the current table, e.g. 50 of 200 rows
                            ' gives CInt(0.25 * 100) = 25; the text adds the table counter such as
                            ' "3/5".
                            BWorker.ReportProgress(CInt(j / Common.LogDB.DBTable.Rows.Count * 100), Common.lngDLL.LoadText(12036) & " " & Common.lngDLL.LoadText(16603) + " " + tableCount.ToString & "/" & ExportTables.Count.ToString())
                        Next
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Applies the Graphics settings in order: ReplacePath, then RemovePath, then
        ''' BackslashToForwardslash.
        ''' </summary>
        Private Function PathReplace(Path As String) As String
            Dim NewPath As String

            ' VB Replace swaps every occurrence of LocalPath, e.g. "C:\Pics\a.jpg" with LocalPath
            ' "C:\Pics" and ServerPath "/img" gives "/img\a.jpg".
            If ReplacePath Then NewPath = Replace(Path, LocalPath, ServerPath) Else NewPath = Path
            ' RemovePath works on the incoming Path, so its result replaces whatever ReplacePath
            ' produced: "C:\Pics\a.jpg" gives "a.jpg", and a path with no backslash makes InStrRev
            ' return 0 and is kept whole.
            If RemovePath Then NewPath = Mid(Path, InStrRev(Path, "\") + 1)
            ' Runs last, so "/img\a.jpg" from the ReplacePath example becomes "/img/a.jpg".
            If BackslashToForwardslash Then NewPath = Replace(NewPath, "\", "/")

            Return NewPath
        End Function

        ''' <summary>
        ''' Runs on the worker thread; the SQL is rebuilt on every run, and the argument given by
        ''' Export or Upload decides whether it is sent to a server or written to ExportFile.
        ''' </summary>
        Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles BWorker.DoWork
            CreateSQL()

            If e.Argument.ToString = "Upload" Then
                Select Case UploadType
                    Case eUploadType.ODBC
                        Dim Command As String
                        Dim DB As DBConn = New DBConn
                        Dim i As Integer = 0

                        DB.DBType = DBConn.DBTypes.MySqlDB
                        DB.DBServer = Server
                        DB.DBName = Database
                        DB.DBUser = User
                        DB.DBPassword = Password
                        ' Maps the enum to the driver version text that DBConn uses; Version53 has
                        ' no branch of its own and ends in the Else case as "5.3".
                        If DriverVersion = eDriverVersion.Version351 Then
                            DB.DBDriverVersion = "3.51"
                        ElseIf DriverVersion = eDriverVersion.Version51 Then
                            DB.DBDriverVersion = "5.1"
                        ElseIf DriverVersion = eDriverVersion.Version52 Then
                            DB.DBDriverVersion = "5.2"
                        ElseIf DriverVersion = eDriverVersion.Version53_ANSI Then
                            DB.DBDriverVersion = "5.3 ANSI"
                        ElseIf DriverVersion = eDriverVersion.Version53_UNICODE Then
                            DB.DBDriverVersion = "5.3 UNICODE"
                        ElseIf DriverVersion = eDriverVersion.Version80_ANSI Then
                            DB.DBDriverVersion = "8.0 ANSI"
                        ElseIf DriverVersion = eDriverVersion.Version80_UNICODE Then
                            DB.DBDriverVersion = "8.0 UNICODE"
                        Else
                            DB.DBDriverVersion = "5.3"
                        End If
                        Try
                            DB.OpenDB(True)

                        Catch ex As Exception
                            Dim msg As String
                            ' IM002 from the ODBC Driver Manager is turned into a message about
                            ' the missing connector; its download link uses the version with "
                            ' ANSI" or " UNICODE" stripped, so "8.0 UNICODE" becomes "8.0".
                            If ex.Message.StartsWith("ERROR [IM002] [Microsoft][ODBC Driver Manager]") Then
                                msg = "MySQL ODBC Connector " & DB.DBDriverVersion & " not found. Please select the right version in the settings or download and "
                                msg += "install the 32-bit version from:" & vbCrLf & vbCrLf
                                msg += "http://dev.mysql.com/downloads/connector/odbc/" & DB.DBDriverVersion.Replace(" ANSI", "").Replace(" UNICODE", "") & ".html" & vbCrLf & vbCrLf
                                msg += "Do you want to open the download website?"
                            Else
                                msg = ex.Message
                            End If

                            RaiseEvent ExportError(msg)
                        End Try

                        ' Statements are executed one by one in buffer order, so each DROP and
                        ' CREATE runs before the INSERTs of its table, and progress is reported
                        ' after each statement.
                        For Each Command In SQLCommands
                            DB.SQLQuery(Command)
                            i += 1
                            BWorker.ReportProgress(CInt(i / SQLCommands.Count * 100), Common.lngDLL.LoadText(12033) + " " + i.ToString + "/" + SQLCommands.Count.ToString)
                        Next
                        DB.CloseDB()

                    Case eUploadType.PostString
                        ' All statements are joined, one per line, into a single string that is
                        ' sent in one POST request.
                        Dim Data As StringWriter = New StringWriter
                        Dim SendString As WebClient = New WebClient
                        For Each Command As String In SQLCommands
                            Data.WriteLine(Command)
                        Next
                        Try
                            ' Credentials are attached only when a user or a password is set; with
                            ' both empty the request is sent without them.
                            If User <> "" OrElse Password <> "" Then
                                SendString.Credentials = New NetworkCredential(User, Password)
                            End If
                            If Encoding = eEncoding.UTF8 Then
                                SendString.Encoding = System.Text.Encoding.UTF8
                            Else
                                ' Encoding.Default is the system's default code page, used for
                                ' ANSI to match the latin1 charset written into CREATE TABLE.
                                SendString.Encoding = System.Text.Encoding.Default
                            End If
                            SendString.UploadString(PostStringUrl, Data.ToString)
                        Catch ex As Exception
                            RaiseEvent ExportError(ex.Message)
                        End Try
                        Data.Close()
                End Select

            Else
                Dim Writer As StreamWriter
                ' The second argument False overwrites any existing ExportFile instead of
                ' appending to it.
                If Encoding = eEncoding.UTF8 Then Writer = New StreamWriter(ExportFile, False, System.Text.Encoding.UTF8) Else Writer = New StreamWriter(ExportFile, False, System.Text.Encoding.Default)

                For Each Command As String In SQLCommands
                    Writer.WriteLine(Command)
                Next
                Writer.Close()

                ' Compression runs after the plain file has been written and closed;
                ' ChangeExtension turns "dump.sql" into "dump.gz", and the plain file is then
                ' deleted, with any failure to delete ignored.
                If Me.Compression = eCompression.GZip Then
                    Tools.File.Compress(ExportFile, Path.ChangeExtension(ExportFile, "gz"))
                    Try
                        System.IO.File.Delete(ExportFile)
                    Catch ex As Exception

                    End Try
                ElseIf Me.Compression = eCompression.Zip Then
                    Using Zip As New ZipFile(Path.ChangeExtension(ExportFile, "zip"))
                        ' The empty directory argument places the dump at the root of the archive
                        ' rather than under its local folder path.
                        Zip.AddFile(ExportFile, "")
                        Zip.Save()
                    End Using

                    Try
                        System.IO.File.Delete(ExportFile)
                    Catch ex As Exception

                    End Try
                End If
            End If
        End Sub

        Private Sub BWorker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles BWorker.ProgressChanged
            ' Only percentages up to 100 are passed on to ExportProgress.
            If e.ProgressPercentage <= 100 Then
                RaiseEvent ExportProgress(e.ProgressPercentage, e.UserState.ToString)
            End If
        End Sub

        Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
            ' An exception left uncaught in DoWork, for example from CreateSQL, arrives here and
            ' is reported through ExportError in place of ExportComplete.
            If e.Error IsNot Nothing Then
                RaiseEvent ExportError(e.Error.Message)
                Return
            End If
            RaiseEvent ExportComplete()
        End Sub

        ''' <summary>
        ''' Loads a dump back into Common.LogDB: a .gz or .zip file is unpacked beside it first,
        ''' each DROP TABLE line empties the matching local table, and each INSERT, possibly spread
        ''' over several lines, is rewritten for the local table and run, with the counts shown at
        ''' the end.
        ''' </summary>
        Public Shared Sub Import(DumpFile As String)
            Dim Import As String
            Dim Line As String
            Dim command As String = ""
            Dim Table As String

            If DumpFile.ToLower.EndsWith(".gz") Then
                ' The .gz dump is decompressed to a file of the same name with extension .txt in
                ' the same folder.
                Import = Path.ChangeExtension(DumpFile, "txt")
                Tools.File.Decompress(DumpFile, Import)
            ElseIf DumpFile.ToLower.EndsWith(".zip") Then
                Dim zf As ZipFile
                zf = New ZipFile(DumpFile)
                Import = Tools.File.PathOnly(DumpFile) + zf.Entries.First.FileName
                ' Only the first entry of the zip archive is extracted, overwriting any existing
                ' file of that name.
                zf.Entries.First.Extract(Tools.File.PathOnly(DumpFile), ExtractExistingFileAction.OverwriteSilently)
            Else
                Import = DumpFile
            End If

            Dim Lines As String()
            Dim KnownTables As List(Of String) = Common.LogDB.GetTableNamesList()

            Lines = System.IO.File.ReadAllLines(Import)
            Dim ok As Integer
            Dim err As Integer
            For Each Line In Lines
                ' CREATE TABLE lines are skipped, so the local table structure is kept as it is.
                If Not Line.ToUpper.StartsWith("CREATE TABLE") Then
                    If Line.ToUpper.StartsWith("DROP TABLE") Then
                        ' The table name is the last word of the line without ";" or backquotes,
                        ' and everything up to the first underscore is dropped as the prefix, e.g.
                        ' "`DL_Logbook`;" gives "Logbook".
                        Table = Line.Substring(Line.LastIndexOf(" ") + 1)
                        Table = Table.Replace(";", "").Replace("`", "")
                        If Table.Contains("_") Then Table = Table.Substring(Table.IndexOf("_") + 1)
                        ' Existing rows of a known table are deleted before its INSERT lines
                        ' follow.
                        If IsKnownTable(KnownTables, Table) Then Common.LogDB.SQLQuery("DELETE FROM " & Table)
                    End If
                    ' A non-empty command means an INSERT is still open, so following lines are
                    ' appended without a separator until one ends with ";".
                    If Line.ToUpper.StartsWith("INSERT INTO") OrElse command <> "" Then
                        If Line.EndsWith(";") Then
                            command &= Line
                            ' Offset 12 skips "INSERT INTO "; the length stops before the space
                            ' ahead of VALUES, e.g. "INSERT INTO `DL_QSO` VALUES (" has VALUES at
                            ' 21, giving Substring(12, 8) = "`DL_QSO`".
                            Table = command.Substring(12, command.IndexOf("VALUES") - 13).Replace("`", "")
                            If Table.Contains("_") Then
                                Table = Table.Substring(Table.IndexOf("_") + 1)
                                ' The command is rebuilt with the unprefixed name, keeping the
                                ' text from the space before VALUES onward.
                                command = "INSERT INTO " & Table & command.Substring(command.IndexOf("VALUES") - 1)
                            End If
                            ' Quoted T-separated timestamps, the form export writes for Updated,
                            ' are replaced by NULL before the insert runs.
                            command = System.Text.RegularExpressions.Regex.Replace(command, "'\d{4}-\d{2}-\d{2}T\d{2}:\d{2}:\d{2}'", "NULL")
                            ' The quoted boolean literals written by export are unquoted so that
                            ' they are inserted as boolean values rather than strings.
                            command = command.Replace("'False'", "False").Replace("'True'", "True")

                            ' Inserts for tables missing from the local database are counted as
                            ' errors and not executed; a query result of zero rows also counts as
                            ' an error.
                            If Not IsKnownTable(KnownTables, Table) Then
                                err += 1
                            ElseIf Common.LogDB.SQLQuery(command) > 0 Then
                                ok += 1
                            Else
                                err += 1
                            End If

                            ' Clearing the buffer ends the current statement, so the next line is
                            ' only collected again if it starts a new INSERT.
                            command = ""
                        Else
                            command &= Line
                        End If
                    End If
                End If

            Next

            MessageBox.Show($"{ok} rows imported, {err} errors.", "Import MySQL Dump", MessageBoxButton.OK, MessageBoxImage.Information)
        End Sub

        Private Shared Function IsKnownTable(Tables As List(Of String), Name As String) As Boolean
            ' Table names are compared ordinal and case-insensitive, so "logbook" matches
            ' "Logbook".
            Return Tables.Exists(Function(t) String.Equals(t, Name, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class
End Namespace
