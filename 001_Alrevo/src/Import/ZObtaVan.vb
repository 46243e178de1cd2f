' Imports dives from one delimited text export whose rows each hold a dive and whose first row is
' skipped as a header. CreatePreview decides the format (tab-separated with Unix-second
' timestamps, or comma-separated with date text), parses the file into ArrImport and lists the
' rows newest-last-row-first; Import then reads that same array, so CreatePreview must run first.
' Rows are visited from the last to row 1, and preview index 0 is the last row, which is why
' Import maps a selection index as upper bound minus row. Coded columns become enumerated or
' localized dive fields and column 6 becomes the depth profile.
Imports Alrevo.Logbook

Namespace Alrevo.Import
    Public Class ZObtaVan
        Inherits ImportBase

        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        Public Event ImportError(ErrorMessage As String)

        ''' <summary>
        ''' Parsed file as (column, row); row 0 is the header and dives start at row 1.
        ''' </summary>
        Private ArrImport(,) As String
        ''' <summary>
        ''' Set by CreatePreview and read by Import to choose how time, dive time and delimiter are
        ''' handled.
        ''' </summary>
        Private FileVersion As eVersion

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Sub CreatePreview()

            Dim iCount As Integer
            Dim csv As New CSV(m_ImportFile)
            ' Unix epoch in UTC; Version1 timestamps are seconds counted from here.
            Dim StartDate As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

            Call ClearPreview()

            ' First we need to know what version we are reading...
            If IO.File.ReadAllText(m_ImportFile).Contains(vbTab) Then
                ' The presence of a single tab anywhere in the file is enough to select the
                ' tab-separated layout.
                FileVersion = eVersion.Version1
            Else
                FileVersion = eVersion.Version2
            End If

            Try
                If FileVersion = eVersion.Version1 Then
                    ArrImport = csv.CSVQuickParse(vbTab, vbLf, System.Text.Encoding.UTF8)
                Else
                    ArrImport = csv.CSVQuickParse(",", vbLf, System.Text.Encoding.UTF8)
                End If

                ' With an upper bound of 3 the loop visits rows 3, 2, 1, giving preview entries 0,
                ' 1, 2 in that order.
                For iCount = ArrImport.GetUpperBound(1) To 1 Step -1
                    Dim dTime As Date
                    If FileVersion = eVersion.Version1 Then
                        ' E.g. 86400 gives midnight on the second day of 1970 in UTC, shown after
                        ' converting to local time.
                        dTime = StartDate.AddSeconds(CDbl(ArrImport(4, iCount)))
                        m_PreviewList.Add(ArrImport(0, iCount) & " - " & dTime.ToLocalTime.ToString)
                    Else
                        Date.TryParse(ArrImport(4, iCount), dTime)
                        m_PreviewList.Add(ArrImport(0, iCount) & " - " & dTime.ToString)
                    End If

                Next
            Catch ex As Exception
                ' Any parse or conversion failure stops the preview at that row and passes the
                ' exception text on.
                RaiseEvent ImportError("The *.txt file is not formatted correctly: " & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Builds dives from the rows already parsed into ArrImport; one Try surrounds the whole
        ''' loop, so an exception stops the remaining rows while dives already added stay.
        ''' </summary>
        Public Overrides Sub Import()

            ' Import
            Dim DiveNr, AsNr, CurCount, Count, ID As Integer
            Dim Dive As Dive
            Dim StartDate As New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
            Dim dTime As Date
            Dim iTime As Integer
            Dim Profile As New ProfileBuilder
            Dim strHex() As String

            Call ClearDives()

            CurCount = 0
            If m_ImportAll Then
                Count = ArrImport.GetUpperBound(1)
            Else
                Count = m_PreviewListSel.Count
            End If

            Try
                For ID = ArrImport.GetUpperBound(1) To 1 Step -1
                    ' The row-to-index mapping mirrors CreatePreview: row ID corresponds to
                    ' preview index UpperBound - ID, e.g. row 3 of 3 is index 0.
                    If Me.m_PreviewListSel.Contains(ArrImport.GetUpperBound(1) - ID) Or m_ImportAll Then

                        ' create a new dive
                        Dive = New Dive
                        DiveNr = GetLastDiveNumber() + 1
                        Dive.Number = DiveNr
                        Dive.Computer = "Scubapro Z1"


                        ' The file's own dive number in column 0 is what gets reported as the
                        ' import number in progress events.
                        AsNr = CInt(ArrImport(0, ID))
                        If FileVersion = eVersion.Version1 Then
                            ' Version1 time is converted to local time before both the date and
                            ' entry time are taken, and dive time comes from column 5 when
                            ' present.
                            iTime = CDbl(ArrImport(4, ID))
                            dTime = StartDate.AddSeconds(iTime)
                            Dive.Divedate = CDate(dTime.ToLocalTime.ToShortDateString)
                            Dive.Entrytime = Converter.Format.ToEntrytime(dTime.ToLocalTime)
                            If ArrImport(5, ID) <> "" Then
                                Dive.Divetime = Converter.Format.ToComma(ArrImport(5, ID))
                            End If
                        Else
                            ' Version2 dates are parsed as text; dive time is derived from the
                            ' profile further down.
                            Date.TryParse(ArrImport(4, ID), dTime)
                            Dive.Divedate = CDate(dTime.ToShortDateString)
                            Dive.Entrytime = Converter.Format.ToEntrytime(dTime)
                        End If

                        Call AssignLocation(Dive, ArrImport(1, ID))

                        Dive.Place = ArrImport(2, ID)
                        Select Case ArrImport(3, ID)
                            Case "1"
                                Dive.Entry = 1
                            Case "2"
                                Dive.Entry = 2
                        End Select

                        If ArrImport(7, ID) <> "" Then Dive.Depth = Converter.Format.ToComma(ArrImport(7, ID))
                        If ArrImport(9, ID) <> "" Then Dive.Watertemp = Converter.Format.ToComma(ArrImport(9, ID))

                        ' Code "1" stores 2 and "2" stores 1; other codes leave Tanktype
                        ' unchanged.
                        Select Case ArrImport(13, ID)
                            Case "1"
                                Dive.Tanktype = 2
                            Case "2"
                                Dive.Tanktype = 1
                        End Select
                        If ArrImport(15, ID) <> "" Then Dive.Tanksize = Converter.Format.ToComma(ArrImport(15, ID))
                        If ArrImport(16, ID) <> "" Then Dive.PresS = Converter.Format.ToComma(ArrImport(16, ID))
                        If ArrImport(17, ID) <> "" Then Dive.PresE = Converter.Format.ToComma(ArrImport(17, ID))
                        ' Codes 1 to 3 select fixed localized texts by ID; any other code leaves
                        ' Divesuit empty, and the same pattern applies to weather, surface and
                        ' current below.
                        Select Case ArrImport(18, ID)
                            Case "1"
                                Dive.Divesuit = Common.lngDLL.LoadText(18069)
                            Case "2"
                                Dive.Divesuit = Common.lngDLL.LoadText(18070)
                            Case "3"
                                Dive.Divesuit = Common.lngDLL.LoadText(18072)
                        End Select

                        If ArrImport(23, ID) <> "" Then Dive.Weight = Converter.Format.ToComma(ArrImport(23, ID))

                        Select Case ArrImport(24, ID)
                            Case "1"
                                Dive.Weather = Common.lngDLL.LoadText(18061)
                            Case "2"
                                Dive.Weather = Common.lngDLL.LoadText(18062)
                            Case "3"
                                Dive.Weather = Common.lngDLL.LoadText(18064)
                            Case "4"
                                Dive.Weather = Common.lngDLL.LoadText(18066)
                        End Select

                        If ArrImport(25, ID) <> "" Then Dive.Airtemp = Converter.Format.ToComma(ArrImport(25, ID))

                        Select Case ArrImport(28, ID)
                            Case "1"
                                Dive.VisHor = 1
                            Case "2"
                                Dive.VisHor = 2
                            Case "3"
                                Dive.VisHor = 3
                            Case "4"
                                Dive.VisHor = 4
                        End Select
                        Select Case ArrImport(29, ID)
                            Case "1"
                                Dive.Surface = Common.lngDLL.LoadText(18179)
                            Case "2"
                                Dive.Surface = Common.lngDLL.LoadText(18178)
                            Case "3"
                                Dive.Surface = Common.lngDLL.LoadText(18177)
                            Case "4"
                                Dive.Surface = Common.lngDLL.LoadText(18176)
                        End Select
                        Select Case ArrImport(30, ID)
                            Case "1"
                                Dive.UWCurrent = Common.lngDLL.LoadText(18183)
                            Case "2"
                                Dive.UWCurrent = Common.lngDLL.LoadText(18182)
                            Case "3"
                                Dive.UWCurrent = Common.lngDLL.LoadText(18181)
                            Case "4"
                                Dive.UWCurrent = Common.lngDLL.LoadText(18180)
                        End Select


                        Dive.Divemaster = ArrImport(34, ID)
                        Dive.Buddy = ArrImport(36, ID)

                        Dive.Comments = ArrImport(37, ID)

                        ' Column 6 holds the depth samples as a bracketed list, e.g. "[0,4.5,0]"
                        ' becomes the three values 0, 4.5 and 0.
                        If Converter.Format.ToNormalString(ArrImport(6, ID)) <> "" Then
                            Profile.Clear()
                            strHex = ArrImport(6, ID).Trim("["c, "]"c).Split(","c)
                            For i = 0 To strHex.Length - 1
                                Profile.Append1(Converter.Format.ToComma(strHex(i)))
                            Next
                            ' Samples are taken as 20 units apart regardless of file version, and
                            ' the same interval is stored on the dive.
                            Profile.Interval = 20
                            Profile.EnsureZeroDepthEnd()
                            Dive.ProfileInt = Profile.Interval
                            Dive.Profile = Profile(1)
                            ' Only Version2 lacks a dive-time column, so its dive time is computed
                            ' from the profile instead.
                            If FileVersion = eVersion.Version2 Then
                                Profile.CalcValues()
                                Dive.Divetime = Profile.DiveTime
                            End If
                        End If

                        If m_AddToList Then m_DiveList.Add(Dive)
                        If m_AddToTable Then
                            ' Queued update IDs are used front to back, one per dive, before
                            ' falling back to adding new rows.
                            If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                                DiveNr = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                                UpdateIDs.RemoveAt(0)
                            Else
                                DiveNr = AddDiveToTable(Dive, m_DiveTable)
                            End If
                        End If

                        ' DiveNr is the number returned by the table when the dive was added
                        ' there, otherwise the next free number computed above.
                        CurCount += 1 : RaiseEvent ImportProgress(AsNr, DiveNr, CurCount, Count)

                    End If
                Next
            Catch ex As Exception
                RaiseEvent ImportError("The *.txt file is not formatted correctly.")
            End Try


        End Sub


        ''' <summary>
        ''' Version1 is the tab-separated epoch-second layout; Version2 the comma-separated layout
        ''' with date text.
        ''' </summary>
        Private Enum eVersion
            Version1 = 0
            Version2
        End Enum
    End Class
End Namespace
