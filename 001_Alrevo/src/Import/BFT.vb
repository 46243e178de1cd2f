' Imports dive computer text exports, one dive per file. CreatePreview lists the file names in the
' same order as m_ImportFiles, so a selected preview index is also the file index that Import
' checks. Import reads each selected file strictly line by line at fixed positions. It fills a
' Logbook.Dive from "label, colon, tab, value" header lines, builds three profile channels from
' the tab-separated sample block that ends at the first empty line, then reads the summary lines
' after it. The chk properties choose which raw lines are copied into the dive's Comments, and
' each finished dive is added to the list and/or table and reported through ImportProgress.
Imports System.IO
Imports Alrevo.Calculations
Imports Alrevo.Converter
Imports Alrevo.Tools
Imports System.Data.Odbc

Namespace Alrevo.Import
Public Class BFT
    Inherits ImportBase

	''' <summary>
	''' ImportNr is the number taken from the file name and AsNr the dive number assigned, which
	''' comes from AddDiveToTable when the table is filled; CurCount counts finished dives out of
	''' Count.
	''' </summary>
	Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)

    ''' <summary>
    ''' These flags are read only in Import; each one decides whether its matching raw line from the
    ''' file is appended, unchanged, to the dive's Comments, in file order.
    ''' </summary>
    Private m_chkSerial As Boolean = False
    Private m_chkFirmware As Boolean = False
    Private m_chkMode As Boolean = False
    Private m_chkDiveSP As Boolean = False
    Private m_chkDecoSP As Boolean = False
    Private m_chkCNS As Boolean = False
    Private m_chkOTU As Boolean = False

#Region "property"
    Property chkSerial() As Boolean
        Get
            Return m_chkSerial
        End Get
        Set(ByVal value As Boolean)
            m_chkSerial = value
        End Set
    End Property

    Property chkFirmware() As Boolean
        Get
            Return m_chkFirmware
        End Get
        Set(ByVal value As Boolean)
            m_chkFirmware = value
        End Set
    End Property

    Property chkMode() As Boolean
        Get
            Return m_chkMode
        End Get
        Set(ByVal value As Boolean)
            m_chkMode = value
        End Set
    End Property

    Property chkDiveSP() As Boolean
        Get
            Return m_chkDiveSP
        End Get
        Set(ByVal value As Boolean)
            m_chkDiveSP = value
        End Set
    End Property

    Property chkDecoSP() As Boolean
        Get
            Return m_chkDecoSP
        End Get
        Set(ByVal value As Boolean)
            m_chkDecoSP = value
        End Set
    End Property

    Property chkCNS() As Boolean
        Get
            Return m_chkCNS
        End Get
        Set(ByVal value As Boolean)
            m_chkCNS = value
        End Set
    End Property

    Property chkOTU() As Boolean
        Get
            Return m_chkOTU
        End Get
        Set(ByVal value As Boolean)
            m_chkOTU = value
        End Set
    End Property

#End Region

    Public Overrides Sub CreatePreview()
        Dim Nr As Integer

        ClearPreview()
        ' Preview entries keep the file order, which lets Import treat a selected preview index as
        ' an index into m_ImportFiles.
        For Nr = 0 To UBound(m_ImportFiles)
            m_PreviewList.Add(Tools.File.FileOnly(m_ImportFiles(Nr)))
        Next

    End Sub

    Public Overrides Sub Import()

        Dim NumberAs As Integer
        Dim NewDiveId As Integer
        Dim ImportReader As StreamReader
        Dim CurDive As Alrevo.Logbook.Dive
        Dim m_DiveProfile As New Logbook.ProfileBuilder
        Dim FileLine As String = ""
        Dim Field() As String
        Dim Nr As Integer
        Dim LineNr, CurCount, Count As Integer

        Dim cnzBuddy As Double

        Dim ProfileX As Single
        Dim ProfileInt As Integer

        Dim DiveDateTime, DiveTime As Date
        Dim Notes As String

        ClearDives()
        CurCount = 0
        ' Count is the total reported with each progress event: all files, or only the selected
        ' ones.
        If m_ImportAll Then
            Count = m_ImportFiles.Length
        Else
            Count = m_PreviewListSel.Count
        End If

        For Nr = 0 To UBound(m_ImportFiles)
            ' Nr is compared against the selected preview indices, which equal file indices
            ' because CreatePreview keeps file order.
            If m_PreviewListSel.Contains(Nr) Or m_ImportAll Then
                CurDive = New Logbook.Dive
                Notes = ""
                ' Encoding.Default is only the fallback; with byte order mark detection on, a file
                ' starting with a BOM is read in the encoding the mark indicates.
                ImportReader = New StreamReader(m_ImportFiles(Nr), System.Text.Encoding.Default, True)
                ' The Finally closes the reader even when a parse fails, but nothing catches the
                ' exception, so it leaves Import and the remaining files are not processed.
                Try

                ' This is a provisional number; when the dive is written to the table it is
                ' replaced by the value AddDiveToTable returns.
                NewDiveId = GetLastDiveNumber() + 1
                CurDive.Number = NewDiveId

                ' The file name must be "dive" plus a number plus ".txt", case-insensitive:
                ' "Dive12.txt" becomes "dive12.txt" and then "12"; any other name makes
                ' Integer.Parse throw.
                NumberAs = Integer.Parse(Tools.File.FileOnly(m_ImportFiles(Nr)).ToLower().Replace(".txt", "").Replace("dive", ""))
                FileLine = ImportReader.ReadLine
                Field = Split(FileLine, " ")
                ' The first line is split on single spaces and its first two words become
                ' Computer, so it needs at least two words.
                CurDive.Computer = Field(0) + " " + Field(1)

                FileLine = ImportReader.ReadLine
                If m_chkSerial Then
                    Notes = Notes & FileLine & vbNewLine
                End If

                FileLine = ImportReader.ReadLine
                If m_chkFirmware Then
                    Notes = Notes & FileLine & vbNewLine
                End If

                ' Three lines are read and only the last is kept; like the other "colon, tab"
                ' lines it must contain that separator or Field(1) does not exist.
                For LineNr = 1 To 3
                    FileLine = ImportReader.ReadLine
                Next
                Field = Split(FileLine, ":" & vbTab)
                If Field(1) = "Metric" Then
                Else
                End If

                FileLine = ImportReader.ReadLine
                Field = Split(FileLine, ":" & vbTab)
                ' Only the exact text "Salt" gives Water 1; every other value gives 2.
                If Field(1) = "Salt" Then
                    CurDive.Water = 1
                Else
                    CurDive.Water = 2
                End If

                FileLine = ImportReader.ReadLine
                Field = Split(FileLine, ":" & vbTab)
                CurDive.Altitude = Field(1)

                FileLine = ImportReader.ReadLine
                FileLine = ImportReader.ReadLine
                Field = Split(FileLine, ":" & vbTab)
                ' SupplyType is set only for "PO2"; other modes leave whatever the new Dive holds.
                If Field(1) = "PO2" Then
                    CurDive.SupplyType = Logbook.eSupplyType.CCR
                End If
                If m_chkMode Then
                    Notes = Notes & FileLine & vbNewLine
                End If


                FileLine = ImportReader.ReadLine
                Field = Split(FileLine, ":" & vbTab)
                ' This value is parsed once and passed as the last argument of every Append5 call
                ' in the sample loop.
                cnzBuddy = Format.ToComma(Field(1))
                If m_chkDiveSP Then
                    Notes = Notes & FileLine & vbNewLine
                End If

                FileLine = ImportReader.ReadLine
                If m_chkDecoSP Then
                    Notes = Notes & FileLine & vbNewLine
                End If

                FileLine = ImportReader.ReadLine
                FileLine = ImportReader.ReadLine
                Field = Split(FileLine, ":" & vbTab)
                CurDive.Divedate = FormatDateTime(Field(1), DateFormat.ShortDate)

                FileLine = ImportReader.ReadLine
                Field = Split(FileLine, ":" & vbTab)
                ' Dots in the time are turned into colons before conversion, so "14.30" is read as
                ' 14:30.
                DiveDateTime = FormatDateTime(Field(1).Replace(".", ":"), DateFormat.ShortTime)
                CurDive.Entrytime = DiveDateTime

                FileLine = ImportReader.ReadLine
                Field = Split(FileLine, ":" & vbTab)
                CurDive.Surfint = Field(1)

                ' Four lines are skipped before the samples; the last of them must not be empty,
                ' or the sample loop below ends at once.
                For LineNr = 1 To 4
                    FileLine = ImportReader.ReadLine
                Next

                ProfileInt = 0
                m_DiveProfile.Clear()
                ' Append1 without an argument is called once before the samples and once after
                ' them.
                m_DiveProfile.Append1()
                ' The loop stops at the first empty line; ReadLine returns Nothing at end of file,
                ' and VB's string "=" treats Nothing as equal to "", so end of file also ends it.
                Do Until FileLine = ""
                    FileLine = ImportReader.ReadLine
                    If FileLine <> "" Then
                        ' Column 1 goes to channel 1, column 7 to channel 2, and columns 2, 3, 4,
                        ' 6, 5 (6 before 5) plus cnzBuddy to channel 5.
                        Field = Split(FileLine, vbTab)
                        ProfileX = Format.ToComma(Field(1))
                        m_DiveProfile.Append1(ProfileX)

                        ProfileX = Format.ToComma(Field(7))
                        m_DiveProfile.Append2(ProfileX)
                        m_DiveProfile.Append5(Format.ToComma(Field(2)), Format.ToComma(Field(3)), Format.ToComma(Field(4)), Format.ToComma(Field(6)), Format.ToComma(Field(5)), cnzBuddy)


                        ' ProfileInt comes from column 0 of the first sample only; CSng first lets
                        ' decimal text such as "10.0" convert before CInt.
                        If ProfileInt = 0 Then
                            ProfileInt = CInt(CSng(Field(0)))
                        End If
                    End If
                Loop
                m_DiveProfile.Append1()
                CurDive.ProfileInt = ProfileInt
                CurDive.Profile = m_DiveProfile.Profile(1)
                CurDive.Profile2 = m_DiveProfile.Profile(2)
                CurDive.Profile5 = m_DiveProfile.Profile(5)

                ' The first line after the blank line holds the dive time.
                FileLine = ImportReader.ReadLine
                Field = Split(FileLine, ":" & vbTab)
                DiveTime = Field(1)
                ' Seconds are rounded to whole minutes: "0:45:31" gives 45 + 1 = 46, while
                ' "0:45:30" stays 45 because only more than 30 seconds rounds up.
                ProfileX = (DiveTime.Hour * 60) + DiveTime.Minute
                If DiveTime.Second > 30 Then
                    ProfileX = ProfileX + 1
                End If
                CurDive.Divetime = ProfileX

                FileLine = ImportReader.ReadLine
                Field = Split(FileLine, ":" & vbTab)
                CurDive.Depth = Format.ToComma(Field(1))

                ' Two lines are skipped and the third holds CNS.
                FileLine = ImportReader.ReadLine
                FileLine = ImportReader.ReadLine
                FileLine = ImportReader.ReadLine
                Field = Split(FileLine, ":" & vbTab)
                CurDive.CNS = Format.ToComma(Field(1))

                If m_chkCNS Then
                    Notes = Notes & FileLine & vbNewLine
                End If

                FileLine = ImportReader.ReadLine
                If m_chkOTU Then
                    Notes = Notes & FileLine & vbNewLine
                End If
                ' Comments is set after the OTU line, so that line is the last note added.
                CurDive.Comments = Notes
                FileLine = ImportReader.ReadLine
                FileLine = ImportReader.ReadLine
                Field = Split(FileLine, ":" & vbTab)
                CurDive.Watertemp = Format.ToComma(Field(1))
                Finally
                ImportReader.Close()
                End Try

                If m_AddToList Then m_DiveList.Add(CurDive)
                If m_AddToTable Then
                    ' In update mode, each imported dive takes the next ID from UpdateIDs in
                    ' order; once they run out, dives are added as new.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        NewDiveId = AddDiveToTable(CurDive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        NewDiveId = AddDiveToTable(CurDive, m_DiveTable)
                    End If
                End If
                CurCount += 1
                RaiseEvent ImportProgress(NumberAs, NewDiveId, CurCount, Count)
            End If
        Next

    End Sub

End Class
End Namespace
