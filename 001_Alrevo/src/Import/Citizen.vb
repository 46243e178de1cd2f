' Imports dives from a fixed-layout logbook table file plus per-dive log files stored beside it.
' CreatePreview must run first: it loads the table into ArrImport as (column, row), checks whether
' the rows run in descending order of column 5, and stores the loop bounds, direction and file
' format that Import reuses. Import walks the rows in the same order as the preview and maps each
' row's columns to a Logbook.Dive, converting values when m_ImperialUnits is set. It then reads
' that row's log file to build depth and temperature profiles, adds the dive to the list and/or
' table and raises ImportProgress.
Imports System.Data.SQLite
Imports System.IO
Imports Alrevo.Calculations
Imports Alrevo.Converter
Imports Alrevo.Tools

Namespace Alrevo.Import
Public Class Citizen
    Inherits ImportBase
    Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
    Public Event ImportError(ByVal ErrorMessage As String)

    ''' <summary>
    ''' AqualandGraphNx is chosen when the file name ends in "nxe"; the format changes where
    ''' ImportNr comes from and which log file path is built.
    ''' </summary>
    Public Enum eFileFormat
        AqualandGraph2
        AqualandGraphNx
    End Enum

    ''' <summary>
    ''' ArrImport is indexed (column, row); these fields are set by CreatePreview and read by
    ''' Import, so Import depends on a previous CreatePreview for the same file.
    ''' </summary>
    Private ArrImport(,) As String
    Private FromLoop, ToLoop, StepLoop As Integer
    ''' <summary>
    ''' Desc is True when the preview lists rows from last to first.
    ''' </summary>
    Private Desc As Boolean
    Private m_FileFormat As eFileFormat

    ReadOnly Property FileFormat() As eFileFormat
        Get
            Return m_FileFormat
        End Get
    End Property
    Public Overrides Sub CreatePreview()
        Dim Nr As Integer
        Dim CSVImport As New CSV(m_ImportFile)

        ' One value per expected column, 59 entries; the column indices used in Import (0 to 58)
        ' depend on this count and order.
        Dim ColLength() As Integer = {
            4, 8, 1, 1, 4, 5, 2, 10, 2, 20,
            20, 20, 20, 20, 20, 8, 8, 8, 8, 5,
            5, 5, 3, 3, 12, 4, 5, 5, 4, 4,
            10, 10, 10, 4, 4, 4, 7, 20, 20, 4,
            10, 10, 12, 20, 12, 20, 12, 20, 12, 20,
            400, 4, 4, 8, 4, 6, 1, 1, 4
            }
        ClearPreview()
        ArrImport = CSVImport.CSVtoArray(ColLength)

        ' If column 5 reads 40 in the first row and 1 in the last, the rows are descending, so the
        ' loop runs from the upper bound down to 0 and the preview shows column 5 in ascending
        ' order.
        If Format.ToNumericInt(ArrImport(5, 0)) > Format.ToNumericInt(ArrImport(5, ArrImport.GetLength(1) - 1)) Then
            FromLoop = ArrImport.GetUpperBound(1)
            ToLoop = 0
            StepLoop = -1
            Desc = True
        Else
            FromLoop = 0
            ToLoop = ArrImport.GetUpperBound(1)
            StepLoop = 1
            Desc = False
        End If
        ' Both branches fill the preview the same way; only m_FileFormat differs.
        If m_ImportFile.ToLower.EndsWith("nxe") Then
            m_FileFormat = eFileFormat.AqualandGraphNx

            For Nr = FromLoop To ToLoop Step StepLoop
                m_PreviewList.Add(ArrImport(5, Nr))
            Next Nr
        Else
            m_FileFormat = eFileFormat.AqualandGraph2
            For Nr = FromLoop To ToLoop Step StepLoop
                m_PreviewList.Add(ArrImport(5, Nr))
            Next Nr
        End If

    End Sub
    Public Overrides Sub Import()


        Dim ImportNr As Integer
        Dim NewDiveId As Integer
        Dim ImportLoop As Integer
        Dim ImportTotal As Integer
        Dim CurDive As Alrevo.Logbook.Dive
        Dim m_DiveProfile As New Logbook.ProfileBuilder

        Dim ProfileX As Single
        Dim LineNr As Integer
        Dim Time() As String
        Dim CfgFile As StreamReader
        Dim FileLine As String
        Dim ProfileInt As Integer
        Dim ImportCount As Integer
        Dim cnzTemp As String
        Dim cnzProfile As New List(Of Single)

        ClearDives()
        ImportCount = 0
        If m_ImportAll Then
            ' UBound over dimension 2 is the last row index, so adding 1 gives the row count.
            ImportTotal = UBound(ArrImport, 2) + 1
        Else
            ImportTotal = m_PreviewListSel.Count
        End If
        ' Preview indices are turned back into row indices in place: with 10 rows and Desc,
        ' preview index 0 is row 9 and is rewritten to 9 - 0 = 9.
        If Desc Then
            For LineNr = 0 To m_PreviewListSel.Count - 1
                m_PreviewListSel(LineNr) = ArrImport.GetUpperBound(1) - m_PreviewListSel(LineNr)
            Next
        End If
        For ImportLoop = FromLoop To ToLoop Step StepLoop
            ' ImportLoop is a row index here and is matched against the remapped selection.
            If m_PreviewListSel.Contains(ImportLoop) Or m_ImportAll Then
                CurDive = New Logbook.Dive
                NewDiveId = GetLastDiveNumber() + 1
                CurDive.Number = NewDiveId

                ' Nx files take the dive number from column 5; the other format uses the 1-based
                ' row position.
                If m_FileFormat = eFileFormat.AqualandGraphNx Then
                    ImportNr = CInt(ArrImport(5, ImportLoop))
                Else
                    ImportNr = ImportLoop + 1
                End If
                CurDive.Place = ArrImport(11, ImportLoop).Trim
                CurDive.Divemaster = ArrImport(13, ImportLoop).Trim
                CurDive.Buddy = ArrImport(14, ImportLoop).Trim
                ' That two-character sequence in the stored comment is turned into line breaks.
                CurDive.Comments = ArrImport(50, ImportLoop).Trim.Replace("þÿ", vbNewLine)
                CurDive.Weather = ArrImport(24, ImportLoop).Trim
                CurDive.Surface = ArrImport(32, ImportLoop).Trim
                CurDive.VisHor = ArrImport(28, ImportLoop).Trim
                CurDive.VisVer = ArrImport(29, ImportLoop).Trim
                CurDive.Divesuit = ArrImport(37, ImportLoop).Trim
                CurDive.RepNumber = Format.ToComma(ArrImport(8, ImportLoop).Trim)
                Dim EntryTime As Date
                Dim SurfInt As TimeSpan
                ' Entrytime and Surfint are set only when their text parses; otherwise the new
                ' Dive keeps its own values.
                If Date.TryParse(ArrImport(16, ImportLoop).Trim, EntryTime) Then
                    CurDive.Entrytime = Format.ToEntrytime(EntryTime)
                End If
                If TimeSpan.TryParse(ArrImport(15, ImportLoop).Trim, SurfInt) Then
                    CurDive.Surfint = Format.ToSurfaceInterval(SurfInt)
                End If
                ' A non-numeric column 54 gives O2 21.
                If IsNumeric(ArrImport(54, ImportLoop).Trim) Then
                    CurDive.O2 = Format.ToComma(ArrImport(54, ImportLoop).Trim)
                Else
                    CurDive.O2 = 21
                End If
                CurDive.Computer = "Citizen"
                ' The stored interval is fixed at 5; the local ProfileInt computed later is used
                ' only to stretch the temperature channel.
                CurDive.ProfileInt = 5
                AssignLocation(CurDive, ArrImport(10, ImportLoop).Trim)
                AddShop(CurDive, ArrImport(12, ImportLoop).Trim)
                ' When the date column does not parse, the current date and time are used instead.
                If Not Date.TryParse(ArrImport(7, ImportLoop).Trim, CurDive.Divedate) Then
                    CurDive.Divedate = Now()
                End If
                ' Column 18 is "hours:minutes" in this formula: "1:05" gives 1 * 60 + 5 = 65.
                Time = ArrImport(18, ImportLoop).Trim.Split(":"c)
                If IsNumeric(Time(0)) AndAlso IsNumeric(Time(1)) Then
                    CurDive.Divetime = (CDbl(Time(0)) * 60) + CDbl(Time(1))
                Else
                    CurDive.Divetime = 0
                End If

                ' Metric values are stored as read; imperial values go through the Units
                ' conversions to meters, liters, bar, kilograms and Celsius.
                If m_ImperialUnits = False Then
                    CurDive.Depth = Format.ToComma(ArrImport(20, ImportLoop).Trim)
                    If IsNumeric(ArrImport(33, ImportLoop).Trim) Then CurDive.Tanksize = Format.ToComma(ArrImport(33, ImportLoop).Trim)
                    If IsNumeric(ArrImport(34, ImportLoop).Trim) Then CurDive.PresS = Format.ToComma(ArrImport(34, ImportLoop).Trim)
                    If IsNumeric(ArrImport(35, ImportLoop).Trim) Then CurDive.PresE = Format.ToComma(ArrImport(35, ImportLoop).Trim)
                    If IsNumeric(ArrImport(39, ImportLoop).Trim) Then CurDive.Weight = Format.ToComma(ArrImport(39, ImportLoop).Trim)
                    If IsNumeric(ArrImport(27, ImportLoop).Trim) Then CurDive.Watertemp = Format.ToComma(ArrImport(27, ImportLoop).Trim)
                    If IsNumeric(ArrImport(25, ImportLoop).Trim) Then CurDive.Airtemp = Format.ToComma(ArrImport(25, ImportLoop).Trim)
                Else
                    CurDive.Depth = Units.ToMeter(Format.ToComma(ArrImport(20, ImportLoop).Trim))
                    If IsNumeric(ArrImport(33, ImportLoop).Trim) Then CurDive.Tanksize = Units.ToLiter(Format.ToComma(ArrImport(33, ImportLoop)))
                    If IsNumeric(ArrImport(34, ImportLoop).Trim) Then CurDive.PresS = Units.ToBar(Format.ToComma(ArrImport(34, ImportLoop)))
                    If IsNumeric(ArrImport(35, ImportLoop).Trim) Then CurDive.PresE = Units.ToBar(Format.ToComma(ArrImport(35, ImportLoop)))
                    If IsNumeric(ArrImport(39, ImportLoop).Trim) Then CurDive.Weight = Units.ToKg(Format.ToComma(ArrImport(39, ImportLoop)))
                    If IsNumeric(ArrImport(27, ImportLoop).Trim) Then CurDive.Watertemp = Units.ToCelsius(Format.ToComma(ArrImport(27, ImportLoop)))
                    If IsNumeric(ArrImport(25, ImportLoop).Trim) Then CurDive.Airtemp = Units.ToCelsius(Format.ToComma(ArrImport(25, ImportLoop)))
                End If


                cnzProfile.Clear()
                m_DiveProfile.Clear()
                cnzTemp = ""
                ' Column 0 gives the log file number padded to four digits: 7 becomes
                ' "AQUA0007.LOG", while a non-numeric value becomes -1 and formats as "-0001".
                If IsNumeric(ArrImport(0, ImportLoop).Trim) Then
                    LineNr = CInt(ArrImport(0, ImportLoop).Trim)
                Else
                    LineNr = -1
                End If
                If m_FileFormat = eFileFormat.AqualandGraphNx Then
                    FileLine = Tools.File.PathOnly(m_ImportFile) & "\" & "Aqnx" & LineNr.ToString("0000") & ".nxl\Aqua.log"
                Else
                    FileLine = Tools.File.PathOnly(m_ImportFile) & "\" & "AQUA" & LineNr.ToString("0000") & ".LOG"
                End If
                ' Without a log file the dive is still imported, only without profiles.
                If System.IO.File.Exists(FileLine) Then
                    CfgFile = New StreamReader(FileLine)
                    ' Two header lines are skipped; the depth block follows and ends at an empty
                    ' line or at end of file, because Nothing compares equal to "".
                    CfgFile.ReadLine()
                    CfgFile.ReadLine()
                    cnzTemp = CfgFile.ReadLine()
                    Do Until cnzTemp = ""
                        If IsNumeric(cnzTemp) Then
                            ProfileX = CType(cnzTemp, Single)
                            If Not m_ImperialUnits Then
                                ' Metric depths are divided by 10: a stored 123 becomes 12.3.
                                ' Imperial values are only converted to meters.
                                ProfileX = ProfileX / 10
                            Else
                                ProfileX = Units.ToMeter(ProfileX)
                            End If
                            m_DiveProfile.Append1(ProfileX)
                        End If
                        cnzTemp = CfgFile.ReadLine()
                    Loop
                    m_DiveProfile.Append1()
                    ' The next block, up to the following empty line, holds temperatures, which
                    ' are collected first because their repeat count depends on the number of
                    ' depth points.
                    cnzTemp = CfgFile.ReadLine()
                    Do Until cnzTemp = ""
                        If IsNumeric(cnzTemp) Then
                            ProfileX = CSng(cnzTemp)
                            If Not m_ImperialUnits Then
                                ProfileX = ProfileX / 10
                            Else
                                ProfileX = Units.ToCelsius(ProfileX)
                            End If
                            cnzProfile.Add(ProfileX)
                        End If

                        cnzTemp = CfgFile.ReadLine()
                    Loop
                    ' This runs after the depth channel is complete and before its point count is
                    ' read.
                    m_DiveProfile.CalcValues()
                    If cnzProfile.Count > 0 Then
                        ' Each temperature is repeated so that channel 2 roughly matches the depth
                        ' points: 120 points with 8 temperatures gives 15 copies each, but 100
                        ' with 8 gives CInt(12.5) = 12 (banker's rounding), so 96 points.
                        ProfileInt = CInt(m_DiveProfile.ProfilePoints(1) / cnzProfile.Count)
                        For Each TempTemp As Single In cnzProfile
                            For LineNr2 As Integer = 1 To ProfileInt
                                m_DiveProfile.Append2(TempTemp)
                            Next
                        Next
                    End If

                    CfgFile.Close()
                End If
                ' Profiles are stored only when the depth channel has more than one point.
                If m_DiveProfile.ProfilePoints(1) > 1 Then
                    CurDive.Profile = m_DiveProfile.Profile(1)
                    CurDive.Profile2 = m_DiveProfile.Profile(2)
                End If

                If m_AddToList Then
                    m_DiveList.Add(CurDive)
                End If

                If m_AddToTable Then
                    ' In update mode each dive uses the next ID from UpdateIDs and removes it;
                    ' once the list is empty, dives are added as new.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        NewDiveId = AddDiveToTable(CurDive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        NewDiveId = AddDiveToTable(CurDive, m_DiveTable)
                    End If
                End If

                ImportCount += 1
                ' ImportNr is the file's own dive number and NewDiveId the number assigned in the
                ' logbook.
                RaiseEvent ImportProgress(ImportNr, NewDiveId, ImportCount, ImportTotal)
            End If
        Next

    End Sub

End Class
End Namespace
