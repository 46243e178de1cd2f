' Reads dive logs from an Access database made by a dive-log program and turns its rows into Dive
' objects. CreatePreview must run first: it opens the file, accepts only version "1.1", fills the
' logbook list, stores the dive query in SQLstr and fills the preview list with dive dates. Import
' then reruns that same query, so each row's position matches its preview index. It copies the
' selected rows into Dive objects, decodes the sample string into a profile, and adds each dive to
' the list, the table or both. GetComputerName also sets BlockLength, which the profile decoding
' depends on.
Imports System.Windows
Imports Alrevo.Basis
Imports Alrevo.Logbook
Imports Alrevo.Resources

Namespace Alrevo.Import

    Public Class DCDS2000
        Inherits ImportBase

        ''' <summary>
        ''' Reports the 1-based row position, the dive ID assigned, how many dives are imported so
        ''' far and the total to import.
        ''' </summary>
        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        Public Event ImportError(ErrorMessage As String)
        ''' <summary>
        ''' Built by CreatePreview and reused by Import, so Import sees the same rows in the same
        ''' order as the preview.
        ''' </summary>
        Private SQLstr As String
        ''' <summary>
        ''' Number of characters per sample block in the SAMPLE column; GetComputerName sets it from
        ''' the dive computer model.
        ''' </summary>
        Private BlockLength As Integer
        ''' <summary>
        ''' First VERSION value read by CreatePreview; only "1.1" lets the preview go ahead.
        ''' </summary>
        Private DBVersion As String
        ''' <summary>
        ''' The four flags below each make Import add one optional field to the dive comments.
        ''' </summary>
        Private m_DiverToComments As Boolean = False
        Private m_DivemasterToComments As Boolean = False
        Private m_InstructorToComments As Boolean = False
        Private m_ActivityToComments As Boolean = False

        Enum eProgramVersion
            DCDS2000
            Iris
            Drak
        End Enum

#Region "Properties"
        Public Property DiverToComments() As Boolean
            Get
                Return m_DiverToComments
            End Get
            Set(value As Boolean)
                m_DiverToComments = value
            End Set
        End Property

        Public Property DivemasterToComments() As Boolean
            Get
                Return m_DivemasterToComments
            End Get
            Set(value As Boolean)
                m_DivemasterToComments = value
            End Set
        End Property

        Public Property InstructorToComments() As Boolean
            Get
                Return m_InstructorToComments
            End Get
            Set(value As Boolean)
                m_InstructorToComments = value
            End Set
        End Property

        Public Property ActivityToComments() As Boolean
            Get
                Return m_ActivityToComments
            End Get
            Set(value As Boolean)
                m_ActivityToComments = value
            End Set
        End Property

        ''' <summary>
        ''' "1.1" maps to DCDS2000 and "2.1" or "2.2" to Iris. Any other value maps to Drak,
        ''' including Nothing before CreatePreview has read a version.
        ''' </summary>
        Public ReadOnly Property ProgramVersion() As eProgramVersion
            Get
                Dim Result As eProgramVersion

                Select Case DBVersion
                    Case "1.1"
                        Result = eProgramVersion.DCDS2000
                    Case "2.1", "2.2"
                        Result = eProgramVersion.Iris
                    Case Else
                        Result = eProgramVersion.Drak
                End Select
                Return Result
            End Get
        End Property
#End Region

