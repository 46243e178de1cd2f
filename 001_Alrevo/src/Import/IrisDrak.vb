' Imports dives from an Access logbook database into the application's dive list or dive table.
' CreatePreview opens the file and reads the VERSION table. It rejects databases whose major
' version is below 2, lists each FILE row as a logbook and fills the preview with dive timestamps.
' It also stores the dive query in SQLstr, which Import reruns, so CreatePreview must run first.
' Import walks the same date-ordered rows, builds a Dive from each selected row, cuts the SAMPLE
' text into fixed-length blocks for the profile and raises ImportProgress per dive.
' GetComputerName maps a model code to a name and also sets BlockLength, which the sample decoding
' depends on.
Imports System.Data.OleDb
Imports Alrevo.Converter.Format
Imports Alrevo.Converter.RTF
Imports Alrevo.Logbook
Imports System.Windows.Forms
Namespace Alrevo.Import
    ''' <summary>
    ''' Settings inherited from ImportBase, such as m_ImportFile, m_ImportAll, m_PreviewListSel,
    ''' m_AddToList and m_AddToTable, steer both passes; the three ToComments flags only change how
    ''' Import builds the comment text.
    ''' </summary>
    Public Class IrisDrak
        Inherits ImportBase

#Region " Members "
        ''' <summary>
        ''' ImportNr is the 1-based row position in the query result, AsNr the dive number or
        ''' AddDiveToTable result, CurCount the dives imported so far and Count the number expected.
        ''' </summary>
        Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
        Public Event ImportError(ByVal ErrorMessage As String)
        ''' <summary>
        ''' Query text set by CreatePreview once the version check passes and reused unchanged by
        ''' Import.
        ''' </summary>
        Private SQLstr As String
        ''' <summary>
        ''' Characters per sample block, set by GetComputerName for the current row's model; Import
        ''' reads it right after calling GetComputerName for the same row.
        ''' </summary>
        Private BlockLength As Integer
        ''' <summary>
        ''' Version text read from the VERSION table; it selects between model names in
        ''' GetComputerName and decides whether tank fields are read.
        ''' </summary>
        Private DBVersion As String

        Public Property DiverToComments As Boolean = False
        Public Property InstructorToComments As Boolean = False
        Public Property ActivityToComments As Boolean = False

        Public Enum eProgramVersion
            DCDS2000
            Iris
            Drak
        End Enum

        ''' <summary>
        ''' "1.1" gives DCDS2000, "2.1" or "2.2" give Iris, and any other text, including an unset
        ''' value, gives Drak.
        ''' </summary>
        Public ReadOnly Property ProgramVersion As eProgramVersion
            Get
                Select Case DBVersion
                    Case "1.1"
                        Return eProgramVersion.DCDS2000
                    Case "2.1", "2.2"
                        Return eProgramVersion.Iris
                    Case Else
                        Return eProgramVersion.Drak
                End Select
            End Get
        End Property

#End Region

#Region " Liste auslesen "
        ''' <summary>
        ''' -1 selects dives from every logbook.
        ''' </summary>
        Public Overrides Sub CreatePreview()
            CreatePreview(-1)
        End Sub


        '	Beschreibung:		Liest die Logbuecher und Tauchgaenge aus der Datenbank, sortiert
        '							die Tauchgaenge nach dem Datum und speichert sie in die
        '							Vorschauliste.
        '	Uebergabewerte:	LogbookID As Integer
        '	Rueckgabewert:	-
        Public Overloads Sub CreatePreview(ByVal LogbookID As Integer)
            Dim db As New DBConn()
            Dim dr As DataRow
            Dim tstr As String

            ' Preview indices must match the row positions of the query Import reruns, so earlier
            ' entries are removed first.
            Me.ClearPreview()

            db.DBType = DBConn.DBTypes.AccessDB
            db.DBFile = m_ImportFile
            If Not db.OpenDB Then
                RaiseEvent ImportError("Error opening import database!")
            Else
                ' The text must parse as a System.Version with major and minor parts, e.g. "2.2".
                DBVersion = db.SQLScalar("SELECT First(VERSION) AS Ver FROM VERSION", -1).ToString
                Dim ver As New System.Version(DBVersion)

                ' Only databases with major version 2 or higher are read; "1.1" is rejected here,
                ' with the version shown in the message.
                If ver.Major < 2 Then
                    db.CloseDB()
                    RaiseEvent ImportError(Common.lngDLL.LoadText(15832) & vbNewLine & vbNewLine & Common.lngDLL.LoadText(15833) & DBVersion)
                Else
                    'Logbuecher laden:
                    db.LoadData("SELECT * FROM FILE", "Logbook")
                    ' The pseudo-entry with ID -1 comes first, so choosing it maps to the
                    ' all-logbooks query below.
                    m_LogbookList.Add(New ImportLogbook("All Logbooks", -1))
                    For Each dr In db.DBTable.Rows
                        ' The label is the file name plus the model name in parentheses; the call
                        ' also sets BlockLength, which Import later sets again per dive.
                        tstr = ToNormalString(dr("FILENAME")) & " (" & GetComputerName(ToNumericInt(dr("DIVE_MODEL"))) & ")"
                        m_LogbookList.Add(New ImportLogbook(tstr, ToNumericInt(dr("FILE_ID"))))
                    Next

                    'Tauchgaenge laden:
                    If LogbookID = -1 Then
                        ' Ordering by DATETIME makes row positions match the preview indices that
                        ' Import relies on.
                        SQLstr = "SELECT DIVE.*, FILE.DIVE_MODEL FROM FILE INNER JOIN " &
                                        "DIVE ON FILE.FILE_ID = DIVE.FILE_ID ORDER BY DATETIME"
                    Else
                        SQLstr = String.Format("SELECT DIVE.*, FILE.DIVE_MODEL FROM FILE INNER JOIN DIVE ON FILE.FILE_ID = DIVE.FILE_ID WHERE DIVE.FILE_ID={0} ORDER BY DATETIME", LogbookID)
                    End If
                    ' The same query text stays in SQLstr, so Import reads the rows in this same
                    ' order.
                    db.LoadData(SQLstr, "Logbook")

                    For Each dr In db.DBTable.Rows
                        ' Each preview entry is the dive's timestamp text; its index equals the
                        ' row position.
                        m_PreviewList.Add(CDate(dr("DATETIME")).ToString)
                    Next
                    db.CloseDB()
                End If
            End If
        End Sub
