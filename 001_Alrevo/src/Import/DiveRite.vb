' Imports dive logs from a FoxPro table, read through the Visual FoxPro OLE DB provider, into the
' logbook's dive list and/or dive table. CreatePreview checks for the provider, works on a .dbf
' copy when the source has another extension, fills the preview list with item names and stores
' the query that Import reuses, so it has to run before Import. Import walks the same ordered rows
' and matches each row position against the preview selection. It maps every selected row to a
' Dive and attaches depth samples from a sibling _PTS table when one exists. Progress and failures
' go out through the two events, and four options decide where descriptions, equipment and water
' type end up.
Imports System.Windows

Namespace Alrevo.Import

    Public Class DiveRite
        Inherits ImportBase

        ''' <summary>
        ''' ImportNr and CurCount both carry the running count of imported dives, AsNr the dive
        ''' number assigned or returned by AddDiveToTable, and Count the expected total: all rows or
        ''' the size of the selection.
        ''' </summary>
        Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
        ''' <summary>
        ''' Raised with fixed text when the preview query fails, and with the exception message when
        ''' anything in Import throws.
        ''' </summary>
        Public Event ImportError(ByVal ErrorMessage As String)

        ''' <summary>
        ''' The same connection string serves the log table and the profile table; each connection
        ''' sets its own DBFile before OpenDB.
        ''' </summary>
        Private ConnStr As String = "Provider=vfpoledb.1;Data Source=%DBFILE%;Exclusive=false;Nulls=false"
        ''' <summary>
        ''' Assigned only in CreatePreview and read again in Import, so Import loads rows only after
        ''' a preview has built this query.
        ''' </summary>
        Private SQLStr As String
        ''' <summary>
        ''' Defaults put the short description into Place rather than Comments, keep equipment out
        ''' of Comments and import the water type.
        ''' </summary>
        Private m_DescToPlace As Boolean = True
        Private m_DescToComments As Boolean = False
        Private m_EquipToComments As Boolean = False
        Private m_ImportWaterType As Boolean = True

        Public Property DescToPlace() As Boolean
            Get
                Return m_DescToPlace
            End Get
            Set(ByVal value As Boolean)
                m_DescToPlace = value
            End Set
        End Property

        Public Property DescToComments() As Boolean
            Get
                Return m_DescToComments
            End Get
            Set(ByVal value As Boolean)
                m_DescToComments = value
            End Set
        End Property

        Public Property EquipToComments() As Boolean
            Get
                Return m_EquipToComments
            End Get
            Set(ByVal value As Boolean)
                m_EquipToComments = value
            End Set
        End Property

        Public Property ImportWaterType() As Boolean
            Get
                Return m_ImportWaterType
            End Get
            Set(ByVal value As Boolean)
                m_ImportWaterType = value
            End Set
        End Property

        ''' <summary>
        ''' True when the .dbf path differs from the import path ignoring case, meaning a temporary
        ''' copy is made and later deleted; "log.drl" gives "log.dbf" (copy), while "LOG.DBF" gives
        ''' "LOG.dbf" (no copy, the original is used).
        ''' </summary>
        Private Function IsCopy(ByVal FileName As String) As Boolean
            Return FileName IsNot Nothing AndAlso Not String.Equals(FileName, m_ImportFile, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Sub CreatePreview()
            Dim DB As New DBConn
            Dim Row As DataRow
            Dim FileName As String
            Dim ex As Exception

            ' Without the provider nothing is read; the user is only offered the download page.
            If Not DB.CheckOLEDBProvider("vfpoledb.1") Then
                If MessageBox.Show("This import requires the 'Microsoft OLE DB Provider for Visual FoxPro'." & vbNewLine & _
                                   "Do you want to open the download website in your browser?", "Importing...", MessageBoxButton.YesNo, MessageBoxImage.Information) = MessageBoxResult.Yes Then
                    Tools.Web.OpenWebsite("http://www.microsoft.com/downloads/details.aspx?familyid=E1A87D8F-2D58-491F-A0FA-95A3289C5FD4&displaylang=en")
                End If
            Else
                ' Cleared first so names from a previously previewed file never mix with this one.
                ClearPreview()

                If IO.File.Exists(m_ImportFile) Then
                    'For OLEDB we need '.dbf', but some users have dbf-files with another extension.
                    FileName = IO.Path.ChangeExtension(m_ImportFile, ".dbf")
                    ' Overwrites any earlier copy so stale data from a former run is not read.
                    If IsCopy(FileName) Then IO.File.Copy(m_ImportFile, FileName, True)

                    DB.DBType = DBConn.DBTypes.AccessDB
                    DB.DBFile = FileName

                    Try
                        DB.OpenDB(ConnStr, True)
                    Catch ex
                        MessageBox.Show("Error opening Dive Rite database!" & vbCrLf & ex.Message, "Importing...", MessageBoxButton.OK, MessageBoxImage.Error)
                        ' Removes the temporary copy before leaving so a failed open leaves no
                        ' stray .dbf next to the source.
                        If IsCopy(FileName) Then IO.File.Delete(FileName)
                        Exit Sub
                    End Try

                    Try
                        ' Only rows tagged 'I' are listed, in a fixed order; Import reruns this
                        ' exact query, so preview index n and row n in Import are the same dive.
                        SQLStr = "SELECT * FROM " & Tools.File.FileOnly(FileName, True) & " WHERE ftag='I' ORDER BY fparent, fnewdatein, fid"

                        If DB.LoadData(SQLStr, "Logbook") Then
                            For Each Row In DB.DBTable.Rows
                                ' The preview entry's index equals the row position, which is what
                                ' m_PreviewListSel refers to later.
                                m_PreviewList.Add(Row("fitemname").ToString.Trim)
                            Next
                        End If
                    Catch ex
                        RaiseEvent ImportError("Error opening DiveRite file.")
                    End Try

                    ' The connection is closed before the copy is deleted, also after a failed
                    ' query.
                    DB.CloseDB()
                    'Clean up
                    If IsCopy(FileName) Then IO.File.Delete(FileName)
                End If
            End If
        End Sub

        Public Overrides Sub Import()
            Dim ProfBuild As New Logbook.ProfileBuilder
            Dim DiveNr As Integer
            Dim RowID As Integer
            Dim ImportCount As Integer
            Dim SelCount As Integer
            Dim InsertID As Integer
            Dim Dive As Logbook.Dive
            Dim DR As New DBConn
            Dim DRProf As New DBConn
            Dim DRRow As DataRow
            Dim DRProfRow As DataRow
            Dim tmpDate As Date
            Dim tmpDays As Integer
            Dim tmpStr As String
            Dim FileName As String
            Dim hasSeaWater As Boolean

            Try
                If IO.File.Exists(m_ImportFile) Then
                    'For OLEDB we need '.dbf', but some users have dbf-files with another extension.
                    FileName = IO.Path.ChangeExtension(m_ImportFile, ".dbf")
                    If IsCopy(FileName) Then IO.File.Copy(m_ImportFile, FileName, True)

                    DR.DBType = DBConn.DBTypes.AccessDB
                    DR.DBFile = FileName

                    If Not DR.OpenDB(ConnStr, False) Then
                        MessageBox.Show("Error opening Dive Rite database!", "Importing...", MessageBoxButton.OK, MessageBoxImage.Error)
                        If IsCopy(FileName) Then IO.File.Delete(FileName)
                        Exit Sub
                    End If

                    ' Profile samples live in a separate table named after the log table with
                    ' "_PTS.DBF" appended, in the same folder.
                    tmpStr = Tools.File.PathOnly(FileName) & "\" & Tools.File.FileOnly(FileName, True) & "_PTS.DBF"

                    If IO.File.Exists(tmpStr) Then
                        DRProf.DBType = DBConn.DBTypes.AccessDB
                        DRProf.DBFile = tmpStr

                        ' A failed profile open only warns; the import goes on, and since
                        ' DRProf.IsOpen is checked per dive, dives then get no profile.
                        If Not DRProf.OpenDB(ConnStr, False) Then
                            MessageBox.Show("Error opening Dive Rite profile database!", "Importing...", MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If

                    ' When the file has no fseawater column, Dive.Water is never set below.
                    hasSeaWater = DR.ColumnExists("fseawater")

                    If DR.LoadData(SQLStr, "Logbook") Then
                        ClearDives()
                        RowID = 0
                        ImportCount = 0
                        DiveNr = 0

                        ' SelCount is the progress total: every row for a full import, otherwise
                        ' the number of selected preview entries.
                        If m_ImportAll Then
                            SelCount = DR.DBTable.Rows.Count
                        Else
                            SelCount = m_PreviewListSel.Count
                        End If

                        For Each DRRow In DR.DBTable.Rows
                            ' RowID is the row's position in the result, compared with the
                            ' selected preview indices.
                            If m_PreviewListSel.Contains(RowID) Or m_ImportAll Then
                                Dive = New Logbook.Dive
                                DiveNr += 1
                                ' Each dive gets the next free number; AddDiveToTable may return a
                                ' different one used for progress.
                                InsertID = GetLastDiveNumber() + 1
                                Dive.Number = InsertID

                                ' Maps the stored computer code to a model name: 0 means a manual
                                ' dive with no computer, 4 and 7 give the same name, and 6 or any
                                ' other unlisted code falls to the default.
                                Select Case CInt(DRRow("fcomptype"))
                                    Case 0
                                        Dive.Computer = "" 'Manual dive
                                    Case 1
                                        Dive.Computer = "Bridge II"
                                    Case 2
                                        Dive.Computer = "Nitek"
                                    Case 3
                                        Dive.Computer = "Nitek 3"
                                    Case 4
                                        Dive.Computer = "Nitek Plus"
                                    Case 5
                                        Dive.Computer = "Nitek He"
                                    Case 7
                                        Dive.Computer = "Nitek Plus"
                                    Case 8
                                        Dive.Computer = "Nitek Duo"
                                    Case Else
                                        Dive.Computer = "Nitek"
                                End Select

                                ' fnewdatein counts days from 30 Dec 1899, so 0 yields that base
                                ' day and each unit adds one day.
                                tmpDate = New Date(1899, 12, 30)
                                tmpDays = CInt(DRRow("fnewdatein"))
                                tmpDate = tmpDate.AddDays(tmpDays)
                                ' Round-tripping through the short date string keeps only the date
                                ' part.
                                Dive.Divedate = CDate(tmpDate.ToShortDateString)
                                tmpStr = DRRow("ftimein").ToString.Trim
                                ' Entry time is set only when ftimein parses as a date/time; blank
                                ' or malformed values leave it unset.
                                If IsDate(tmpStr) Then Dive.Entrytime = Converter.Format.ToEntrytime(CDate(tmpStr))
                                If IsNumeric(DRRow("ftime")) Then Dive.Divetime = CDbl(DRRow("ftime"))
                                If IsNumeric(DRRow("fmaxdepth")) Then Dive.Depth = CDbl(DRRow("fmaxdepth"))
                                If IsNumeric(DRRow("ftemp")) Then Dive.Watertemp = CDbl(DRRow("ftemp"))
                                ' With the option on, sea water gives 1 and fresh water 2; with it
                                ' off, 0 is written even though the column exists.
                                If hasSeaWater Then
                                    If m_ImportWaterType AndAlso CBool(DRRow("fseawater")) Then
                                        Dive.Water = 1
                                    ElseIf m_ImportWaterType AndAlso Not CBool(DRRow("fseawater")) Then
                                        Dive.Water = 2
                                    Else
                                        Dive.Water = 0
                                    End If
                                End If
                                Dive.Altitude = DRRow("faltrank").ToString
                                Dive.Deco = CBool(DRRow("fdecodive"))
                                ' Semicolon-separated buddy lists become comma-separated.
                                Dive.Buddy = DRRow("fbuddy").ToString.Trim.Replace(";", ",")
                                Dive.Comments = ""
                                ' With both description options and the equipment option on,
                                ' Comments reads: short description, blank line, equipment, blank
                                ' line, long description; empty parts add no separator before the
                                ' next.
                                If m_DescToPlace Then Dive.Place = DRRow("fshortdesc").ToString.Trim
                                If m_DescToComments Then Dive.Comments = DRRow("fshortdesc").ToString.Trim
                                If m_EquipToComments Then
                                    If Dive.Comments.Length > 0 Then Dive.Comments &= vbNewLine & vbNewLine
                                    Dive.Comments &= DRRow("fequipment").ToString.Trim
                                End If
                                ' The long description is always appended last, preceded by a
                                ' blank line only if something is already there.
                                If Dive.Comments.Length > 0 Then Dive.Comments &= vbNewLine & vbNewLine
                                Dive.Comments &= DRRow("flongdesc").ToString.Trim

                                If DRProf.IsOpen Then
                                    ' Reset per dive so samples from the previous dive never carry
                                    ' over.
                                    ProfBuild.Clear()
                                    ' Profile rows belong to a dive through the shared fid value.
                                    tmpStr = "SELECT * FROM " & Tools.File.FileOnly(DRProf.DBFile, True) & " WHERE fid='" & DRRow("fid").ToString & "'"

                                    If DRProf.LoadData(tmpStr, "Profile") Then
                                        For Each DRProfRow In DRProf.DBTable.Rows
                                            ProfBuild.Append1(CSng(DRProfRow("fdepth")))
                                        Next

                                        ' The closing Append1 call runs only when at least one
                                        ' sample was added.
                                        If DRProf.DBTable.Rows.Count > 0 Then ProfBuild.Append1()
                                    End If

                                    ' The sample interval comes from fslice, and the profile is
                                    ' taken from the builder after all samples are added.
                                    Dive.ProfileInt = CInt(DRRow("fslice"))
                                    Dive.Profile = ProfBuild(1)
                                End If

                                If m_AddToList Then m_DiveList.Add(Dive)
                                If m_AddToTable Then
                                    ' When updating, each imported dive overwrites the next ID in
                                    ' UpdateIDs in order; once the list is used up, further dives
                                    ' are added as new rows.
                                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                                        InsertID = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                                        UpdateIDs.RemoveAt(0)
                                    Else
                                        InsertID = AddDiveToTable(Dive, m_DiveTable)
                                    End If
                                End If
                                ImportCount += 1
                                ' Fired once per imported dive, with DiveNr and ImportCount always
                                ' equal here.
                                RaiseEvent ImportProgress(DiveNr, InsertID, ImportCount, SelCount)
                            End If

                            ' Counted for every row, selected or not, to stay aligned with preview
                            ' indices.
                            RowID += 1
                        Next
                    End If

                    ' Closes both connections before the temporary copy is deleted.
                    DR.CloseDB()
                    If DRProf.IsOpen Then DRProf.CloseDB()
                    'Clean up
                    If IsCopy(FileName) Then IO.File.Delete(FileName)
                End If
            Catch ex As Exception
                ' On any failure, open connections are closed and the copy is removed (if it was
                ' made and still exists) before the message is raised.
                If DR.IsOpen Then DR.CloseDB()
                If DRProf.IsOpen Then DRProf.CloseDB()
                If IsCopy(FileName) AndAlso IO.File.Exists(FileName) Then IO.File.Delete(FileName)
                RaiseEvent ImportError(ex.Message)
            End Try
        End Sub

    End Class

End Namespace
