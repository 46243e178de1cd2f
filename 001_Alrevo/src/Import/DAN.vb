' Reads a pipe-delimited dive log export line by line and acts on the three-letter prefix of each
' line. File and recorder headers set the format, device and unit state, and a dive header starts
' a dive. The lines between a profile marker and a closing brace become samples, and a dive
' trailer finishes the dive and stores it if it is selected. CreatePreview lists one entry per
' dive header, and Import uses those positions to decide which dives to keep, so the preview must
' be built first. Unit flags and the dive start time are kept in fields between calls, so later
' segment lines depend on earlier ones.
Namespace Alrevo.Import

    Public Class DAN
        Inherits ImportBase

        ''' <summary>
        ''' Raised once per stored dive with the number read from the file, the number it was stored
        ''' under, the running count and the expected total.
        ''' </summary>
        Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
        ''' <summary>
        ''' StartDate is set by the dive header and subtracted from EndDate in the trailer to get
        ''' the dive time, so a trailer always pairs with the most recent header.
        ''' </summary>
        Dim StartDate, EndDate As DateTime
        ''' <summary>
        ''' These unit flags are set by the recorder header and all start False, so a file without
        ''' that line is read as meters, Celsius, bar and liters. They carry over to every later
        ''' dive until another recorder header replaces them.
        ''' </summary>
        Dim FUnitFeet As Boolean
        Dim FUnitCuft As Boolean
        Dim FUnitPsi As Boolean
        Dim FUnitFahrenh As Boolean

        ''' <summary>
        ''' When True, the deco flag of every profile sample stays False whatever the file says.
        ''' </summary>
        Property SuppressWarnDeco As Boolean
            Get
                SuppressWarnDeco = m_SuppressWarnDeco
            End Get
            Set(value As Boolean)
                m_SuppressWarnDeco = value
            End Set
        End Property
        Dim m_SuppressWarnDeco As Boolean

        ''' <summary>
        ''' ParseFSH assigns only Level1 or Level3; Level2 is never set here.
        ''' </summary>
        Enum eDanFormat
            Level1
            Level2
            Level3
        End Enum

        ReadOnly Property DanFormat As eDanFormat
            Get
                DanFormat = m_DanFormat
            End Get
        End Property
        Dim m_DanFormat As eDanFormat

        ReadOnly Property DanFileSendingApp As String
            Get
                DanFileSendingApp = m_DanFileSendingApp
            End Get
        End Property
        Dim m_DanFileSendingApp As String

        ReadOnly Property DanComputer As String
            Get
                DanComputer = m_DanComputer
            End Get
        End Property
        Dim m_DanComputer As String

        ReadOnly Property DanComputerSerial As String
            Get
                DanComputerSerial = m_DanComputerSerial
            End Get
        End Property
        Dim m_DanComputerSerial As String

        ''' <summary>
        ''' Holds the last application block read: the text inside the braces for a single-line
        ''' block, or the collected lines for a multi-line one.
        ''' </summary>
        ReadOnly Property DanAppReserved As String
            Get
                DanAppReserved = m_DanAppReserved
            End Get
        End Property
        Dim m_DanAppReserved As String

        ''' <summary>
        ''' Adds one entry per dive header in file order, built from field 1 and the short date of
        ''' field 5, so entry positions match the dive counter Import uses for selection.
        ''' </summary>
        Public Overrides Sub CreatePreview()

            ' Import opens the file with the same encoding and byte order mark detection, so both
            ' passes see the same lines.
            Dim SR As New System.IO.StreamReader(m_ImportFile, System.Text.Encoding.Default, True)
            Dim sLine, Entry As String
            Dim DateD As DateTime
            Dim Values() As String

            ClearPreview()
            Try
            Do While Not SR.EndOfStream
                sLine = SR.ReadLine()
                If sLine.ToUpper.StartsWith("ZDH") Then
                    Values = Split(sLine, "|")
                    DateD = ParseDateString(Values(5))
                    Entry = Values(1) & " - " & DateD.ToShortDateString
                    m_PreviewList.Add(Entry)
                End If
            Loop

            Finally
            SR.Close()
            End Try
        End Sub

        ''' <summary>
        ''' A single pass that works as a small state machine: outside a profile each line is
        ''' dispatched by its prefix, and inside a profile every line is a sample until a line
        ''' containing a closing brace ends it.
        ''' </summary>
        Public Overrides Sub Import()

            Dim DiveNr, AsNr As Integer
            Dim TempDive As New Logbook.Dive
            Dim ProfileB As New Logbook.ProfileBuilder
            Dim skip, inDiveB As Boolean
            Dim sLine As String
            Dim doneCount, doneTotal As Integer
            Dim SR As System.IO.StreamReader

            ' Zero-based index of the current dive header; it starts at -1 so the first header
            ' becomes 0, matching the first preview entry.
            Dim iDives As Integer = -1
            Dim LineBuilder As New System.Text.StringBuilder

            ClearDives()
            doneCount = 0
            ' The progress total comes from the preview lists, so without an earlier CreatePreview
            ' it is zero.
            If m_ImportAll Then doneTotal = m_PreviewList.Count Else doneTotal = m_PreviewListSel.Count

            SR = New System.IO.StreamReader(m_ImportFile, System.Text.Encoding.Default, True)

            Try
            Do While Not SR.EndOfStream
                sLine = SR.ReadLine()

                If Not inDiveB Then

                    Select Case (Left(sLine, 3)).ToUpper
                        Case "FSH"
                            ParseFSH(sLine)
                        Case "ZRH"
                            ParseZRH(sLine)
                        Case "ZAR"
                            ' A block that opens and closes on one line is parsed at once;
                            ' otherwise skip switches on collection of the following lines.
                            If sLine.EndsWith("}") AndAlso Not skip Then
                                ParseZAR(sLine, TempDive)
                            Else
                                skip = True
                            End If
                        Case "ZDH"
                            iDives += 1

                            inDiveB = False

                            ' A dive that is still unnumbered is reused, so data from an
                            ' application block read before this header stays on the dive.
                            ' TempDive is replaced after every trailer, so this normally holds.
                            If TempDive.Number <> 0 Then TempDive = New Logbook.Dive
                            ParseZDH(sLine, TempDive)

                            ' DiveNr keeps the file's number for the progress event, while the
                            ' dive itself is renumbered to follow the highest existing number.
                            DiveNr = TempDive.Number
                            AsNr = GetLastDiveNumber() + 1
                            TempDive.Number = AsNr
                            TempDive.Computer = m_DanComputer

                        Case "ZDP"
                            ProfileB.Clear()
                            inDiveB = True

                        Case "ZDT"
                            ParseZDT(sLine, TempDive)
                            ' Unselected dives are still parsed but not stored.
                            If m_PreviewListSel.Contains(iDives) Or m_ImportAll Then
                                If m_AddToList Then m_DiveList.Add(TempDive)
                                If m_AddToTable Then
                                    ' When updating, existing IDs are used in order, one per
                                    ' stored dive. Once the list is empty, further dives are added
                                    ' as new, and AsNr takes the number returned by the table.
                                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                                        AsNr = AddDiveToTable(TempDive, m_DiveTable, UpdateIDs(0))
                                        UpdateIDs.RemoveAt(0)
                                    Else
                                        AsNr = AddDiveToTable(TempDive, m_DiveTable)
                                    End If

                                End If

                                doneCount += 1
                                RaiseEvent ImportProgress(DiveNr, AsNr, doneCount, doneTotal)
                            End If
                            ' A fresh dive after every trailer means the next application block or
                            ' header starts from empty data.
                            TempDive = New Logbook.Dive

                        Case Else
                            ' While collecting, only lines with an unknown prefix are added, each
                            ' followed by CRLF. The opening ZAR line and the closing line are not
                            ' part of the text passed to ParseZAR.
                            If skip Then
                                If sLine.EndsWith("}") Then
                                    ParseZAR(LineBuilder.ToString, TempDive)
                                    skip = False
                                    LineBuilder.Length = 0
                                Else
                                    LineBuilder.Append(sLine).Append(vbCrLf)
                                End If
                            End If

                    End Select
                Else
                    ' Any line containing a closing brace ends the profile, so a sample line
                    ' cannot contain one.
                    If sLine.Contains("}") Then
                        inDiveB = False
                        ' The builder is cleaned up before the channels are copied out; channel 1
                        ' is always assigned, channels 2 to 5 only when they hold data.
                        ProfileB.FixZeroValuesAtStart()
                        ProfileB.EnsureZeroDepthEnd()
                        TempDive.Profile = ProfileB(1)
                        If Not ProfileB.IsEmptyProfile(2) Then TempDive.Profile2 = ProfileB(2)
                        If Not ProfileB.IsEmptyProfile(3) Then TempDive.Profile3 = ProfileB(3)
                        If Not ProfileB.IsEmptyProfile(4) Then TempDive.Profile4 = ProfileB(4)
                        If Not ProfileB.IsEmptyProfile(5) Then TempDive.Profile5 = ProfileB(5)
                    Else
                        ParseZDP(sLine, ProfileB, TempDive)
                    End If

                End If

            Loop
            Finally
            SR.Close()
            End Try

        End Sub

        ''' <summary>
        ''' Field 2 names the sending application, and field 3 equal to ZXL in any case selects
        ''' Level3; anything else selects Level1.
        ''' </summary>
        Private Sub ParseFSH(strLine As String)

            Dim values() As String

            values = Split(strLine, "|")
            m_DanFileSendingApp = values(2)
            If values(3).ToUpper = "ZXL" Then
                m_DanFormat = eDanFormat.Level3
            Else
                m_DanFormat = eDanFormat.Level1
            End If

        End Sub

        ''' <summary>
        ''' Fields 2 and 3 give the device and its serial, and fields 4, 6, 7 and 8 set the unit
        ''' flags; field 5 is not read.
        ''' </summary>
        Private Sub ParseZRH(strLine As String)

            Dim values() As String

            values = Split(strLine, "|")
            m_DanComputer = values(2)
            m_DanComputerSerial = values(3)

            'depth units
            Select Case values(4)

                ' Only these two codes mean feet; any other depth unit is treated as meters.
                Case "FSWG", "FFWG"
                    FUnitFeet = True
                Case Else
                    FUnitFeet = False

            End Select

            ' Temperature matches only an exact upper-case F, while the pressure and volume codes
            ' are compared by prefix, ignoring case.
            If values(6) = "F" Then FUnitFahrenh = True Else FUnitFahrenh = False

            If values(7).ToUpper.StartsWith("PSI") Then FUnitPsi = True Else FUnitPsi = False

            If values(8).ToUpper.StartsWith("CF") Then
                FUnitCuft = True
            Else
                FUnitCuft = False
            End If

        End Sub

        ''' <summary>
        ''' A single line wrapped in ZAR{ } is stored without its wrapper. Any other text is stored
        ''' as it is, and if it begins with the expected XML root tag it is parsed for device model,
        ''' memo, rating and location.
        ''' </summary>
        Private Sub ParseZAR(ByVal strLine As String, ByRef NewDive As Logbook.Dive)

            If strLine.StartsWith("ZAR{") AndAlso strLine.EndsWith("}") Then
                ' For example, ZAR{abc} loses its four-character prefix to give abc} and then its
                ' last character to give abc.
                m_DanAppReserved = strLine.Remove(0, 4)
                If m_DanAppReserved.Length > 0 Then m_DanAppReserved = m_DanAppReserved.Remove(m_DanAppReserved.Length - 1)

            Else
                m_DanAppReserved = strLine
                If m_DanAppReserved.StartsWith("<OCEANIC>") Then

                    ' Only the multi-line path reaches this XML branch, because a single-line
                    ' block always takes the first branch. The model read here replaces the device
                    ' name set by the recorder header.
                    Dim xDoc As XDocument = XDocument.Parse(m_DanAppReserved)
                    Dim i As Integer
                    Dim Values() As String
                    Dim lat, lon As Double

                    m_DanComputer = xDoc.Element("OCEANIC").Element("PDC_MODEL").Value
                    NewDive.Comments = xDoc.Element("OCEANIC").Element("DIVEMEMO").Value
                    NewDive.Rating = Converter.Format.ToNumericInt(xDoc.Element("OCEANIC").Element("RATING").Value)


                    ' LOCATION is a comma list of NAME[value] tokens. GPS spans two tokens,
                    ' GPS[lat and lon], so the longitude is taken from the next token with its
                    ' bracket trimmed.
                    Values = xDoc.Element("OCEANIC").Element("LOCATION").Value.Split(","c)
                    For i = 0 To Values.Length - 1

                        Select Case True

                            Case Values(i).StartsWith("GPS")
                                lat = Converter.Format.ToComma(Values(i).Substring(Values(i).IndexOf("[") + 1))
                                lon = Converter.Format.ToComma(Values(i + 1).TrimEnd("]"c))
                            Case Values(i).StartsWith("LOCNAME")
                                NewDive.Place = Values(i).Substring(Values(i).IndexOf("[") + 1).TrimEnd(CType("]", Char))
                                ' Coordinates are applied only when the place name token is
                                ' reached and both are non-zero, so GPS must come before LOCNAME
                                ' to be used.
                                If lat <> 0 AndAlso lon <> 0 Then ParseLatLon(NewDive, lat, lon, True)
                            Case Values(i).StartsWith("CITY")
                                NewDive.City = Values(i).Substring(Values(i).IndexOf("[") + 1).TrimEnd(CType("]", Char))
                            Case Values(i).StartsWith("COUNTRY")
                                NewDive.Country = Values(i).Substring(Values(i).IndexOf("[") + 1).TrimEnd(CType("]", Char))

                        End Select

                    Next

                End If

            End If

        End Sub

        ''' <summary>
        ''' Fills the dive from its header and keeps the start time in StartDate for ParseZDT.
        ''' </summary>
        Private Sub ParseZDH(ByVal strLine As String, ByRef NewDive As Logbook.Dive)

            Dim values() As String

            values = Split(strLine, "|")
            NewDive.Number = values(1)

            Dim ProfileType As String = values(4)
            ' The sample interval is Q followed by a number and a unit, stored in seconds: Q30S
            ' gives 30 and Q2M gives 120. Any other suffix leaves ProfileInt unchanged.
            If ProfileType.ToUpper.StartsWith("Q") Then
                ProfileType = ProfileType.Remove(0, 1)
                If ProfileType.ToUpper.EndsWith("S") Then
                    NewDive.ProfileInt = Converter.Format.ToNumericInt(ProfileType.Remove(ProfileType.Length - 1))
                ElseIf ProfileType.ToUpper.EndsWith("M") Then
                    NewDive.ProfileInt = Converter.Format.ToNumericInt(ProfileType.Remove(ProfileType.Length - 1)) * 60
                End If
            End If

            StartDate = ParseDateString(values(5))
            NewDive.Divedate = StartDate.ToShortDateString()
            NewDive.Entrytime = Converter.Format.ToEntrytime(StartDate)

            ' Air temperature and tank size are taken only when greater than zero, so zero or
            ' below leaves the dive's value untouched; imperial values are converted first.
            If Converter.Format.ToComma(values(6)) > 0 Then
                If FUnitFahrenh Then
                    NewDive.Airtemp = CDbl(Calculations.Units.ToCelsius(Converter.Format.ToComma(values(6))))
                Else
                    NewDive.Airtemp = Converter.Format.ToComma(values(6))
                End If
            End If

            If Converter.Format.ToComma(values(7)) > 0 Then
                If FUnitCuft Then
                    NewDive.Tanksize = CDbl(Calculations.Units.ToLiter(Converter.Format.ToComma(values(7))))
                Else
                    NewDive.Tanksize = Converter.Format.ToComma(values(7))
                End If
            End If

            ' Altitude is field 10, present only when the line has at least eleven fields.
            If values.Length > 10 Then
                NewDive.Altitude = values(10)
            End If

        End Sub

        ''' <summary>
        ''' Turns one sample line into one entry in each of the five builder channels, so the
        ''' channels stay the same length. Any field the line lacks stays zero or False.
        ''' </summary>
        Private Sub ParseZDP(ByVal strLine As String, ByRef ProfileB As Logbook.ProfileBuilder, ByRef TempDive As Logbook.Dive)
            Dim Values() As String

            Values = Split(strLine, "|")
            Dim Depth As Single
            ' UBound is the highest index, so this needs at least three fields; depth in feet is
            ' converted to meters.
            If UBound(Values) >= 2 Then
                If FUnitFeet Then
                    Depth = Calculations.Units.ToMeter(Converter.Format.ToComma(Values(2)))
                Else
                    Depth = Converter.Format.ToComma(Values(2))
                End If
            End If

            Dim buddyL() As String
            Dim TankO2, TankHe As Double
            Dim n, deco As Boolean
            Dim PN As Single
            Dim SC As Single
            Dim NDL As Single
            Dim CeilingCritic As Single
            Dim pre As Single
            Dim TimeAlarm, DepthAlarm As Single
            Dim TankID As Integer
            ' Field 3 is a gas code written as kind.digits. Kind 1 is 21 and 0, kind 2 gives
            ' oxygen, and kind 6 packs oxygen and helium as two three-digit groups, so 6.018045
            ' gives 18 and 45. Other kinds leave both at zero, and the tank is still looked up.
            If UBound(Values) >= 3 Then
                buddyL = Values(3).Split("."c)
                If buddyL.Length = 2 AndAlso IsNumeric(buddyL(1)) Then

                    Select Case buddyL(0)

                        Case CStr(1)
                            TankO2 = 21 : TankHe = 0
                        Case CStr(2)
                            TankO2 = buddyL(1) : TankHe = 0
                        Case CStr(6)
                            TankO2 = buddyL(1).Substring(0, 3) : TankHe = buddyL(1).Substring(3, 3)

                    End Select

                    ' Values above 100 are read as tenths, so 2.320 becomes 32.
                    If TankO2 > 100 Then TankO2 /= 10
                    If TankHe > 100 Then TankHe /= 10

                    TankID = GetTankID(TempDive, TankO2, TankHe)

                End If
            End If

            If UBound(Values) >= 4 Then
                pre = Converter.Format.ToComma(Values(4))
            End If

            n = False
            If UBound(Values) >= 5 AndAlso Values(5).ToUpper = "T" Then n = True

            deco = False
            ' SuppressWarnDeco affects only the deco flag; the flag in field 5 is always read.
            If UBound(Values) >= 6 And Not m_SuppressWarnDeco Then
                If Values(6).ToUpper = "T" Then deco = True
            End If

            ' Field 7 uses the depth unit, field 8 the temperature unit, and fields 10 and 11 the
            ' pressure unit; fields 9 and 12 are not read.
            If UBound(Values) >= 7 Then
                If FUnitFeet Then
                    NDL = Calculations.Units.ToMeter(Converter.Format.ToComma(Values(7)))
                Else
                    NDL = Converter.Format.ToComma(Values(7))
                End If
            End If

            If UBound(Values) >= 8 AndAlso Values(8) <> "" Then
                If FUnitFahrenh Then
                    CeilingCritic = Calculations.Units.ToCelsius(Converter.Format.ToComma(Values(8)))
                Else
                    CeilingCritic = Converter.Format.ToComma(Values(8))
                End If
            End If

            If UBound(Values) >= 10 AndAlso Values(10) <> "" Then
                If FUnitPsi Then
                    TimeAlarm = Calculations.Units.ToBar(Converter.Format.ToComma(Values(10)))
                Else
                    TimeAlarm = Converter.Format.ToComma(Values(10))
                End If
            End If

            If UBound(Values) >= 11 AndAlso Values(11) <> "" Then
                If FUnitPsi Then
                    DepthAlarm = Calculations.Units.ToBar(Converter.Format.ToComma(Values(11)))
                Else
                    DepthAlarm = Converter.Format.ToComma(Values(11))
                End If
            End If

            ' Fields 13 and 14, like field 4, are taken without unit conversion.
            If UBound(Values) >= 13 Then
                PN = Converter.Format.ToComma(Values(13))
            End If

            If UBound(Values) >= 14 Then
                SC = Converter.Format.ToComma(Values(14))
            End If

            ' Channel 1 gets the depth and the two flags, channel 2 fields 8 and 10 with the tank,
            ' channel 3 field 11, channel 4 field 7 rounded by CInt, and channel 5 fields 4, 14
            ' and 13.
            ProfileB.Append1(Depth, False, False, n, deco, False)
            ProfileB.Append2(CeilingCritic, TimeAlarm, TankID, 0)
            ProfileB.Append3(DepthAlarm, 0, 0, 0)
            ProfileB.Append4(0, 0, CInt(NDL))
            ProfileB.Append5(pre, 0, 0, SC, PN, 0)

        End Sub

        ''' <summary>
        ''' Field 3 is the maximum depth and field 4 the end time. The dive time is the difference
        ''' from StartDate in minutes, so a start at 10:00:00 and an end at 10:45:30 give 45.5.
        ''' </summary>
        Private Sub ParseZDT(ByVal strLine As String, ByRef NewDive As Logbook.Dive)

            Dim values() As String

            values = Split(strLine, "|")
            If FUnitFeet Then
                NewDive.Depth = Calculations.Units.ToMeter(Converter.Format.ToComma(values(3)))
            Else
                NewDive.Depth = Converter.Format.ToComma(values(3))
            End If

            EndDate = ParseDateString(values(4))
            NewDive.Divetime = EndDate.Subtract(StartDate).TotalMinutes
            ' Water temperature follows the air temperature rule: only positive values are stored,
            ' converted from Fahrenheit when needed.
            If Converter.Format.ToComma(values(5)) > 0 Then
                If FUnitFahrenh Then
                    NewDive.Watertemp = CDbl(Calculations.Units.ToCelsius(Converter.Format.ToComma(values(5))))
                Else
                    NewDive.Watertemp = Converter.Format.ToComma(values(5))
                End If

            End If


        End Sub

        ''' <summary>
        ''' Removes the dots and chooses fields by the remaining length. Up to 8 characters give
        ''' year, month and day, 9 to 12 add hour and minute, and 14 or more add seconds. An empty
        ''' value, or exactly 13 characters, yields the current time.
        ''' </summary>
        Private Function ParseDateString(Value As String) As Date
            'YYYY.MM.DD.HH.MM.SS

            Dim Zeitstempel As String
            Dim DTime As DateTime


            Zeitstempel = Value.Replace(".", "")

            If Zeitstempel.Length > 0 And Zeitstempel.Length <= 8 Then
                DTime = New DateTime(CInt(Zeitstempel.Substring(0, 4)), CInt(Zeitstempel.Substring(4, 2)), _
                CInt(Zeitstempel.Substring(6, 2)))
            ElseIf Zeitstempel.Length > 8 And Zeitstempel.Length <= 12 Then
                ' Mid past the end returns an empty string and Val of that is 0, so a 10-character
                ' yyyyMMddHH value gives that hour with minute 0.
                DTime = New DateTime(CInt(Zeitstempel.Substring(0, 4)), CInt(Zeitstempel.Substring(4, 2)), _
                 CInt(Zeitstempel.Substring(6, 2)), CInt(Val(Mid(Zeitstempel, 9, 2))), CInt(Val(Mid(Zeitstempel, 11, 2))), 0)
            ElseIf Zeitstempel.Length >= 14 Then
                DTime = New DateTime(CInt(Zeitstempel.Substring(0, 4)), CInt(Zeitstempel.Substring(4, 2)), _
               CInt(Zeitstempel.Substring(6, 2)), CInt(Zeitstempel.Substring(8, 2)), CInt(Zeitstempel.Substring(10, 2)), _
               CInt(Zeitstempel.Substring(12, 2)))
            Else
                DTime = Now()
            End If
            ParseDateString = DTime

        End Function


    End Class

End Namespace