#Region "Methods"
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' -1 is the sentinel for "all logbooks", matching the first entry added to the logbook
        ''' list.
        ''' </summary>
        Public Overrides Sub CreatePreview()
            CreatePreview(-1)
        End Sub

        ''' <summary>
        ''' Clears the previous preview first so repeated calls do not pile up entries. If opening
        ''' fails or the version is wrong, it raises ImportError and returns with the cleared
        ''' preview.
        ''' </summary>
        Public Overloads Sub CreatePreview(LogbookID As Integer)
            Dim DBLocal As New DBConn
            Dim RowLocal As DataRow
            Dim LogbookName As String

            ClearPreview()
            DBLocal.DBType = DBConn.DBTypes.AccessDB
            DBLocal.DBFile = m_ImportFile
            If DBLocal.OpenDB() = False Then
                RaiseEvent ImportError("Error opening import database!")
                Exit Sub
            Else
                ' The version is compared as text, so a file reporting "2.1" is rejected with that
                ' version appended to the message, and the database is closed.
                DBVersion = DBLocal.SQLScalar("SELECT First(VERSION) AS Ver FROM VERSION", -1).ToString
                If DBVersion <> "1.1" Then
                    RaiseEvent ImportError(lngDLL.LoadText(16431) & vbNewLine & vbNewLine & lngDLL.LoadText(16432) & DBVersion)
                    DBLocal.CloseDB()
                    Exit Sub
                End If

                DBLocal.LoadData("SELECT * FROM FILE", "Logbook")
                m_LogbookList.Add(New ImportLogbook("All Logbooks", -1))
                For Each RowLocal In DBLocal.DBTable.Rows
                    ' The display name is the file name plus the computer name in brackets, e.g.
                    ' "Trip (Mares Surveyor)" for DIVE_MODEL 4. Calling GetComputerName here also
                    ' updates BlockLength.
                    LogbookName = ToNormalString(RowLocal("FILENAME")) & " (" & GetComputerName(ToNumericInt(RowLocal("DIVE_MODEL"))) & ")"
                    m_LogbookList.Add(New ImportLogbook(LogbookName, ToNumericInt(RowLocal("FILE_ID"))))
                Next
                ' Both queries sort by DATETIME; that order fixes the preview indices Import later
                ' matches against.
                If LogbookID = -1 Then
                    SQLstr = "SELECT DIVE.*, FILE.DIVE_MODEL FROM FILE INNER JOIN DIVE ON FILE.FILE_ID = DIVE.FILE_ID ORDER BY DATETIME"
                Else
                    SQLstr = String.Format("SELECT DIVE.*, FILE.DIVE_MODEL FROM FILE INNER JOIN DIVE ON FILE.FILE_ID = DIVE.FILE_ID WHERE DIVE.FILE_ID={0} ORDER BY DATETIME", LogbookID)
                End If
                DBLocal.LoadData(SQLstr, "Logbook")
                For Each RowLocal In DBLocal.DBTable.Rows
                    ' One entry per dive, in query order; its list index is what m_PreviewListSel
                    ' holds.
                    m_PreviewList.Add(CDate(RowLocal("DATETIME")).ToString)
                Next
                DBLocal.CloseDB()
            End If
        End Sub

        ''' <summary>
        ''' Unlike CreatePreview, a failed open shows a message box here instead of raising
        ''' ImportError. AsNrLoc counts every row, while CountLoc counts only the imported ones.
        ''' </summary>
        Public Overrides Sub [Import]()
            Dim DBLocal As New DBConn
            Dim dtDives As DataTable
            Dim RowLocal As DataRow
            Dim CountLoc As Integer
            Dim DiveNrLoc As Integer
            Dim AsNrLoc As Integer
            Dim Dive As Dive
            Dim Testp As New ProfileBuilder
            Dim Size As Integer
            Dim CountFrom As Integer
            Dim CountTo As Integer
            Dim ProfileString As String
            Dim Values() As String
            Dim Intervall As Single
            Dim Comments As String
            Dim DiveID As Integer

            DBLocal.DBType = DBConn.DBTypes.AccessDB
            DBLocal.DBFile = m_ImportFile
            If DBLocal.OpenDB() = False Then
                MessageBox.Show("Error opening import database!", "Importing...", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If
            DBLocal.LoadData(SQLstr, "Logbook")
            dtDives = DBLocal.DBTable

            AsNrLoc = 0
            CountLoc = 0
            ' Total used in progress events: every row, or only the number of selected preview
            ' entries.
            If m_ImportAll = True Then
                Size = dtDives.Rows.Count
            Else
                Size = m_PreviewListSel.Count
            End If
            For Each RowLocal In dtDives.Rows
                ' The row's zero-based position is checked against the selected preview indices.
                ' Or evaluates both sides.
                If m_PreviewListSel.Contains(AsNrLoc) Or m_ImportAll = True Then
                    Dive = New Dive

                    ' Get the stuff for the diveinfos
                    DiveID = GetLastDiveNumber() + 1
                    ' The number is one above the last stored dive. If the dive is added to the
                    ' table, DiveID is replaced below by what AddDiveToTable returns.
                    Dive.Number = DiveID
                    DiveNrLoc = AsNrLoc + 1
                    Dive.Divedate = CDate(ToDateString(RowLocal("DATETIME")))
                    Dive.Entrytime = ToEntrytime(RowLocal("DATETIME"))
                    Dive.Divetime = CDbl(RowLocal("DIVE_TIME"))
                    ' Rounded to one decimal, e.g. 23.46 becomes 23.5.
                    Dive.Depth = Math.Round(RowLocal("MAX_DEPTH"), 1)
                    Dive.Watertemp = ToNothingOrDouble(RowLocal("MIN_TEMP"))
                    Dive.Buddy = ToNormalString(RowLocal("FRIEND"))
                    ' This sets BlockLength for this row before its SAMPLE string is decoded; an
                    ' unknown model keeps the previous value.
                    Dive.Computer = GetComputerName(RowLocal("DIVE_MODEL"))

                    ' Get the stuff for the gear infos
                    If ToNumericDbl(RowLocal("TANK_VOLUME")) <> 0 Then
                        ' The value is divided by ten and rounded with banker's rounding: 120
                        ' gives 12, 125 gives 12 and 135 gives 14.
                        Dive.Tanksize = Math.Round(RowLocal("TANK_VOLUME") / 10)
                    End If
                    If ToNumericDbl(RowLocal("START_TANK_PRESSURE")) <> 0 Then
                        Dive.PresS = CDbl(RowLocal("START_TANK_PRESSURE"))
                    End If
                    If ToNumericDbl(RowLocal("STOP_TANK_PRESSURE")) <> 0 Then
                        Dive.PresE = CDbl(RowLocal("STOP_TANK_PRESSURE"))
                    End If
                    ' Val reads only the leading numeric part, so text after the number is
                    ' ignored.
                    If Not IsNull(RowLocal("AIR_TEMPERATURE")) Then
                        Dive.Airtemp = Val(RowLocal("AIR_TEMPERATURE"))
                    End If
                    If Not IsNull(RowLocal("WEIGHT")) Then
                        Dive.Weight = Val(RowLocal("WEIGHT"))
                    End If
                    AssignLocation(Dive, ToNormalString(RowLocal("LOCATION")))
                    ' Codes 0 to 2 map to localized suit names; -1 and any other code leave the
                    ' suit blank.
                    Select Case RowLocal("WETSUIT")
                        Case -1
                            Dive.Divesuit = ""
                        Case 0
                            Dive.Divesuit = lngDLL.LoadText(16443)
                        Case 1
                            Dive.Divesuit = lngDLL.LoadText(16444)
                        Case 2
                            Dive.Divesuit = lngDLL.LoadText(16445)
                        Case Else
                            Dive.Divesuit = ""
                    End Select

                    ' Get the stuff for the comments
                    Comments = ""
                    ' Comment lines build up in a fixed order: diver, instructor, divemaster,
                    ' memo, then activity. Each ends with a newline. The memo is added whenever
                    ' present, regardless of the flags.
                    If m_DiverToComments = True And IsNull(RowLocal("DIVER")) = False Then
                        Comments = Comments & lngDLL.LoadText(16419) & ": " & RowLocal("DIVER") & vbNewLine
                    End If
                    If m_InstructorToComments = True And IsNull(RowLocal("INSTRUCTOR")) = False Then
                        Comments = Comments & lngDLL.LoadText(16420) & ": " & RowLocal("INSTRUCTOR") & vbNewLine
                    End If
                    If m_DivemasterToComments = True And IsNull(RowLocal("DIVEMASTER")) = False Then
                        Comments = Comments & lngDLL.LoadText(16421) & ": " & RowLocal("DIVEMASTER") & vbNewLine
                    End If
                    If Not IsNull(RowLocal("MEMO")) Then
                        Comments = Comments & RowLocal("MEMO") & vbNewLine
                    End If
                    If m_ActivityToComments = True Then
                        ' Codes 0 to 12 each have their own text; any other value adds one shared
                        ' fallback text.
                        Select Case RowLocal("ACTIVITY")
                            Case 0
                                Comments = Comments & lngDLL.LoadText(16452) & vbNewLine
                            Case 1
                                Comments = Comments & lngDLL.LoadText(16453) & vbNewLine
                            Case 2
                                Comments = Comments & lngDLL.LoadText(16454) & vbNewLine
                            Case 3
                                Comments = Comments & lngDLL.LoadText(16455) & vbNewLine
                            Case 4
                                Comments = Comments & lngDLL.LoadText(16456) & vbNewLine
                            Case 5
                                Comments = Comments & lngDLL.LoadText(16457) & vbNewLine
                            Case 6
                                Comments = Comments & lngDLL.LoadText(16458) & vbNewLine
                            Case 7
                                Comments = Comments & lngDLL.LoadText(16459) & vbNewLine
                            Case 8
                                Comments = Comments & lngDLL.LoadText(16460) & vbNewLine
                            Case 9
                                Comments = Comments & lngDLL.LoadText(16461) & vbNewLine
                            Case 10
                                Comments = Comments & lngDLL.LoadText(16462) & vbNewLine
                            Case 11
                                Comments = Comments & lngDLL.LoadText(16463) & vbNewLine
                            Case 12
                                Comments = Comments & lngDLL.LoadText(16464) & vbNewLine
                            Case Else
                                Comments = Comments & lngDLL.LoadText(16465) & vbNewLine
                        End Select
                    End If
                    Dive.Comments = Comments
                    ' Weather codes 0 to 5 map to localized text; others leave it blank.
                    Select Case RowLocal("WEATHER")
                        Case 0
                            Dive.Weather = lngDLL.LoadText(16446)
                        Case 1
                            Dive.Weather = lngDLL.LoadText(16447)
                        Case 2
                            Dive.Weather = lngDLL.LoadText(16448)
                        Case 3
                            Dive.Weather = lngDLL.LoadText(16449)
                        Case 4
                            Dive.Weather = lngDLL.LoadText(16450)
                        Case 5
                            Dive.Weather = lngDLL.LoadText(16451)
                        Case Else
                            Dive.Weather = ""
                    End Select

                    ' Create Profile
                    ProfileString = ToNormalString(RowLocal("SAMPLE"))
                    ' Testp is reused across dives and cleared only when this dive has samples;
                    ' the interval is set to 20 before any sample is added.
                    If ProfileString <> "" Then
                        Testp.Clear()
                        Testp.Interval = 20
                        ' The block count is the string length divided by BlockLength, rounded by
                        ' CInt. For example, 45 characters at length 9 give 5 blocks, and 49
                        ' characters also give 5. Values gets BlockCount+1 slots and slot 0 stays
                        ' unused.
                        Dim BlockCount As Integer = CInt(Len(ProfileString) / BlockLength)
                        ReDim Values(BlockCount)
                        CountFrom = 1
                        For CountTo = 1 To BlockCount
                            ' Mid is 1-based, so block n starts at (n-1)*BlockLength+1; block 2
                            ' with length 9 starts at character 10.
                            Values(CountTo) = Mid(ProfileString, CountFrom, BlockLength)
                            ' The first five characters are read as a number divided by 100, e.g.
                            ' "02350" gives 23.5.
                            Intervall = CSng(Left(Values(CountTo), 5)) / 100
                            Testp.Append1(Intervall)
                            CountFrom = CountTo * BlockLength + 1
                        Next
                        Testp.Append1()
                        ' The interval and profile are read from the builder only after all
                        ' samples and the final Append1 call.
                        Dive.ProfileInt = Testp.Interval
                        Dive.Profile = Testp(1)
                    End If

                    ' The list and table flags are independent, so a dive can go to both, either
                    ' or neither.
                    If m_AddToList Then
                        m_DiveList.Add(Dive)
                    End If
                    If m_AddToTable Then
                        ' When updating, pending IDs are used up in order: the nth imported dive
                        ' overwrites the nth ID, and once they run out, dives are added as new
                        ' rows.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            DiveID = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            DiveID = AddDiveToTable(Dive, m_DiveTable)
                        End If
                    End If
                    CountLoc += 1
                    RaiseEvent ImportProgress(DiveNrLoc, DiveID, CountLoc, Size)
                End If
                ' Incremented for every row, selected or not, so it stays equal to the preview
                ' index.
                AsNrLoc += 1
            Next
            DBLocal.CloseDB()
        End Sub

        ''' <summary>
        ''' Codes 2, 4 and 8 give a name and set BlockLength to 9, 9 and 11. Any other code returns
        ''' "" and leaves BlockLength unchanged, so profile decoding depends on the model last
        ''' looked up.
        ''' </summary>
        Private Function GetComputerName(ComputerID As Integer) As String
            Select Case ComputerID
                Case 2
                    GetComputerName = "Surveyor Nitrox"
                    BlockLength = 9
                Case 4
                    GetComputerName = "Mares Surveyor"
                    BlockLength = 9
                Case 8
                    GetComputerName = "Mares Tutor"
                    BlockLength = 11
                Case Else
                    GetComputerName = ""
            End Select
        End Function
#End Region

    End Class

End Namespace
