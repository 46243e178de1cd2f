' Imports dives from delimited text exports, one file per dive, with an optional .txt file of the
' same name holding date, start time and surface interval. CreatePreview takes a number and date
' from each file name, with fallbacks, and lets the .txt override the date. Import reads the data
' rows into profile rows and fills the dive from the profile. It then applies the .txt metadata
' and adds the dive to the list and/or table. FileFormat and FileUnit must be set before Import,
' because they choose the default delimiter, the computer name and the unit conversions.
Imports System.IO
Imports System.Globalization
Imports Alrevo

Namespace Alrevo.Import
Public Class VPlanner
    Inherits ImportBase
    Enum eFileFormat
        Shearwater
        X1
    End Enum
    Enum eFileUnit
        Metric
        Imperial
    End Enum

    Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)

    ''' <summary>
    ''' Selects whether depths and temperatures are converted from imperial units, and the threshold
    ''' that decides which rows are used.
    ''' </summary>
    Private m_FileUnit As eFileUnit = eFileUnit.Metric
    Public Property FileUnit() As eFileUnit
        Get
            Return m_FileUnit
        End Get
        Set(ByVal Value As eFileUnit)
            m_FileUnit = Value
        End Set
    End Property

    ''' <summary>
    ''' Chooses the default delimiter and the computer name written to each dive. The delimiter is
    ''' still replaced by sniffing each file's first line.
    ''' </summary>
    Private m_FileFormat As eFileFormat = eFileFormat.X1
    Public Property FileFormat() As eFileFormat
        Get
            Return m_FileFormat
        End Get
        Set(ByVal Value As eFileFormat)
            m_FileFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds one preview line per file, in m_ImportFiles order, so selection indexes match file
    ''' indexes in Import.
    ''' </summary>
    Public Overrides Sub CreatePreview()
        Dim i, DiveNumber As Integer
        Dim FileName As String
        Dim FileData() As String
        Dim DiveDate As Date

        ClearPreview()
        For i = 0 To UBound(m_ImportFiles)
            FileName = Tools.File.FileOnly(m_ImportFiles(i), True)
            ' File names are expected as "<number>_<dd-MMM-yyyy>...". A part that won't parse
            ' falls back to the file's position plus one, or to the current time.
            FileData = Split(FileName, "_")
            Try
                DiveNumber = Integer.Parse(FileData(0)).ToString
            Catch ex As Exception
                DiveNumber = i + 1
            End Try
            Try
                DiveDate = DateTime.ParseExact(FileData(1), "dd-MMM-yyyy", CultureInfo.InvariantCulture)
            Catch ex As Exception
                DiveDate = Now
            End Try
            ' The metadata file shares the data file's name with a .txt extension.
            FileName = System.IO.Path.ChangeExtension(m_ImportFiles(i), ".txt")
            If File.Exists(FileName) Then
                Dim infile As New StreamReader(FileName)
                Dim TempLine As String = infile.ReadLine
                Do Until TempLine Is Nothing
                    If TempLine.StartsWith("Date: ") Then
                        FileName = TempLine.Replace("Date: ", "")
                    End If
                    If TempLine.StartsWith("Start: ") Then
                        ' "Start:" is removed without its space, so the joined text reads "<date>
                        ' <time>". If TryParse fails, DiveDate is set to its default value.
                        FileName = FileName + TempLine.Replace("Start:", "")
                        Date.TryParse(FileName, CultureInfo.InvariantCulture, DateTimeStyles.None, DiveDate)
                    End If
                    TempLine = infile.ReadLine()
                Loop
                infile.Close()
            End If
            FileName = DiveNumber.ToString & " - " & DiveDate.ToShortDateString
            m_PreviewList.Add(FileName)
        Next
    End Sub

    ''' <summary>
    ''' Processes each selected file independently. An exception inside the Try still closes the
    ''' file, but it leaves Import with no Catch, so later files are not read.
    ''' </summary>
    Public Overrides Sub Import()
        Dim i, AsNumber, DiveNumber, Count, MaxDiveCount, VPNr As Integer
        Dim DiveProfile As New Logbook.ProfileBuilder
        Dim CurDive As Logbook.Dive
        Dim infile, metafile As StreamReader
        Dim Data As String = ""
        Dim FileData(), InfoLine As String
        Dim Delimiter As String = ";"
        Dim Computer As String = "Liquivision X1"
        Dim DiveDate As Date
        Dim DecimalSeperator As NumberFormatInfo = NumberFormatInfo.CurrentInfo
        Dim NoneZeroDepth As Integer
        Dim TempDepth, TempDecoTime, NDL, TempDecoDepth, CNS, NTG As Single
        Dim NgoToSurface, IsDiluent As Boolean
        Dim LastTankID As Integer
        Dim Ascent, Decent As Date
        Dim DiveInterval As TimeSpan


        If m_FileFormat = eFileFormat.X1 Then
            Delimiter = ","
            Computer = "Liquivision X1"
        ElseIf m_FileFormat = eFileFormat.Shearwater Then
            Delimiter = ";"
            Computer = "Shearwater Pursuit"
        End If
        ' Rows are used only when field 17 is greater than this threshold: 32 for imperial files
        ' and 0 for metric files.
        Dim EmptyDepth As Integer
        If m_FileUnit = eFileUnit.Imperial Then
            EmptyDepth = 32
        Else
            EmptyDepth = 0
        End If
        ClearDives()

        Count = 0
        ' With ImportAll the progress total is the file count. Otherwise it is the number of
        ' selected indexes.
        If m_ImportAll Then
            MaxDiveCount = m_ImportFiles.Length
        Else
            MaxDiveCount = m_PreviewListSel.Count
        End If

        For i = 0 To UBound(m_ImportFiles)
            If m_PreviewListSel.Contains(i) Or m_ImportAll Then
                CurDive = New Logbook.Dive
                ' The default encoding applies unless a byte order mark says otherwise.
                infile = New StreamReader(m_ImportFiles(i), System.Text.Encoding.Default, True)
                Try
                InfoLine = ""

                Data = Tools.File.FileOnly(m_ImportFiles(i), True)
                FileData = Split(Data, "_")
                Try
                    VPNr = Integer.Parse(FileData(0))
                    ' AsNumber is set again from VPNr further down, so its value here has no later
                    ' effect.
                    AsNumber = VPNr.ToString
                Catch ex As Exception
                    VPNr = i + 1
                End Try

                Try
                    DiveDate = DateTime.ParseExact(FileData(1), "dd-MMM-yyyy", CultureInfo.InvariantCulture)
                Catch ex As Exception
                    DiveDate = Now
                End Try

                AsNumber = VPNr
                DiveNumber = GetLastDiveNumber() + 1
                CurDive.Number = DiveNumber
                CurDive.Divedate = DiveDate.ToShortDateString()
                CurDive.Computer = Computer
                NoneZeroDepth = 0
                DiveProfile.Clear()
                ' The first line only decides the delimiter. The first of comma, semicolon or tab
                ' that splits it into more than two fields wins, and if none does, the FileFormat
                ' default stays.
                Data = infile.ReadLine

                If UBound(Data.Split(",")) > 1 Then
                    Delimiter = ","
                ElseIf UBound(Data.Split(";")) > 1 Then
                    Delimiter = ";"
                ElseIf UBound(Data.Split(vbTab)) > 1 Then
                    Delimiter = vbTab
                End If

                ' The second and third lines are discarded. The fourth line is the first candidate
                ' data row.
                Data = infile.ReadLine
                Data = infile.ReadLine
                Data = infile.ReadLine
                ' Reading stops at the first empty line or at end of file.
                Do Until Data = "" Or Data = Nothing
                    FileData = CSV.SplitLine(Data, Delimiter)
                    InfoLine = FileData(0)
                    ' Both comma and dot become the current culture's separator, so "12.5" and
                    ' "12,5" both pass the IsNumeric test on any machine. Rows with a non-numeric
                    ' first field are skipped.
                    InfoLine = InfoLine.Replace(",", DecimalSeperator.NumberDecimalSeparator)
                    InfoLine = InfoLine.Replace(".", DecimalSeperator.NumberDecimalSeparator)
                    If IsNumeric(InfoLine) Then
                        ' Field 0 is depth, field 2 deco time, field 3 deco depth (a positive
                        ' value also sets NgoToSurface), field 4 NDL as a time span and field 6
                        ' the diluent flag. Fields 7 and 8 are scaled by 100 for GetTankID.
                        If Converter.Format.ToComma(FileData(17)) > EmptyDepth Then
                            If m_FileUnit = eFileUnit.Imperial Then
                                TempDepth = Calculations.Units.ToMeter(Converter.Format.ToComma(FileData(0)))
                            Else
                                TempDepth = Converter.Format.ToComma(FileData(0))
                            End If
                            If Converter.Format.ToComma(FileData(3)) > 0 Then
                                NgoToSurface = True
                            Else
                                NgoToSurface = False
                            End If
                            DiveProfile.Append1(TempDepth, NgoToSurface, False, False, False, False)

                            If FileData(6) = "0" Then
                                IsDiluent = False
                            Else
                                IsDiluent = True
                            End If

                            LastTankID = GetTankID(CurDive, CSng(Converter.Format.ToComma(FileData(7)) * 100), CSng(Converter.Format.ToComma(FileData(8)) * 100), IsDiluent)

                            ' TempDepth is reused here: after its depth was appended to profile 1,
                            ' it is loaded with field 17, converted to Celsius for imperial files,
                            ' and goes into profile 2.
                            If Converter.Format.ToComma(FileData(17)) > EmptyDepth Then
                                If m_FileUnit = eFileUnit.Imperial Then
                                    TempDepth = Calculations.Units.ToCelsius(Converter.Format.ToComma(FileData(17)))
                                Else
                                    TempDepth = Converter.Format.ToComma(FileData(17))
                                End If
                            End If
                            DiveProfile.Append2(TempDepth, 0, LastTankID, 0)


                            TempDecoTime = Converter.Format.ToComma(FileData(2))
                            Dim t As TimeSpan
                            If TimeSpan.TryParse(FileData(4), t) Then
                                ' An NDL of exactly 255 minutes, or an unparsable field 4, is
                                ' stored as 0.
                                If t.TotalMinutes <> 255 Then
                                    NDL = t.TotalMinutes
                                Else
                                    NDL = 0
                                End If
                            Else
                                NDL = 0
                            End If
                            If m_FileUnit = eFileUnit.Imperial Then
                                TempDecoDepth = Calculations.Units.ToMeter(Converter.Format.ToComma(FileData(3)))
                            Else
                                TempDecoDepth = Converter.Format.ToComma(FileData(3))
                            End If
                            DiveProfile.Append4(TempDecoTime, NDL, TempDecoDepth)

                            ' CNS and NTG come from fields 10 and 11 only when field 6 is not "0".
                            ' Otherwise both are written as 0.
                            If IsDiluent = True Then
                                CNS = Converter.Format.ToComma(FileData(10))
                                NTG = Converter.Format.ToComma(FileData(11))
                            Else
                                CNS = 0
                                NTG = 0
                            End If
                            DiveProfile.Append5(NTG, 0, 0, 0, 0, CNS)

                            ' The sample interval comes from the first used row and the line after
                            ' it. The whole span in seconds is used, so rows 10 s apart
                            ' give 10. While the result stays 0, it is measured again on later
                            ' rows.
                            If NoneZeroDepth = 0 Then
                                Ascent = DateTime.Parse(FileData(1))
                            End If
                            ' The line read here is also the next row the loop handles. Every
                            ' branch reads exactly one line per pass, so no row is processed twice
                            ' or skipped.
                            Data = infile.ReadLine
                            If NoneZeroDepth = 0 AndAlso Not String.IsNullOrEmpty(Data) Then
                                FileData = CSV.SplitLine(Data, Delimiter)
                                Decent = DateTime.Parse(FileData(1))
                                DiveInterval = Decent.Subtract(Ascent)
                                NoneZeroDepth = CInt(DiveInterval.TotalSeconds)
                            End If
                        Else
                            ' Rows at or below the threshold add no profile row but still advance
                            ' the reader.
                            Data = infile.ReadLine
                        End If
                    Else
                        Data = infile.ReadLine
                    End If
                Loop


                ' The closing zero-depth row is added before CalcValues, so the dive time and
                ' depths derived from the profile include it.
                DiveProfile.EnsureZeroDepthEnd()
                DiveProfile.Interval = NoneZeroDepth
                DiveProfile.CalcValues()
                CurDive.Divetime = DiveProfile.DiveTime
                ' Unlike the binary importer, dive time, maximum depth and water temperature are
                ' all taken from the built profile.
                CurDive.Depth = DiveProfile.MaxDepth(True)
                CurDive.Watertemp = DiveProfile.MinTemp(True)
                CurDive.ProfileInt = NoneZeroDepth
                CurDive.Profile = DiveProfile(1)
                CurDive.Profile2 = DiveProfile(2)
                CurDive.Profile4 = DiveProfile(4)
                CurDive.Profile5 = DiveProfile(5)
                Finally
                infile.Close()
                End Try

                ' Metadata is applied after the profile. A parsed "Date:"/"Start:" pair overrides
                ' the file-name date and sets the entry time, while an unparsable pair leaves the
                ' dive date from the file name unchanged.
                Data = IO.Path.ChangeExtension(m_ImportFiles(i), ".txt")
                If File.Exists(Data) Then
                    metafile = New StreamReader(Data)
                    InfoLine = metafile.ReadLine
                    Do Until InfoLine Is Nothing
                        If InfoLine.StartsWith("Date: ") Then
                            Data = InfoLine.Replace("Date: ", "")
                        End If
                        If InfoLine.StartsWith("Start: ") Then
                            Data = Data + InfoLine.Replace("Start:", "")
                            If Date.TryParse(Data, CultureInfo.InvariantCulture, DateTimeStyles.None, DiveDate) Then
                                CurDive.Divedate = DiveDate.ToShortDateString()
                                CurDive.Entrytime = Converter.Format.ToEntrytime(DiveDate)
                            End If
                        End If
                        ' The surface interval text after the label is stored as it is.
                        If InfoLine.StartsWith("Surf int: ") Then
                            CurDive.Surfint = InfoLine.Replace("Surf int: ", "")
                        End If
                        InfoLine = metafile.ReadLine()
                    Loop
                    metafile.Close()
                End If

                If m_AddToList = True Then m_DiveList.Add(CurDive)
                If m_AddToTable = True Then
                    ' When updating, the next update ID is used and removed, so IDs pair with
                    ' imported files in order.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        DiveNumber = AddDiveToTable(CurDive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        DiveNumber = AddDiveToTable(CurDive, m_DiveTable)
                    End If
                End If
                Count = Count + 1
                RaiseEvent ImportProgress(AsNumber, DiveNumber, Count, MaxDiveCount)
            End If
        Next

    End Sub

End Class
End Namespace