#End Region


#Region " Import "
        ''' <summary>
        ''' Opens the database again, reruns SQLstr and converts the chosen rows; if the open fails,
        ''' it shows a message box and imports nothing.
        ''' </summary>
        Public Overrides Sub Import()
            'Variablendeklaration:
            Dim p As Integer, az As Integer, i As Integer
            Dim tank As Integer
            Dim oStr As String

            Dim DB As New DBConn
            Dim DiveTable As DataTable
            Dim DataRow As DataRow
            Dim Y As Integer, X As Integer
            Dim blockval() As String, oDive As Dive
            Dim code As String, pressure As Single, divemodus As Integer
            Dim Rtb As New RichTextBox
            Dim Prof As New ProfileBuilder

            DB.DBType = DBConn.DBTypes.AccessDB
            DB.DBFile = m_ImportFile

            If Not DB.OpenDB Then
                System.Windows.MessageBox.Show("Error opening import database!", "Importing...", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
                Return
            End If
            ' Relies on SQLstr from the last CreatePreview call.
            DB.LoadData(SQLstr, "Logbook")

            DiveTable = DB.DBTable
            Y = 0
            i = 0
            ' az is the progress total: every row when importing all, otherwise the number of
            ' selected preview indices.
            If m_ImportAll Then
                az = DiveTable.Rows.Count
            Else
                az = m_PreviewListSel.Count
            End If

            For Each DataRow In DiveTable.Rows
                ' Y is the row's 0-based position, matched against the selected preview indices.
                If (m_PreviewListSel.Contains(Y)) Or m_ImportAll Then
                    oDive = New Dive()

                    'Variablen zuweisen:
                    p = GetLastDiveNumber() + 1
                    ' The number is one past what GetLastDiveNumber returns at this point.
                    oDive.Number = p
                    ' 1-based row position, reported as ImportNr in ImportProgress.
                    X = Y + 1
                    oDive.Divedate = ToDateWithoutTime(CDate(DataRow("DATETIME")))
                    oDive.Entrytime = ToEntrytime(DataRow("DATETIME"))
                    oDive.Divetime = CType(DataRow("DIVE_TIME"), Double)
                    oDive.Depth = Math.Round(DataRow("MAX_DEPTH"), 1)
                    oDive.Watertemp = ToNothingOrDouble(DataRow("MIN_TEMP"))
                    oDive.Deco = ToBoolean(DataRow("DECO_FLAG"))
                    oDive.Buddy = ToNormalString(DataRow("FRIEND"))

                    ' Besides the name, this sets BlockLength from DIVE_MODEL and DIVE_MODE, which
                    ' the SAMPLE decoding below needs.
                    oDive.Computer = GetComputerName(CType(DataRow("DIVE_MODEL"), Integer), CType(DataRow("DIVE_MODE"), Integer))
                    oDive.Divemaster = ToNormalString(DataRow("DIVEMASTER"))
                    oDive.CNS = CStr(ToNumericInt(DataRow("MAX_CNS")))

                    'Aufbereitung des Profiles:
                    divemodus = CInt(DataRow("DIVE_MODEL"))
                    pressure = ToNumericSng(DataRow("PPO2"))
                    ' Values above 3 are taken as tenths, e.g. 14 becomes 1.4, while 1.4 is kept
                    ' as is.
                    If pressure > 3 Then
                        oDive.MaxPPO2 = CDbl(pressure / 10)
                    Else
                        oDive.MaxPPO2 = CDbl(pressure)
                    End If
                    ' WATER_MODE 0 maps to Water 1, any other value to 2.
                    If DataRow("WATER_MODE") = 0 Then
                        oDive.Water = 1
                    Else
                        oDive.Water = 2
                    End If

                    Dim GasSet As Boolean = False
                    ' Rows from version "2.1" skip the tank fields. Zero values leave the Dive
                    ' defaults, and a nonzero start pressure sets GasSet so the profile gets a
                    ' pressure series.
                    If Not DBVersion = "2.1" Then
                        ' TANK_VOLUME is stored in tenths and rounded to whole units, e.g. 120
                        ' gives 12.
                        If ToNumericDbl(DataRow("TANK_VOLUME")) <> 0 Then oDive.Tanksize = Math.Round(DataRow("TANK_VOLUME") / 10)
                        If ToNumericDbl(DataRow("START_TANK_PRESSURE")) <> 0 Then
                            oDive.PresS = CDbl(DataRow("START_TANK_PRESSURE"))
                            GasSet = True
                        End If
                        If ToNumericDbl(DataRow("STOP_TANK_PRESSURE")) <> 0 Then oDive.PresE = CDbl(DataRow("STOP_TANK_PRESSURE"))
                    End If
                    If ToNumericInt(DataRow("MIX_NITROX")) <> 0 Then oDive.O2 = ToNumericDbl(DataRow("MIX_NITROX"))

                    ' A null air temperature or weight leaves the field unset; Val turns other
                    ' values into numbers.
                    If Not IsNull(DataRow("AIR_TEMPERATURE")) Then oDive.Airtemp = Val(DataRow("AIR_TEMPERATURE"))
                    If Not IsNull(DataRow("WEIGHT")) Then oDive.Weight = Val(DataRow("WEIGHT"))

                    AssignLocation(oDive, ToNormalString(DataRow("LOCATION")))

                    ' WETSUIT codes 0 to 2 pick localized texts; -1 and any other code leave the
                    ' suit empty.
                    Select Case DataRow("WETSUIT")
                        Case -1
                            oDive.Divesuit = ""
                        Case 0
                            oDive.Divesuit = Common.lngDLL.LoadText(15844)
                        Case 1
                            oDive.Divesuit = Common.lngDLL.LoadText(15845)
                        Case 2
                            oDive.Divesuit = Common.lngDLL.LoadText(15846)
                        Case Else
                            oDive.Divesuit = ""
                    End Select

                    ' Only altitude flag 0 sets a range; any other flag leaves the field empty.
                    If DataRow("ALTITUDE_FLAG") = 0 Then
                        oDive.Altitude = "0 m - 900 m"
                    Else
                        oDive.Altitude = ""
                    End If

                    oStr = ""

                    ' The RichTextBox is reused for every dive, so both representations are reset
                    ' before the memo is loaded.
                    Rtb.Text = ""
                    Rtb.Rtf = ""

                    ' Diver and instructor lines are added only when their flag is on and the
                    ' field is not null.
                    If DiverToComments And Not IsNull(DataRow("DIVER")) Then
                        oStr &= Common.lngDLL.LoadText(15819) & ": " & DataRow("DIVER") & vbNewLine
                    End If
                    If InstructorToComments And Not IsNull(DataRow("INSTRUCTOR")) Then
                        oStr &= Common.lngDLL.LoadText(15820) & ": " & DataRow("INSTRUCTOR") & vbNewLine
                    End If
                    ' The memo may hold RTF or plain text; IsRTF decides which property receives
                    ' it.
                    If Not IsNull(DataRow("MEMO")) Then
                        If IsRTF(CType(DataRow("MEMO"), String)) Then
                            Rtb.Rtf = CType(DataRow("MEMO"), String)
                        Else
                            Rtb.Text = CType(DataRow("MEMO"), String)
                        End If
                    End If
                    ' ACTIVITY codes 0 to 12 each add their own localized line; any other code
                    ' adds a fallback line.
                    If ActivityToComments Then
                        Select Case DataRow("ACTIVITY")
                            Case 0
                                oStr = oStr & Common.lngDLL.LoadText(15853) & vbCrLf
                            Case 1
                                oStr = oStr & Common.lngDLL.LoadText(15854) & vbCrLf
                            Case 2
                                oStr = oStr & Common.lngDLL.LoadText(15855) & vbCrLf
                            Case 3
                                oStr = oStr & Common.lngDLL.LoadText(15856) & vbCrLf
                            Case 4
                                oStr = oStr & Common.lngDLL.LoadText(15857) & vbCrLf
                            Case 5
                                oStr = oStr & Common.lngDLL.LoadText(15858) & vbCrLf
                            Case 6
                                oStr = oStr & Common.lngDLL.LoadText(15859) & vbCrLf
                            Case 7
                                oStr = oStr & Common.lngDLL.LoadText(15860) & vbCrLf
                            Case 8
                                oStr = oStr & Common.lngDLL.LoadText(15861) & vbCrLf
                            Case 9
                                oStr = oStr & Common.lngDLL.LoadText(15862) & vbCrLf
                            Case 10
                                oStr = oStr & Common.lngDLL.LoadText(15863) & vbCrLf
                            Case 11
                                oStr = oStr & Common.lngDLL.LoadText(15864) & vbCrLf
                            Case 12
                                oStr = oStr & Common.lngDLL.LoadText(15865) & vbCrLf
                            Case Else
                                oStr = oStr & Common.lngDLL.LoadText(15866) & vbCrLf
                        End Select
                    End If
                    ' Extra lines go after two blank lines following the memo.
                    If oStr <> "" Then
                        Rtb.Text &= vbNewLine & vbNewLine & oStr
                    End If
                    ' Comments are stored as RTF, even when the memo was plain text.
                    oDive.Comments = Rtb.Rtf

                    ' WEATHER codes 0 to 5 map to localized texts; other codes leave the field
                    ' empty.
                    Select Case DataRow("WEATHER")
                        Case 0
                            oDive.Weather = Common.lngDLL.LoadText(15847)
                        Case 1
                            oDive.Weather = Common.lngDLL.LoadText(15848)
                        Case 2
                            oDive.Weather = Common.lngDLL.LoadText(15849)
                        Case 3
                            oDive.Weather = Common.lngDLL.LoadText(15850)
                        Case 4
                            oDive.Weather = Common.lngDLL.LoadText(15851)
                        Case 5
                            oDive.Weather = Common.lngDLL.LoadText(15852)
                        Case Else
                            oDive.Weather = ""
                    End Select

                    'Datenblock einlesen:
                    code = ToNormalString(DataRow("SAMPLE"))
                    ' Rows without sample data get no profile, and Divetime stays as read from
                    ' DIVE_TIME.
                    If code <> "" Then
                        Prof.Clear()

                        'Sample splitten und Profildaten zuweisen:
                        If (divemodus = 32 Or divemodus = 128) And DataRow("DIVE_MODE") = 2 Then
                            ' For models 32 or 128 in DIVE_MODE 2, asterisks are stripped before
                            ' the blocks are cut, and the interval is 4 instead of 20.
                            code = Replace(code, "*", "")
                            Prof.Interval = 4
                        Else
                            Prof.Interval = 20
                        End If
                        ' Number of blocks, e.g. 48 characters with BlockLength 16 give 3;
                        ' blockval is used from index 1, so index 0 stays empty.
                        Dim globalCount As Integer = CInt(Len(code) / BlockLength)
                        ReDim blockval(globalCount)
                        tank = 1

                        Dim Tiefe As Single
                        Dim store As String
                        Dim starttemp As Single
                        Dim tempSetIndex As Integer = 1

                        Dim j, blockNr As Integer

                        ' starttemp holds the running tank pressure, starting from
                        ' START_TANK_PRESSURE.
                        If GasSet Then starttemp = oDive.PresS

                        For blockNr = 1 To globalCount
                            ' tank is the 1-based start of the current block, e.g. 1, 17, 33 for
                            ' BlockLength 16.
                            blockval(blockNr) = Mid(code, tank, BlockLength)

                            If (divemodus = 32 Or divemodus = 128) And DataRow("DIVE_MODE") = 2 Then
                                ' In this mode each block holds a count at characters 9-12 and one
                                ' at 5-8, each divided by 4 and truncated, so "0020" gives 5. The
                                ' first count adds empty samples; the second adds that many
                                ' samples with the depth from characters 1-4 in tenths.
                                Dim divetimeTmp As Integer = CInt(Fix(Mid(blockval(blockNr), 9, 4) / 4))
                                Dim maxdepthTmp As Integer = CInt(Fix(Mid(blockval(blockNr), 5, 4) / 4))
                                For j = 1 To divetimeTmp
                                    Prof.Append1()
                                Next
                                For j = 1 To maxdepthTmp
                                    Tiefe = CSng(Left(blockval(blockNr), 4)) / 10
                                    Prof.Append1(Tiefe)
                                Next
                            Else
                                ' Other blocks give the depth from characters 1-5 in hundredths,
                                ' e.g. "01234" gives 12.34.
                                Tiefe = CSng(Left(blockval(blockNr), 5)) / 100
                                ' The flag text is character 16, then "0", then "100" when
                                ' character 8 is 3 or more, else "000"; e.g. "1" with 4 gives
                                ' "10100".
                                store = Mid(blockval(blockNr), 16, 1) & "0"
                                If CInt(Mid(blockval(blockNr), 8, 1)) >= 3 Then
                                    store &= "100"
                                Else
                                    store &= "000"
                                End If
                                Prof.Append1(Tiefe, store)

                                ' The pressure series is built only when a start pressure was
                                ' read.
                                If GasSet Then
                                    If divemodus = 1 Then
                                        ' Model 1: every third block (3, 6, 9, ...) subtracts the
                                        ' two-digit value at characters 19-20 from the running
                                        ' pressure; every block still appends the current value.
                                        If tempSetIndex = 3 Then
                                            starttemp = starttemp - CInt(Mid(blockval(blockNr), 19, 2))
                                            tempSetIndex = 0
                                        End If
                                        Prof.Append2(0, starttemp, 0, 0)
                                        tempSetIndex += 1
                                    ElseIf divemodus = 2 Then
                                        ' Model 2: characters 22-24 hold the pressure directly,
                                        ' and zero readings add no pressure sample.
                                        starttemp = CInt(Mid(blockval(blockNr), 22, 3))
                                        If starttemp > 0 Then
                                            Prof.Append2(0, starttemp, 0, 0)
                                        End If
                                    End If
                                End If
                            End If
                            ' Moves to the start of the next block.
                            tank = blockNr * BlockLength + 1
                        Next

                        'Original Tauchzeit holen:
                        Prof.Append1()
                        ' Only model 32 in DIVE_MODE 2 replaces the stored dive time with the
                        ' value computed from the profile.
                        If (divemodus = 32) And DataRow("DIVE_MODE") = 2 Then
                            Prof.CalcValues()
                            oDive.Divetime = Prof.DiveTime
                        End If
                        oDive.ProfileInt = Prof.Interval
                        oDive.Profile = Prof(1)
                        oDive.Profile2 = Prof(2)
                    End If

                    If m_AddToList Then m_DiveList.Add(oDive)
                    If m_AddToTable Then
                        ' When updating, the dive takes the first pending ID, which is then
                        ' removed, so IDs pair with dives in import order; once the IDs run out,
                        ' dives are added as new.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            p = AddDiveToTable(oDive, m_DiveTable, UpdateIDs.Item(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            p = AddDiveToTable(oDive, m_DiveTable)
                        End If
                    End If

                    i += 1
                    ' p is the AddDiveToTable result when the dive was added to the table,
                    ' otherwise the dive number.
                    RaiseEvent ImportProgress(X, p, i, az)
                End If
                ' Counts every row, selected or not, so Y stays aligned with the preview indices.
                Y += 1
            Next
            DB.CloseDB()
        End Sub
#End Region

#Region " Private methods "
        'Gibt den Computernamen zurueck.
        Private Function GetComputerName(ByVal ComputerID As Integer) As String
            ' Divemode 0 makes model 32 use 16-character blocks.
            Return GetComputerName(ComputerID, 0)
        End Function
        ''' <summary>
        ''' Returns an empty name for unknown IDs and then leaves BlockLength as the previous call
        ''' set it.
        ''' </summary>
        Private Function GetComputerName(ByVal ComputerID As Integer, ByVal Divemode As Integer) As String
            Dim result As String
            ' IDs 1, 2, 64 and 128 pick different names for versions "2.1" and "2.2" than for
            ' other versions; IDs 1 and 2 also switch the block length from 16 to 28.
            Select Case ComputerID
                Case 1
                    If (DBVersion = "2.1") Or (DBVersion = "2.2") Then
                        result = "Mares M1"
                        BlockLength = 16
                    Else
                        'MultiLevel Variante - M3I03
                        result = "Mares Nemo Air"
                        BlockLength = 28
                    End If
                Case 2
                    If (DBVersion = "2.1") Or (DBVersion = "2.2") Then
                        result = "Mares Darwin"
                        BlockLength = 16
                    Else
                        result = "Mares Puck Air"
                        BlockLength = 28
                    End If
                Case 4
                    result = "Mares M1 RGBM"
                    BlockLength = 16
                Case 8
                    result = "Mares Airlab"
                    BlockLength = 20
                Case 16
                    result = "Mares Darwin Air"
                    BlockLength = 20
                Case 32
                    result = "Mares Nemo"
                    ' Only ID 32 depends on Divemode: mode 2 uses 12-character blocks, all other
                    ' modes 16.
                    If Divemode = 2 Then
                        BlockLength = 12
                    Else
                        BlockLength = 16
                    End If
                Case 64
                    If (DBVersion = "2.1") Or (DBVersion = "2.2") Then
                        result = "Mares M2"
                    Else
                        result = "Mares Nemo Wide"
                    End If
                    BlockLength = 16
                Case 128
                    If (DBVersion = "2.1") Or (DBVersion = "2.2") Then
                        result = "Mares Nemo Apneist"
                    Else
                        result = "Mares Puck"
                    End If
                    BlockLength = 16
                Case Else
                    result = ""
            End Select
            Return result
        End Function

#End Region
    End Class
End Namespace
