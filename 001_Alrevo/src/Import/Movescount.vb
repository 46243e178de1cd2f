' Reads exported workbook files through OLE DB and turns each one into a logbook dive.
' CreatePreview opens only the first file to confirm a table exists, then lists every file name
' for the user to pick from. Import reads each picked file, or all files when m_ImportAll is set,
' taking the dive's summary values from the third row and profile samples from every row after it.
' Both methods find the sheet the same way, and both report progress and problems through the two
' events instead of throwing.
Imports System.Data.OleDb
Imports Alrevo.Converter
Imports Alrevo.Logbook
Imports Alrevo.Tools

Namespace Alrevo.Import
Public Class Movescount
    Inherits ImportBase

    ''' <summary>
    ''' {0} takes the file path. HDR=NO keeps the first sheet row as data, so rows and columns are
    ''' addressed purely by position. IMEX=1 reads mixed-type columns as text.
    ''' </summary>
    Private Const ConnStrOle As String = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0 Xml;HDR=NO;IMEX=1"""

#Region " Events "

    ''' <summary>
    ''' ImportNr carries the move number read from the file, AsNr the dive number assigned, and
    ''' CurCount and Count the running and total file counts.
    ''' </summary>
    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
    Public Event ImportError(ErrorMessage As String)

#End Region

#Region " Methods Documents "

    ' This method creates a small preview list for the user to view the Movescount files.
    Public Overrides Sub CreatePreview()
        Dim i As Integer
        Dim srcFilename As String
        Dim connODB As OleDbConnection = Nothing
        Dim strTableName As String = ""
        Dim adapter As OleDbDataAdapter
        Dim dsDB As New DataSet
        Dim dtTable As DataTable
        Dim drRead As DataRow

        ClearPreview()

        Try
            ' Only the first file is opened here; the remaining files are listed without being
            ' checked.
            connODB = New OleDbConnection(String.Format(ConnStrOle, m_ImportFiles(0)))
            connODB.Open()
            dtTable = connODB.GetSchema("Tables")

            ' If the schema lists several tables, the last one of type "table" wins.
            For Each drRead In dtTable.Rows
                If drRead("TABLE_TYPE").ToString.ToLower = "table" Then strTableName = drRead("TABLE_NAME").ToString
            Next

            If strTableName = "" Then
                RaiseEvent ImportError("Data Table not found.")

                If Not (connODB Is Nothing) Then connODB.Close()
                Exit Sub
            End If

            adapter = New OleDbDataAdapter("SELECT * FROM [" & strTableName & "]", connODB)
            adapter.Fill(dsDB, "Tabelle1")
            connODB.Close()
        Catch ex As Exception
            RaiseEvent ImportError(ex.Message)

            If Not (connODB Is Nothing) Then connODB.Close()
            Exit Sub
        End Try

        For i = 0 To UBound(m_ImportFiles)
            srcFilename = File.FileOnly(m_ImportFiles(i), True)
            ' A name such as "Move_Reef" is shown as "Reef"; names without the prefix are kept
            ' unchanged.
            If srcFilename.StartsWith("Move_", StringComparison.Ordinal) Then srcFilename = srcFilename.Substring("Move_".Length)

            m_PreviewList.Add(srcFilename)
        Next
    End Sub

    ' This method imports the Movescount content to the logbook.
    Public Overrides Sub Import()
        Dim MoveNr As Integer
        Dim DiveNr As Integer
        Dim cbNr As Integer
        Dim cbCount As Integer
        Dim ProfileSet As New ProfileBuilder
        Dim Dive As Dive
        Dim connODB As OleDbConnection = Nothing
        Dim strTableName As String = ""
        Dim ImportNr As Integer
        Dim i As Integer
        Dim adapter As OleDbDataAdapter
        Dim dsDB As DataSet
        Dim dtTable As DataTable
        Dim drRead As DataRow
        Dim dbRows As Integer
        Dim dbColumns As Integer
        Dim dt As DateTime

        ClearDives()
        cbNr = 0
        Dim ImportFailed As Integer = 0

        ' cbCount is the total passed to ImportProgress, so it must match the number of files the
        ' loop below will attempt.
        If m_ImportAll Then
            cbCount = m_ImportFiles.Length
        Else
            cbCount = m_PreviewListSel.Count
        End If

        For ImportNr = 0 To UBound(m_ImportFiles)
            If (m_PreviewListSel.Contains(ImportNr)) Or m_ImportAll Then
                Try
                    dsDB = New DataSet
                    connODB = New OleDbConnection(String.Format(ConnStrOle, m_ImportFiles(ImportNr)))
                    connODB.Open()
                    dtTable = connODB.GetSchema("Tables")

                    For Each drRead In dtTable.Rows
                        If drRead("TABLE_TYPE").ToString.ToLower = "table" Then strTableName = drRead("TABLE_NAME").ToString
                    Next

                    adapter = New OleDbDataAdapter("SELECT * FROM [" & strTableName & "]", connODB)
                    adapter.Fill(dsDB, "Tabelle1")

                    dtTable = dsDB.Tables("Tabelle1")
                    dbRows = dtTable.Rows.Count
                    dbColumns = dtTable.Columns.Count

                    ' Summary fields come from the third row; profile samples start at the fourth.
                    drRead = dtTable.Rows(2)

                    Dive = New Dive

                    MoveNr = ToNumericInt(drRead(16))
                    ' Numbering continues from the last dive, so each file imported in this run
                    ' gets the next free number.
                    DiveNr = Me.GetLastDiveNumber + 1
                    Dive.Number = DiveNr
                    ' If the date cannot be parsed, today's date is used and Entrytime is left
                    ' unset.
                    If DateTime.TryParse(ToNormalString(drRead(1)), dt) Then
                        Dive.Divedate = CDate(dt.ToShortDateString)
                        Dive.Entrytime = ToEntrytime(dt)
                    Else
                        Dive.Divedate = CDate(Now.ToShortDateString)
                    End If
                    ' The column holds seconds, so 2700 becomes 45.
                    Dive.Divetime = ToNumericInt(drRead(2)) / 60
                    Dive.Computer = ToNormalString(drRead(3))
                    Dive.ProfileInt = ToNumericInt(drRead(5))
                    Dive.Depth = ToNumericDbl(drRead(6))
                    Dive.Altitude = "A" & ToNormalString(drRead(8))
                    Dive.Tanksize = ToNumericDbl(drRead(9))
                    ' The three pressure columns are scaled down by 1000, so 200000 becomes 200.
                    Dive.PresW = ToNumericDbl(drRead(10)) / 1000
                    Dive.PresS = ToNumericDbl(drRead(11)) / 1000
                    Dive.PresE = ToNumericDbl(drRead(12)) / 1000
                    Dive.Watertemp = ToNumericDbl(drRead(13))
                    Dive.Airtemp = ToNumericDbl(drRead(14))
                    ' The column holds seconds, so 5400 becomes a span of 1 hour 30 minutes before
                    ' conversion.
                    Dive.Surfint = ToSurfaceInterval(New TimeSpan(0, 0, ToNumericInt(drRead(17))))
                    Dive.Comments = ToNormalString(drRead(18))

                    ProfileSet.Clear()
                    ' Each sample row adds one point to each profile. Column 20 feeds the first
                    ' profile, while columns 21 and 19 (the latter divided by 1000) feed the
                    ' second.
                    For i = 3 To dbRows - 1
                        drRead = dtTable.Rows(i)
                        ProfileSet.Append1(CSng(ToNumericDbl(drRead(20))))
                        ProfileSet.Append2(CSng(ToNumericDbl(drRead(21))), CSng(ToNumericDbl(drRead(19)) / 1000), 0, 0)
                    Next

                    ProfileSet.EnsureZeroDepthEnd()
                    Dive.Profile = ProfileSet(1)
                    Dive.Profile2 = ProfileSet(2)

                    connODB.Close()

                    If m_AddToList Then Me.m_DiveList.Add(Dive)
                    If m_AddToTable Then
                        ' When updating, existing IDs are used in order, one per imported file.
                        ' Once the list runs out, the remaining dives are added as new ones.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            DiveNr = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            DiveNr = AddDiveToTable(Dive, m_DiveTable)
                        End If
                    End If

                    cbNr = cbNr + 1
                    ' DiveNr reports the value returned by AddDiveToTable when the table is
                    ' filled; otherwise it is the number computed above.
                    RaiseEvent ImportProgress(MoveNr, DiveNr, cbNr, cbCount)
                Catch ex As Exception
                    ' A failed file is counted and skipped, and cbNr is not advanced for it.
                    ' Progress can therefore end below cbCount.
                    ImportFailed += 1
                    If Not (connODB Is Nothing) Then connODB.Close()
                End Try
            End If
        Next

        ' A single summary error is raised after all files have been tried.
        If ImportFailed > 0 Then
            RaiseEvent ImportError(ImportFailed & " files could not be imported.")
        End If
    End Sub

#End Region

End Class
End Namespace
