' Reads dive logs from an Access database that holds one table per computer model ("Model",
' "Model2122", "Model2124", "Model2125"), lists each as a logbook, shows dive start times as a
' preview and turns chosen rows into Dive objects. CreatePreview must run before Import, because
' it leaves SQLstr and ComputerID set to the previewed table and Import runs that same query
' again. Preview indices in m_PreviewListSel therefore match row positions in Import. For each
' chosen row Import fills the dive fields, builds comments from optional columns and flags,
' decodes the SAMPLE depth string into a profile, stores the dive and raises ImportProgress.
Imports System.Windows
Imports Alrevo.Common
Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Import
Public Class DCDS21
    Inherits ImportBase

    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
    Public Event ImportError(ErrorMessage As String)

    ''' <summary>
    ''' Holds the query for the table picked by CreatePreview; Import runs it again so the rows come
    ''' back in the same DATE, TIME_HH, TIME_MM order.
    ''' </summary>
    Private SQLstr As String
    ''' <summary>
    ''' Is 0 for table "Model" and the numeric suffix for the other model tables; it selects the
    ''' computer name, the altitude rule and the profile interval.
    ''' </summary>
    Private ComputerID As Int32
    ''' <summary>
    ''' These four flags start off and decide which optional columns Import copies into the
    ''' comments.
    ''' </summary>
    Private m_DiverToComments As Boolean = False
    Private m_DivemasterToComments As Boolean = False
    Private m_InstructorToComments As Boolean = False
    Private m_ActivityToComments As Boolean = False

    ''' <summary>
    ''' -1 means scan every table and register each model table as a logbook.
    ''' </summary>
    Public Overrides Sub CreatePreview()
        CreatePreview(-1)
    End Sub

    ''' <summary>
    ''' With -1 every table is scanned; any other ID loads only that model's table, for example 2125
    ''' loads "Model2125" and 0 loads "Model".
    ''' </summary>
    Public Overloads Sub CreatePreview(LogbookID As Integer)
        ' Create Log Preview
        ' Open Database
        Dim importData As DBConn = New DBConn
        importData.DBType = DBConn.DBTypes.AccessDB
        importData.DBFile = m_ImportFile

        ' On failure only ImportError is raised, and the preview and logbook list are left as they
        ' were.
        If (Not importData.OpenDB()) Then
            RaiseEvent ImportError("Error opening import database!")
            Return
        End If

        If LogbookID = -1 Then
            ClearPreview(True)
            Dim TableName As String
            ' These save the table that fills the preview, because the loop overwrites SQLstr and
            ' ComputerID for each model table it meets and they must be restored afterwards.
            Dim PreviewSQL As String = SQLstr, PreviewID As Int32 = ComputerID
            For Each TableName In importData.GetTableNamesList()
                'Mares Guardian
                If TableName = "Model" Then
                    ComputerID = 0
                    m_LogbookList.Add(New ImportLogbook("Guardian", ComputerID))
                    SQLstr = String.Format("SELECT * FROM {0} ORDER BY DATE, TIME_HH, TIME_MM", TableName)
                    importData.LoadData(SQLstr, "Logbook")
                    'Mares Tutor
                ElseIf TableName = "Model2122" Then
                    ComputerID = 2122
                    m_LogbookList.Add(New ImportLogbook("Tutor", ComputerID))
                    SQLstr = String.Format("SELECT * FROM {0} ORDER BY DATE, TIME_HH, TIME_MM", TableName)
                    importData.LoadData(SQLstr, "Logbook")
                    'Mares Surveyor
                ElseIf TableName = "Model2125" Then
                    ComputerID = 2125
                    m_LogbookList.Add(New ImportLogbook("Surveyor", ComputerID))
                    SQLstr = String.Format("SELECT * FROM {0} ORDER BY DATE, TIME_HH, TIME_MM", TableName)
                    importData.LoadData(SQLstr, "Logbook")
                    'Mares Apneist
                ElseIf TableName = "Model2124" Then
                    ComputerID = 2124
                    m_LogbookList.Add(New ImportLogbook("Apneist", ComputerID))
                    SQLstr = String.Format("SELECT * FROM {0} ORDER BY DATE, TIME_HH, TIME_MM", TableName)
                    importData.LoadData(SQLstr, "Logbook")
                End If

                ' Create Preview
                If (m_PreviewList.Count = 0) Then
                    PreviewSQL = SQLstr
                    PreviewID = ComputerID
                    Dim row As DataRow
                    Dim dDate As Date
                    For Each row In importData.DBTable.Rows
                        ' The start time is DATE plus TIME_HH hours and TIME_MM minutes; a DATE at
                        ' midnight with 14 and 30 gives 14:30 on that day.
                        dDate = CDate(row("DATE"))
                        dDate = dDate.AddHours(CDbl(row("TIME_HH")))
                        dDate = dDate.AddMinutes(CDbl(row("TIME_MM")))
                        m_PreviewList.Add(dDate.ToString())
                    Next
                End If

            Next
            ' Restores the previewed table's query and ID so that Import reads the rows the user
            ' saw.
            SQLstr = PreviewSQL
            ComputerID = PreviewID
        Else
            ClearPreview(False)
            ComputerID = LogbookID
            Dim TableName As String
            ' ID 0 maps to the table name without a suffix, and every other ID is appended to
            ' "Model".
            If LogbookID = 0 Then
                TableName = "Model"
            Else
                TableName = "Model" + LogbookID.ToString()
            End If
            SQLstr = String.Format("SELECT * FROM {0} ORDER BY DATE, TIME_HH, TIME_MM", TableName)
            importData.LoadData(SQLstr, "Logbook")

            ' Create Preview
            Dim row As DataRow
            Dim dDate As Date
            For Each row In importData.DBTable.Rows
                dDate = CDate(row("DATE"))
                dDate = dDate.AddHours(CDbl(row("TIME_HH")))
                dDate = dDate.AddMinutes(CDbl(row("TIME_MM")))
                m_PreviewList.Add(dDate.ToString())
            Next
        End If

        importData.CloseDB()

    End Sub

    ''' <summary>
    ''' Builds one Dive per selected row (or per row when m_ImportAll is set) and adds it to the
    ''' dive list and/or the dive table, depending on m_AddToList and m_AddToTable.
    ''' </summary>
    Public Overrides Sub Import()
        Dim dataimport As DBConn = New DBConn
        Dim pBuilder As ProfileBuilder = New ProfileBuilder
        dataimport.DBType = DBConn.DBTypes.AccessDB
        dataimport.DBFile = m_ImportFile

        If (Not dataimport.OpenDB()) Then
            ' Unlike CreatePreview, this path reports the failure in a message box instead of
            ' raising ImportError.
            MessageBox.Show("Error opening import database!", "Importing...", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' Import runs the query last stored in SQLstr by CreatePreview and uses the ComputerID it
        ' set, so CreatePreview must run first. After a scan of all tables these hold the
        ' model table shown in the preview.
        Try
        dataimport.LoadData(SQLstr, "Logbook")
        Dim ImportTable As DataTable = dataimport.DBTable

        Dim AsNr, DiveNr As Integer, dDive As Dive, Row As DataRow
        Dim CurCount As Integer = 0, Count As Integer
        Dim ID As Integer = 0

        ' Count is the total reported in ImportProgress: every row when importing all, otherwise
        ' the number of selected preview entries.
        If (m_ImportAll) Then
            Count = ImportTable.Rows.Count
        Else
            Count = m_PreviewListSel.Count
        End If

        'Import all selected/all dives 
        For Each Row In ImportTable.Rows
            'Check id dive is selected
            If (m_PreviewListSel.Contains(ID) Or m_ImportAll) Then
                dDive = New Dive
                ' AsNr is the logbook number for the new dive, while DiveNr is the dive's
                ' one-based position in the source table.
                AsNr = GetLastDiveNumber() + 1
                dDive.Number = AsNr
                DiveNr = ID + 1

                dDive.Divedate = CDate(Row("DATE"))
                dDive.Entrytime = dDive.Divedate.AddHours(CDbl(Row("TIME_HH"))).AddMinutes(CDbl(Row("TIME_MM")))
                dDive.Depth = Format.ToNumericDbl(Row("PROF_MAX"))
                dDive.Divetime = Format.ToNumericDbl(Row("TM_DIVE_MM"))
                dDive.Watertemp = Format.ToNumericDbl(Row("TEMP_MIN"))
                dDive.Buddy = Format.ToNormalString(Row("FRIEND"))
                dDive.Computer = GetComputerName(ComputerID)
                AssignLocation(dDive, Format.ToNormalString(Row("LOCATION")))

                'Save Comments
                Dim strCom As String = ""
                ' Each enabled person field gets a localized label, a colon and the value on its
                ' own line; DIVER and MEMO are read without a column check.
                If (m_DiverToComments) Then
                    If (Not Format.IsNull(Row("DIVER"))) Then
                        strCom = strCom & lngDLL.LoadText(16419) & ": " & Row("DIVER") & vbNewLine
                    End If
                End If
                ' INSTRUCTOR and DIVEMASTER are checked first, because a model table may lack
                ' these columns.
                If (dataimport.ColumnExists("INSTRUCTOR")) Then
                    If (m_InstructorToComments) Then
                        If (Not Format.IsNull(Row("INSTRUCTOR"))) Then
                            strCom = strCom & lngDLL.LoadText(16420) & ": " & Row("INSTRUCTOR") & vbNewLine
                        End If
                    End If
                End If
                If (dataimport.ColumnExists("DIVEMASTER")) Then
                    If (m_DivemasterToComments) Then
                        If (Not Format.IsNull(Row("DIVEMASTER"))) Then
                            strCom = strCom & lngDLL.LoadText(16421) & ": " & Row("DIVEMASTER") & vbNewLine
                        End If
                    End If
                End If

                If (Not Format.IsNull(Row("MEMO"))) Then
                    strCom = strCom & Row("MEMO") & vbNewLine
                End If

                ' ACTIVITY codes 0 to 12 map to text IDs 16249 to 16261 in order, for example code
                ' 3 gives 16252; any other value gives 16262.
                If (m_ActivityToComments) Then
                    Select Case Row("ACTIVITY")
                        Case 0
                            strCom += lngDLL.LoadText(16249) + vbCrLf
                        Case 1
                            strCom += lngDLL.LoadText(16250) + vbCrLf
                        Case 2
                            strCom += lngDLL.LoadText(16251) + vbCrLf
                        Case 3
                            strCom += lngDLL.LoadText(16252) + vbCrLf
                        Case 4
                            strCom += lngDLL.LoadText(16253) + vbCrLf
                        Case 5
                            strCom += lngDLL.LoadText(16254) + vbCrLf
                        Case 6
                            strCom += lngDLL.LoadText(16255) + vbCrLf
                        Case 7
                            strCom += lngDLL.LoadText(16256) + vbCrLf
                        Case 8
                            strCom += lngDLL.LoadText(16257) + vbCrLf
                        Case 9
                            strCom += lngDLL.LoadText(16258) + vbCrLf
                        Case 10
                            strCom += lngDLL.LoadText(16259) + vbCrLf
                        Case 11
                            strCom += lngDLL.LoadText(16260) + vbCrLf
                        Case 12
                            strCom += lngDLL.LoadText(16261) + vbCrLf
                        Case Else
                            strCom += lngDLL.LoadText(16262) + vbCrLf
                    End Select
                End If
                dDive.Comments = strCom

                ' Tables other than 2124 give "0 m - 900 m" when ALTITUDINE is 0 and an empty
                ' value otherwise; for 2124 the column is never read.
                If (Not (ComputerID = 2124)) Then
                    If (Row("ALTITUDINE") = 0) Then
                        dDive.Altitude = "0 m - 900 m"
                    Else
                        dDive.Altitude = ""
                    End If
                Else
                    dDive.Altitude = ""
                End If
                ' WEATHER codes 0 to 5 map to text IDs 16243 to 16248, and other codes clear the
                ' field; without the column, Weather is not set.
                If (dataimport.ColumnExists("WEATHER")) Then
                    Select Case Row("WEATHER")
                        Case 0
                            dDive.Weather = lngDLL.LoadText(16243)
                        Case 1
                            dDive.Weather = lngDLL.LoadText(16244)
                        Case 2
                            dDive.Weather = lngDLL.LoadText(16245)
                        Case 3
                            dDive.Weather = lngDLL.LoadText(16246)
                        Case 4
                            dDive.Weather = lngDLL.LoadText(16247)
                        Case 5
                            dDive.Weather = lngDLL.LoadText(16248)
                        Case Else
                            dDive.Weather = ""
                    End Select
                End If

                'Parse Sample
                Dim Sample As String = Format.ToNormalString(Row("SAMPLE"))
                If (Sample <> "") Then
                    pBuilder.Clear()

                    'Set At Interval
                    Select Case ComputerID
                        Case 2124
                            pBuilder.Interval = 2 * 60
                        Case 2125
                            pBuilder.Interval = 20
                        Case Else
                            pBuilder.Interval = 60
                    End Select

                    Dim strParts As String()
                    ' The array has one extra slot because the loop starts at 1; CInt rounds to
                    ' the nearest integer with ties to even, so 14 characters give 2 records and
                    ' 21 give 4, the last of those only 3 characters long.
                    ReDim strParts(CInt(Len(Sample) / 6))

                    Dim i, y As Integer, fDepth As Single
                    y = 1
                    For i = 1 To CInt(Len(Sample) / 6)

                        strParts(i) = Mid(Sample, y, 6)
                        fDepth = CSng(Left(strParts(i), 3))

                        pBuilder.Append1(fDepth)
                        ' y moves to the next record's start, 7 after the first record and 13
                        ' after the second.
                        y = ((i * 6) + 1)
                    Next
                    pBuilder.Append1()

                    dDive.ProfileInt = pBuilder.Interval
                    dDive.Profile = pBuilder(1)
                End If

                'Add to Logbook list/table
                If (m_AddToList) Then m_DiveList.Add(dDive)

                If m_AddToTable Then
                    ' In update mode each dive takes the next ID from UpdateIDs in order and
                    ' removes it; once the list is empty, dives are added as new entries.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        ' AsNr is replaced by the number that AddDiveToTable returns, so the
                        ' progress event reports the table's number; without m_AddToTable the
                        ' earlier value is kept.
                        AsNr = ImportBase.AddDiveToTable(dDive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        AsNr = ImportBase.AddDiveToTable(dDive, m_DiveTable)
                    End If
                End If

                CurCount = CurCount + 1
                RaiseEvent ImportProgress(DiveNr, AsNr, CurCount, Count)
            End If

            ' ID advances for every row, selected or not, so that it stays equal to the row's
            ' preview index.
            ID = ID + 1
        Next

        Finally
            ' The database is closed even when reading a row throws.
            dataimport.CloseDB()
        End Try

    End Sub

    ''' <summary>
    ''' Maps the four model IDs used here to display names and returns an empty string for any other
    ''' ID.
    ''' </summary>
    Private Function GetComputerName(ComputerID As Int32) As String
        Select Case ComputerID
            Case 0
                Return "Mares Guardian"
            Case 2122
                Return "Mares Tutor"
            Case 2125
                Return "Mares Surveyor"
            Case 2124
                Return "Mares Apneist"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Set this before Import; when true, Import appends the localized ACTIVITY text to the
    ''' comments.
    ''' </summary>
    Public Property ActivityToComments() As Boolean
        Set(ByVal Value As Boolean)
            m_ActivityToComments = Value
        End Set
        Get
            Return m_ActivityToComments
        End Get
    End Property

    ''' <summary>
    ''' When true, Import adds a labelled INSTRUCTOR line, but only for tables that have the column.
    ''' </summary>
    Public Property InstructorToComments() As Boolean
        Set(ByVal Value As Boolean)
            m_InstructorToComments = Value
        End Set
        Get
            Return m_InstructorToComments
        End Get
    End Property

    ''' <summary>
    ''' When true, Import adds a labelled DIVEMASTER line, but only for tables that have the column.
    ''' </summary>
    Public Property DivemasterToComments() As Boolean
        Set(ByVal Value As Boolean)
            m_DivemasterToComments = Value
        End Set
        Get
            Return m_DivemasterToComments
        End Get
    End Property

    ''' <summary>
    ''' When true, Import adds a labelled DIVER line whenever the value is not null.
    ''' </summary>
    Public Property DiverToComments() As Boolean
        Set(ByVal Value As Boolean)
            m_DiverToComments = Value
        End Set
        Get
            Return m_DiverToComments
        End Get
    End Property
End Class
End Namespace
