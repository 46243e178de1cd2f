' Copies every base table of the program's log database into a new SQLite file and writes a dive
' profile out as an Advanced SubStation Alpha subtitle script. In SQLite.Export, the OLE DB column
' schema of each source table becomes a CREATE TABLE statement. The rows are then loaded,
' converted value by value, and written back through the SQLite data adapter, with progress events
' raised after each table. Subtitles.Export walks profile samples between an offset and an end
' time and emits one dialogue line per sample, styled by the TitleStyle it serializes into the
' script header.
Imports System.Text

Namespace Alrevo.Export
    Public Class SQLite
        Inherits ExportBase

        ''' <summary>
        ''' Raised once per finished table with the number of tables done so far and the total.
        ''' </summary>
        Public Event ExportProgress(CurCount As Integer, Count As Integer)
        ''' <summary>
        ''' Same moment as ExportProgress, but carries a whole percentage and a localized status
        ''' text.
        ''' </summary>
        Public Event ExportProgress2(Progress As Integer, Message As String)
        ''' <summary>
        ''' Only raised after a full run; the early exits for an empty path or a failed open skip
        ''' it.
        ''' </summary>
        Public Event ExportComplete()

        ''' <summary>
        ''' Filter string for a save dialog: a description, then the semicolon-separated patterns
        ''' after the pipe.
        ''' </summary>
        Public Const SaveFileFilter As String = "SQLite (*.sql;*.sqlite;*.db3)|*.sql;*.sqlite;*.db3"

#Region " RTF2Plaintext "

        ''' <summary>
        ''' When set, Logbook.Comments is converted from RTF to plain text during the copy; other
        ''' columns are untouched.
        ''' </summary>
        Private m_RTF2Plaintext As Boolean = False
        Public Property RTF2Plaintext() As Boolean
            Get
                Return m_RTF2Plaintext
            End Get
            Set(value As Boolean)
                m_RTF2Plaintext = value
            End Set
        End Property

#End Region

#Region " Export "

        Public Overrides Sub Export()
            Dim i As Integer
            Dim r As Integer

            Dim db As DBConn = New DBConn
            Dim comm As StringBuilder
            Dim table As DataTable
            Dim tables As List(Of String) = New List(Of String)

            ' With no target path the export ends silently and raises no events.
            If m_ExportFile = "" Then
                Exit Sub
            End If

            ' If DeleteFile reports failure, the export goes to a fresh name instead: the
            ' extension is stripped and clock ticks plus ".sql" are appended, so "log.db3" becomes
            ' "log" & ticks & ".sql".
            If Not DeleteFile() Then
                m_ExportFile = IO.Path.ChangeExtension(m_ExportFile, Nothing) & Now.Ticks.ToString & ".sql"
            End If

            r = 0
            db.DBType = DBConn.DBTypes.SQLiteDB
            db.DBFile = m_ExportFile
            If Not db.OpenDB() Then
                MessageBox.Show("Error opening SQLite database!", "Converting...", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            table = Common.LogDB.GetTableNames
            For Each row As DataRow In table.Rows
                ' The OLE DB schema rows also list views and system tables; only rows typed TABLE
                ' are copied.
                If row("TABLE_TYPE").ToString.ToUpper = "TABLE" Then
                    tables.Add(row("TABLE_NAME").ToString)
                End If
            Next

            i = 0
            For Each DBTableName As String In tables
                comm = New StringBuilder
                ' Erstellt DB-Script fuer LogDB
                table = Common.LogDB.GetColumnNames(DBTableName)
                For ri As Integer = 0 To table.DefaultView.Count - 1
                    Dim col As DataRow = table.DefaultView(ri).Row
                    comm.Append("'" & col("COLUMN_NAME") & "'")

                    ' Maps each OLE DB column type onto a SQLite type. Dates become TEXT because
                    ' the values are written as formatted strings below, and booleans are stored
                    ' as INTEGER.
                    Select Case CType(col("DATA_TYPE"), OleDb.OleDbType)
                        Case OleDb.OleDbType.WChar
                            comm.Append(" TEXT, ")
                        Case OleDb.OleDbType.Integer
                            ' An integer column named ID becomes INTEGER PRIMARY KEY, which SQLite
                            ' treats as the rowid alias.
                            If col("COLUMN_NAME") = "ID" Then
                                comm.Append(" INTEGER PRIMARY KEY, ")
                            Else
                                If col("IS_NULLABLE") = False Then
                                    comm.Append(" INTEGER NOT NULL, ")
                                Else
                                    comm.Append(" INTEGER, ")
                                End If
                            End If
                        Case OleDb.OleDbType.Double
                            comm.Append(" REAL, ")
                        Case OleDb.OleDbType.Date
                            comm.Append(" TEXT, ")
                        Case OleDb.OleDbType.Boolean
                            comm.Append(" INTEGER, ")
                        Case OleDb.OleDbType.Currency
                            comm.Append(" REAL, ")
                        Case OleDb.OleDbType.Binary
                            comm.Append(" BLOB, ")
                        Case OleDb.OleDbType.Guid
                            ' Only the Guid column of DeletedRecords gets a UNIQUE constraint, so
                            ' a repeated value there fails when the row is written.
                            If DBTableName = "DeletedRecords" Then
                                comm.Append(" TEXT UNIQUE, ")
                            Else
                                comm.Append(" TEXT, ")
                            End If
                        Case Else
                            comm.Append(" TEXT, ")
                    End Select
                Next
                ' Drops the separator left after the last column, so "'A' TEXT, 'B' REAL, " ends
                ' as "'A' TEXT, 'B' REAL".
                If comm.ToString.EndsWith(", ") Then comm.Remove(comm.Length - 2, 2)
                ' The table name is inserted unquoted, while column names are wrapped in single
                ' quotes.
                Dim DBTableCommand As String = "CREATE TABLE " & DBTableName & "(" & comm.ToString & ")" & ";"
                db.SQLQuery(DBTableCommand)
                ' Both connections load the same table name. The SQLite one is still empty and
                ' only supplies a DataTable schema to build new rows from.
                Common.LogDB.LoadData("SELECT * FROM " & DBTableName, DBTableName)
                db.LoadData("SELECT * FROM " & DBTableName, DBTableName)

                For Each row As DataRow In Common.LogDB.DBTable.Rows
                    Dim NewRow As DataRow = db.DBTable.NewRow
                    ' Values are copied by column index, so this relies on the created columns
                    ' lining up with the order SELECT * returns from the source.
                    For ci As Integer = 0 To Common.LogDB.DBTable.Columns.Count - 1
                        ' Nulls are carried over unchanged before any type conversion is
                        ' attempted.
                        If IsDBNull(row(ci)) Then
                            NewRow(ci) = row(ci)
                        Else
                            Select Case Type.GetTypeCode(Common.LogDB.DBTable.Columns.Item(ci).DataType)
                                Case TypeCode.DateTime
                                    ' Entrytime keeps only hours and minutes ("HH:mm"), Updated
                                    ' keeps a full ISO-style timestamp to the second, and every
                                    ' other date keeps only yyyy-MM-dd.
                                    If Common.LogDB.DBTable.Columns.Item(ci).ColumnName = "Entrytime" Then
                                        NewRow(ci) = CDate(row(ci)).ToString("HH\:mm")
                                    ElseIf Common.LogDB.DBTable.Columns.Item(ci).ColumnName = "Updated" Then
                                        NewRow(ci) = CDate(row(ci)).ToString("yyyy-MM-ddTHH\:mm\:ss")
                                    Else
                                        NewRow(ci) = CDate(row(ci)).ToString("yyyy-MM-dd")
                                    End If
                                Case TypeCode.String
                                    If DBTableName = "Logbook" AndAlso Common.LogDB.DBTable.Columns.Item(ci).ColumnName = "Comments" AndAlso m_RTF2Plaintext Then
                                        NewRow(ci) = Converter.RTF.ToText(Converter.Format.ToNormalString(row(ci)))
                                    Else
                                        NewRow(ci) = row(ci)
                                    End If
                                Case Else
                                    ' A UUID column that is neither string nor date is written in
                                    ' the hyphenated 8-4-4-4-12 form, upper-cased.
                                    If Common.LogDB.DBTable.Columns.Item(ci).ColumnName = "UUID" Then
                                        Dim uuid As New Guid(row(ci).ToString)
                                        NewRow(ci) = uuid.ToString("D").ToUpper
                                    Else
                                        NewRow(ci) = row(ci)
                                    End If
                            End Select
                        End If
                    Next
                    ' DBInfo rows get LastChange with microseconds and Updated to the second, both
                    ' set to the current UTC time and overriding the copied values.
                    If DBTableName = "DBInfo" Then
                        NewRow("LastChange") = Date.UtcNow.ToString("yyyy-MM-ddTHH\:mm\:ss.ffffff")
                        NewRow("Updated") = Date.UtcNow.ToString("yyyy-MM-ddTHH\:mm\:ss")
                    End If
                    Try
                        ' A row that cannot be added, for instance because it breaks a constraint,
                        ' is skipped and the loop goes on.
                        db.DBTable.Rows.Add(NewRow)
                    Catch ex As System.Data.ConstraintException
                    Catch ex As Exception
                    End Try
                    ' Counts the rows copied for the current table; it is reset to zero after each
                    ' table.
                    r += 1
                    ' NUR FUER DEMOVERSION!!!!
                    If Common.IsRegistered = False AndAlso DBTableName = "Logbook" AndAlso r = 10 Then Exit For
                Next
                ' Pushes all rows added to the SQLite DataTable into the file through the SQLite
                ' adapter.
                db.UpdateData(db.DBDataSet, DBTableName, db.DBDataAdapterSqlite)
                i += 1
                r = 0
                RaiseEvent ExportProgress(i, tables.Count)
                ' VB "/" divides as Double, and the result is rounded when passed as Integer:
                ' after 2 of 3 tables, 66.67 gives 67.
                RaiseEvent ExportProgress2(i / tables.Count * 100, Common.lngDLL.LoadText(12036) & " " & i.ToString & "/" & tables.Count.ToString)
            Next
            db.CloseDB()

            RaiseEvent ExportComplete()
        End Sub

#End Region

    End Class

    Public Class Subtitles

        ''' <summary>
        ''' Uses a TitleStyle with its default field values.
        ''' </summary>
        Public Shared Sub Export(ProfileB As Logbook.ProfileBuilder, ExportFile As String, Offset As Double, Duration As Double)
            Export(ProfileB, ExportFile, Offset, Duration, New TitleStyle)
        End Sub

        Public Shared Sub Export(ProfileB As Logbook.ProfileBuilder, ExportFile As String, Offset As Double, Duration As Double, Style As TitleStyle)

            Dim Title As New System.Text.StringBuilder
            Dim Line As String
            Dim Counter As Long
            Dim TitleIteration As Long = 0
            ' Offset and end time in seconds are turned into sample indices and rounded to Long.
            ' With Interval 10, Offset 30 and Duration 60, the indices run from 3 to 9, giving
            ' seven dialogue lines.
            Dim StartCount As Long = Offset / ProfileB.Interval
            Dim StopCount As Long = (Offset + Duration) / ProfileB.Interval
            Dim Time1 As TimeSpan
            Dim Time2 As TimeSpan
            Dim Time3 As TimeSpan
            Dim Line1 As String
            Dim Depthline As String
            Dim DepthUnit = Calculations.Units.GetDepthString(Common.UnitFeet)
            Dim TempLine As String
            Dim TempUnit As String = Calculations.Units.GetTemperatureString(Common.UnitFahrenh)

            ' An offset below zero, or an end index at or past ProfilePoints(1), ends the call
            ' without writing any file.
            If StartCount < 0 OrElse StopCount >= ProfileB.ProfilePoints(1) Then Exit Sub

            Title.AppendLine("[Script Info]")
            Title.AppendLine("; Subtitles generated by " & Common.ProgramTitle & " - www.logbook-software.example")
            ' Script type v4.00+ selects the ASS section and field layout below. PlayResX/PlayResY
            ' set the coordinate space that font sizes and margins refer to.
            Title.AppendLine("ScriptType: v4.00+")
            Title.AppendLine("PlayResX: 384")
            Title.AppendLine("PlayResY: 288")

            Title.AppendLine("")

            Title.AppendLine("[V4+ Styles]")
            Title.AppendLine("Format: Name, Fontname, Fontsize, PrimaryColour, SecondaryColour, OutlineColour, BackColour, Bold, Italic, Underline, StrikeOut, ScaleX, ScaleY, Spacing, Angle, BorderStyle, Outline, Shadow, Alignment, MarginL, MarginR, MarginV, Encoding")
            ' Writes the single style line; its values follow the order of the Format line above.
            Title.AppendLine(Style.ToString)

            Title.AppendLine("")

            Title.AppendLine("[Events]")
            Title.AppendLine("Format: Layer, Start, End, Style, Name, MarginL, MarginR, MarginV, Effect, Text")

            For Counter = StartCount To StopCount
                ' Display times count from zero on the video, one interval per line. The text,
                ' though, shows the profile time of the sample, so the first line with Offset 30
                ' and Interval 10 runs 0:00:00.000 to 0:00:10.000 and reads "00:30min".
                Time1 = TimeSpan.FromSeconds(TitleIteration * ProfileB.Interval)
                Time2 = TimeSpan.FromSeconds((TitleIteration + 1) * ProfileB.Interval)
                Time3 = TimeSpan.FromSeconds(Counter * ProfileB.Interval)
                ' Uses mm:ss below one hour and h:mm:ss from one hour on. The {\fs} override tags
                ' print the unit four points smaller, then restore the style size.
                Line1 = Time3.ToString(IIf(Time3.Hours > 0, "h\:mm\:ss", "mm\:ss")) & "{\fs" & Style.Fontsize - 4 & "}min{\fs" & Style.Fontsize & "}"

                ' Depth and temperature are rounded to one decimal, and any decimal comma from the
                ' current culture is turned into a period.
                Depthline = Converter.Format.CommaToPeriod(ProfileB.GetDepth(Counter).ToString("0.0")) & "{\fs" & Style.Fontsize - 4 & "}" & DepthUnit & "{\fs" & Style.Fontsize & "}"
                TempLine = Converter.Format.CommaToPeriod(ProfileB.GetTemperature(Counter).ToString("0.0")) & "{\fs" & Style.Fontsize - 4 & "}" & TempUnit & "{\fs" & Style.Fontsize & "}"
                Line = $"Dialogue: 0,{Time1:h\:mm\:ss\.fff},{Time2:h\:mm\:ss\.fff},{Style.Stylename},,0,0,0,,{Line1} | {Depthline} | {TempLine}"

                Title.AppendLine(Line)
                TitleIteration += 1
            Next

            ' Writes the whole script in one call, replacing an existing file of that name.
            IO.File.WriteAllText(ExportFile, Title.ToString)
        End Sub

        Public Shared Function GetSubtitleFile(VideoPath As String) As String
            ' The subtitle path is the video path with the extension swapped, so "dive.mp4" maps
            ' to "dive.ass".
            Return IO.Path.ChangeExtension(VideoPath, "ass")
        End Function

        ''' <summary>
        ''' The style fields are written in exactly the order of the V4+ Styles Format line, 23
        ''' values in all.
        ''' </summary>
        Public Class TitleStyle
            Public Stylename As String = "Default"
            Public Fontname As String = "Arial"
            Public Fontsize As Integer = 12
            Public PrimaryColour As System.Drawing.Color = System.Drawing.Color.White
            Public SecondaryColour As System.Drawing.Color = System.Drawing.Color.White
            Public OutlineColour As System.Drawing.Color = System.Drawing.Color.Black
            Public BackColour As System.Drawing.Color = System.Drawing.Color.Black
            Public Bold As Boolean = False
            Public Italic As Boolean = False
            Public Underline As Boolean = False
            Public StrikeOut As Boolean = False
            Public ScaleX As Integer = 100
            Public ScaleY As Integer = 100
            Public Spacing As Integer = 0
            Public Angle As Double = 0
            Public BorderStyle As eBorderStyle = eBorderStyle.OutlineShadow
            Public Outline As Integer = 1
            Public Shadow As Integer = 0
            Public Alignment As eAlignment = eAlignment.BottomCenter
            Public MarginL As Integer = 10
            Public MarginR As Integer = 10
            Public MarginV As Integer = 10
            Public Encoding As Integer = 0

            Private Function ColorToHex(c As System.Drawing.Color) As String
                ' ASS colours are written blue, green, red after "&h", so pure red (255,0,0)
                ' becomes "&h0000FF"; the alpha channel is not written.
                Return "&h" & c.B.ToString("X2") & c.G.ToString("X2") & c.R.ToString("X2")
            End Function

            Public Overrides Function ToString() As String
                Dim result As String

                ' Boolean fields are written as -1 for true and 0 for false. Angle goes through
                ' CommaToPeriod so the decimal separator cannot add an extra field.
                result = String.Format("Style: {0},{1},{2},", Stylename, Fontname, Fontsize) &
                            String.Format("{0},{1},{2},{3},", ColorToHex(PrimaryColour), ColorToHex(SecondaryColour), ColorToHex(OutlineColour), ColorToHex(BackColour)) &
                            String.Format("{0},{1},{2},{3},", Converter.Format.ToBooleanString(Bold, "-1", "0"), Converter.Format.ToBooleanString(Italic, "-1", "0"), Converter.Format.ToBooleanString(Underline, "-1", "0"), Converter.Format.ToBooleanString(StrikeOut, "-1", "0")) &
                            String.Format("{0},{1},{2},{3},{4},{5},{6},", ScaleX, ScaleY, Spacing, Converter.Format.CommaToPeriod(Angle), CInt(BorderStyle), Outline, Shadow) &
                            String.Format("{0},{1},{2},{3},{4}", CInt(Alignment), MarginL, MarginR, MarginV, Encoding)

                Return result
            End Function

            ''' <summary>
            ''' Numbered like a numeric keypad: 1 to 3 along the bottom, 4 to 6 across the middle, 7
            ''' to 9 along the top.
            ''' </summary>
            Public Enum eAlignment
                BottomLeft = 1
                BottomCenter
                BottomRight
                MiddleLeft
                MiddleCenter
                MiddleRight
                TopLeft
                TopCenter
                TopRight
            End Enum

            ''' <summary>
            ''' 1 draws an outline plus drop shadow around the text, and 3 draws an opaque box
            ''' behind it.
            ''' </summary>
            Public Enum eBorderStyle
                [OutlineShadow] = 1
                Opaque = 3
            End Enum
        End Class

    End Class

End Namespace
