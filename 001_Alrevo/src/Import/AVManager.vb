Imports System.IO

Namespace Alrevo.Import
Public Class AVManager
    Inherits ImportBase

    ''' <summary>
    ''' Dive headers kept from CreatePreview for Import; their order after sorting is the order
    ''' behind preview and selection indexes.
    ''' </summary>
    Private UWTList As New List(Of UWTDive)
    Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
    Public Event ImportError(ByVal ErrorMessage As String)

    ''' <summary>
    ''' Each header record is 168 bytes: 24 bytes of six 4-byte fields, 128 bytes of 32 skipped
    ''' singles, two 4-byte fields and four 2-byte fields. Only the 4-byte number is read before the
    ''' decision, so a skipped record skips the other 164 bytes.
    ''' </summary>
    Public Overrides Sub CreatePreview()
        ' Lowest ProfileBegin seen so far. Headers are read only while the reader is below it, so
        ' the scan stops taking records once it reaches the area where profile data starts.
        Dim pos As UInteger = UInteger.MaxValue
        Dim aNr As UInteger
        Dim UWTFile As FileStream
        Dim Reader As BinaryReader
        Dim UWTDive As UWTDive
        Dim i As Integer
        Dim no As UInteger

        ClearPreview()
        UWTList.Clear()

        UWTFile = New FileStream(m_ImportFile, FileMode.Open, FileAccess.Read)
        Reader = New BinaryReader(UWTFile, System.Text.Encoding.Default)
        Try
            ' The loop runs only while more than 168 bytes remain after the current position.
            Do Until UWTFile.Position >= UWTFile.Length - 168
                no = Reader.ReadUInt32
                ' A number equal to UInt32.MaxValue, or a record at or beyond the first profile
                ' offset, is passed over.
                If no < UInt32.MaxValue AndAlso Reader.BaseStream.Position < pos Then
                    UWTDive = New UWTDive
                    UWTDive.Number = no
                    UWTDive.DiveDate = GetDate(Reader.ReadUInt32)
                    UWTDive.SurfacePres = Reader.ReadSingle
                    UWTDive.ProfileBegin = Reader.ReadUInt32
                    UWTDive.ProfileEnd = Reader.ReadUInt32
                    UWTDive.WarningFlags = Reader.ReadUInt32
                    For i = 0 To 15
                        Reader.ReadSingle()
                    Next
                    For i = 0 To 15
                        Reader.ReadSingle()
                    Next
                    UWTDive.CNS = Reader.ReadSingle
                    UWTDive.Divetime = Reader.ReadUInt32
                    UWTDive.MaxDepth = Reader.ReadUInt16
                    ' The stored value is in tenths, so a raw 153 gives 15.3.
                    UWTDive.AvgDepth = Reader.ReadUInt16 / 10
                    UWTDive.MinTemp = Reader.ReadUInt16
                    ' Only records whose last 2-byte field is zero are kept. Others are read fully
                    ' but are not added and don't move pos.
                    aNr = Reader.ReadUInt16
                    If aNr = 0 Then
                        If UWTDive.ProfileBegin < pos Then
                            pos = UWTDive.ProfileBegin
                        End If
                        UWTList.Add(UWTDive)
                    End If
                Else
                    Reader.ReadBytes(164)
                End If
            Loop
        Catch ex As Exception
            ' A read failure ends the scan, and headers read so far are kept. The streams are
            ' closed after the Try either way.
            RaiseEvent ImportError(ex.Message)
        End Try
        Reader.Close()
        UWTFile.Close()
        Reader.Dispose()
        UWTFile.Dispose()

        ' Sorting uses UWTDive.CompareTo, which orders by device number.
        UWTList.Sort()
        For Each UWTDive In UWTList
            m_PreviewList.Add(UWTDive.ToString)
        Next

    End Sub

    ''' <summary>
    ''' Decodes each selected dive from the bytes between its ProfileBegin and ProfileEnd offsets. A
    ''' byte from 241 to 255 is a marker that updates state and may consume more bytes; any lower
    ''' byte is a depth sample that writes one profile row from the current state.
    ''' </summary>
    Public Overrides Sub Import()
        Dim AsNumber, DiveNumber, Count, MaxDiveCount As Integer
        Dim i As Integer
        Dim DiveProfile As Logbook.ProfileBuilder
        Dim UWTDive As UWTDive
        Dim UWTFile As FileStream
        Dim Reader As BinaryReader
        Dim CurDive As Logbook.Dive
        Dim dummy As Byte
        Dim Depth As Single
        Dim TempDepth As Single
        Dim temp As Integer
        Dim TempDeco As Single
        Dim Tank1Pres As Single
        Dim Tank1Start As Single
        Dim LastTankID As Integer
        Dim NgoToSurface As Boolean
        Dim Diluent, SetpointLo, SetpointHigh As Boolean
        Dim TTS As Single
        Dim NDL As Single
        Dim CNS As Single
        Dim Ceiling As Single
        Dim LastCeiling As Single

        DiveProfile = New Logbook.ProfileBuilder
        UWTFile = New FileStream(m_ImportFile, FileMode.Open, FileAccess.Read)
        Reader = New BinaryReader(UWTFile, System.Text.Encoding.Default)
        ClearDives()
        Count = 0
        If m_ImportAll Then
            MaxDiveCount = m_PreviewList.Count
        Else
            MaxDiveCount = m_PreviewListSel.Count
        End If
        i = 0
        Try
            ' Index i matches the preview index because the preview was built from this same
            ' sorted list.
            For i = 0 To UWTList.Count - 1
                If m_PreviewListSel.Contains(i) Or m_ImportAll Then
                    CurDive = New Logbook.Dive
                    UWTDive = UWTList(i)
                    ' The logbook number is one past GetLastDiveNumber, while AsNumber keeps the
                    ' device's own number for the progress event.
                    DiveNumber = GetLastDiveNumber() + 1
                    AsNumber = UWTDive.Number
                    CurDive.Number = DiveNumber
                    CurDive.Computer = "AV1"
                    CurDive.Divedate = Converter.Format.ToDateWithoutTime(UWTDive.DiveDate)
                    CurDive.Entrytime = Converter.Format.ToEntrytime(UWTDive.DiveDate)
                    CurDive.Depth = UWTDive.MaxDepth
                    CurDive.DepthAvg = UWTDive.AvgDepth
                    CurDive.Divetime = UWTDive.Divetime
                    CurDive.Watertemp = UWTDive.MinTemp
                    CurDive.CNS = Math.Round(UWTDive.CNS)
                    ' All per-dive decoder state is reset, so no marker value carries over from
                    ' the previous dive.
                    DiveProfile.Clear()
                    DiveProfile.Interval = 10
                    Depth = 0
                    TempDeco = 0
                    TempDepth = 0
                    NDL = 0
                    LastTankID = 0
                    Tank1Pres = 0
                    Diluent = False
                    SetpointHigh = False
                    SetpointLo = False
                    NgoToSurface = False
                    LastCeiling = 0
                    TTS = 0
                    CNS = 0
                    Ceiling = 0
                    ' A dive's bytes are read by absolute offsets taken from its header, so dives
                    ' can be read in any order from the shared stream.
                    UWTFile.Position = UWTDive.ProfileBegin
                    Do Until UWTFile.Position >= UWTDive.ProfileEnd
                        dummy = Reader.ReadByte
                        Select Case dummy
                            Case 255 ' DepthMark

                            Case 241 ' Passed Zeropoint (paired with 248)
                                TempDeco = Reader.ReadByte

                            Case 242 ' Unknown, Time 0.x (before a passed zeropoint)
                                LastCeiling = Reader.ReadByte / 100

                            Case 243 ' Unknown 3x 
                                Reader.ReadByte()

                            ' The second byte is checked for 244 before a third byte is read. If
                            ' it isn't 244, that byte is consumed and Tank1Pres keeps its earlier
                            ' value.
                            Case 244 ' Tank set, pres*x2 followed by 244, ID
                                Tank1Start = Reader.ReadByte
                                If Reader.ReadByte = 244 Then Tank1Pres = Reader.ReadByte
                                LastTankID = GetTankID(CurDive, Tank1Pres, Tank1Start, Diluent)

                            Case 245 ' Unknown 1x 2
                                temp = Reader.ReadByte
                                If temp = 2 Then
                                    Diluent = True
                                Else
                                    Diluent = False
                                End If

                            Case 246
                                temp = Reader.ReadByte
                                Select Case temp
                                    Case 1
                                        SetpointLo = True
                                    Case 2
                                        SetpointHigh = True
                                    Case 3 ' following zero
                                    Case 4 ' followed by temp*x2
                                End Select

                            Case 247 ' NDL, Deco 1x value followed by 248
                                NDL = Reader.ReadByte
                                If NDL = 0 Then 'Deco
                                    NgoToSurface = False
                                Else
                                    NgoToSurface = True
                                End If

                            Case 248 ' NGI, TTS, CNS (followed by 249)
                                TTS = Reader.ReadByte / 100
                                CNS = Reader.ReadByte / 100
                                Ceiling = Reader.ReadByte / 100

                            Case 249 'Temp, Temp follows for 248 value
                                TempDepth = Reader.ReadByte
                                ' Keeps the low four bits. For example, 243 gives 3, and with NDL
                                ' 0 and 243 ≥ 240 TempDepth becomes 3; the same byte while NDL is
                                ' nonzero gives 0.
                                temp = ((TempDepth) And 15)
                                If NDL = 0 AndAlso temp > 0 AndAlso TempDepth >= 240 Then ' Deco and deepstop
                                    TempDepth = temp
                                Else
                                    TempDepth = 0
                                End If

                            ' Each sample row uses the state set by markers read since the
                            ' previous sample. Rows are 10 seconds apart because Interval was set
                            ' to 10.
                            Case Else '< 241 DepthProfile
                                Depth = dummy
                                DiveProfile.Append1(Depth, NgoToSurface, False, SetpointHigh, SetpointLo, False)
                                DiveProfile.Append2(TempDeco, 0, LastTankID, 0)
                                DiveProfile.Append4(TempDepth, 0, NDL)
                                DiveProfile.Append5(TTS, CNS, Ceiling, 0, 0, LastCeiling)
                                ' Setpoint flags are cleared after each sample, so a 246 marker
                                ' flags only the next row.
                                SetpointHigh = False
                                SetpointLo = False
                        End Select
                    Loop
                    ' The header supplies depth, time and temperature. The builder supplies only
                    ' the interval and the profile strings, and profiles 4 and 5 are stored only
                    ' when they hold data.
                    DiveProfile.FixZeroValuesAtStart()
                    DiveProfile.CalcValues()
                    CurDive.ProfileInt = DiveProfile.Interval
                    CurDive.Profile = DiveProfile(1)
                    CurDive.Profile2 = DiveProfile(2)
                    If DiveProfile.IsEmptyProfile(4) = False Then CurDive.Profile4 = DiveProfile(4)
                    If DiveProfile.IsEmptyProfile(5) = False Then CurDive.Profile5 = DiveProfile(5)

                    If m_AddToList = True Then m_DiveList.Add(CurDive)
                    If m_AddToTable = True Then
                        ' When updating, update IDs are taken in order, one per imported dive,
                        ' until none are left.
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
        Catch ex As Exception
            ' An exception stops all remaining dives; dives already added stay in the list or
            ' table.
            RaiseEvent ImportError(ex.Message)
        End Try
        Reader.Close()
        UWTFile.Close()
        Reader.Dispose()
        UWTFile.Dispose()

    End Sub

    ''' <summary>
    ''' Splits Seconds into whole days and leftover seconds. The two parts always add back to
    ''' Seconds, so rounding in the Integer divisions only moves time between them. It then counts
    ''' leap years from the resulting year back to 2010 and adds that many days from a base one day
    ''' earlier. For example, 69,120,000 seconds gives Day 800 and year 2012, which is a leap year,
    ''' so 801 days are added to the earlier base. This gives the same day as 800 days from the
    ''' first base.
    ''' </summary>
    Private Function GetDate(Seconds As UInt32) As Date
        Dim Min, Hour, Day As Integer
        Dim DateBase As Date
        Dim i, LydAar As Integer

        Try
            Min = Seconds / 60
            Hour = Min / 60
            Day = Hour / 24
            DateBase = New Date(2010, 1, 1)
            DateBase = DateBase.AddDays(Day).AddSeconds(Seconds - (Day * 86400))
            LydAar = 0
            For i = DateBase.Year To 2010 Step -1
                If Date.IsLeapYear(i) Then LydAar += 1
            Next

            DateBase = New Date(2009, 12, 31)
            GetDate = DateBase.AddDays(Day + LydAar).AddSeconds(Seconds - (Day * 86400))
        Catch ex As Exception
            ' On any failure the result is Nothing, which for a Date is its default value.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' One dive header as read by CreatePreview, with the profile byte offsets Import needs.
    ''' </summary>
    Private Class UWTDive
        Implements IComparable

        Public Property Number As UInt32
        Public Property DiveDate As Date
        Public Property SurfacePres As Single
        Public Property ProfileBegin As UInt32
        Public Property ProfileEnd As UInt32
        Public Property WarningFlags As UInt32
        Public Property CNS As Single
        Public Property Divetime As UInt32
        Public Property MaxDepth As UInt32
        Public Property AvgDepth As Single
        Public Property MinTemp As UInt32

        ''' <summary>
        ''' Orders by Number only. Comparing with anything that isn't a UWTDive throws.
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
            If TypeOf (obj) Is UWTDive Then
                Dim otherCar As UWTDive = DirectCast(obj, UWTDive)
                Return Me.Number.CompareTo(otherCar.Number)
            Else
                Throw New ArgumentException("Object is not a UWTDive")
            End If
        End Function
        ''' <summary>
        ''' This text is what the preview list shows for the dive.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.Number & " - " & Me.DiveDate.ToString
        End Function
    End Class


End Class
End Namespace
