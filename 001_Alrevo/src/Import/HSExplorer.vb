' Imports dives from a tab-separated text export in which each dive begins with a "Dive Record
' Number" line and carries labelled header lines, a gas mix table and a sample table.
' CreatePreview scans the file once to build the preview list of dive numbers with dates, and
' Import scans it again, importing the records whose index is selected in m_PreviewListSel or all
' of them when m_ImportAll is set. For each imported record, Import fills a Dive, builds its
' profiles with a ProfileBuilder, optionally adds it to m_DiveList and m_DiveTable, and raises
' ImportProgress.
Imports Alrevo.Logbook
Imports Alrevo.Converter
Imports Alrevo.Calculations

Imports System.IO
Imports System.Text

Namespace Alrevo.Import
Public Class HSExplorer
    Inherits ImportBase

    Public Sub New()
    End Sub

#Region " Preview creation "
    Public Overrides Sub CreatePreview()
        Dim DiveNumber As String
        Dim line As String = ""
        Dim stream As StreamReader
        Dim dataLine As String()
        Dim dateLine As String()
        Dim divedate As Date

        stream = New StreamReader(m_ImportFile, Encoding.Default, True)
        Try

        ClearPreview()
        DiveNumber = ""
        Do While stream.EndOfStream = False
            line = stream.ReadLine
            ' A record number that is not numeric is read as hexadecimal; the number is held until
            ' the record's Date line completes the preview entry.
            If line.StartsWith("Dive Record Number") Then
                dataLine = Split(line, " - ")
                If IsNumeric(dataLine(1)) = False Then
                    DiveNumber = HexToDez(dataLine(1))
                Else
                    DiveNumber = dataLine(1)
                End If
            ElseIf line.StartsWith("Date") Then
                ' The date is the text after " - " in the first tab field, in
                ' month/day/two-digit-year order with "20" prefixed, so "Date - 03/15/12" becomes
                ' 15 March 2012.
                dataLine = Split(line, vbTab)
                dateLine = Split(dataLine(0), " - ")
                dateLine = Split(dateLine(1), "/")
                divedate = New Date(CInt("20" & dateLine(2)), CInt(dateLine(0)), CInt(dateLine(1)))
                DiveNumber &= " - " & divedate.ToShortDateString

                ' An entry is added per Date line, while Import counts records by their "Dive
                ' Record Number" lines, so preview indices match Import's lineNr only when each
                ' record has exactly one Date line.
                m_PreviewList.Add(DiveNumber)
            End If
        Loop

        Finally
            stream.Close()
        End Try

    End Sub
#End Region
#Region " Import "
    Public Delegate Sub ImportProgressEventHandler(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
    Public Event ImportProgress As ImportProgressEventHandler

    Public Overloads Overrides Sub Import()
        Dim ImportNr As Integer
        Dim ObtavanNr As Integer
        Dim TotalNr As Integer
        Dim Count As Integer
        Dim line As String = ""
        Dim dataLine As String()
        Dim dateLine As String()
        Dim timeLine As String()
        Dim stream As StreamReader
        Dim lineNr As Integer = 0
        Dim profileBuilder1 As New ProfileBuilder
        Dim obtaVan As Dive
        Dim actValue As Single
        Dim tempValue As String
        Dim temp As Single = -999
        Dim actTime As DateTime
        Dim lastGas As Integer
        Dim lastPress As Single = 0
        Dim tankList As New Dictionary(Of Integer, Tank)
        Dim tankUsed As New Dictionary(Of Integer, Tank)

        ClearDives()
        Count = 0
        If m_ImportAll = True Then
            TotalNr = m_PreviewList.Count
        Else
            TotalNr = m_PreviewListSel.Count
        End If

        stream = New StreamReader(m_ImportFile, Encoding.Default, True)
        Try
        ' Loop through file
        Do While stream.EndOfStream = False
            line = stream.ReadLine

            If line.StartsWith("Dive Record Number") Then
                ' Next dive logbook entry
                dataLine = Split(line, " - ")

                ' lineNr counts every record header, imported or not, so it is the record's
                ' position in the preview list.
                If (m_PreviewListSel.Contains(lineNr) Or m_ImportAll = True) Then
                    obtaVan = New Dive

                    If IsNumeric(dataLine(1)) = False Then
                        ImportNr = HexToDez(dataLine(1))
                    Else
                        ImportNr = dataLine(1)
                    End If
                    ObtavanNr = GetLastDiveNumber() + 1
                    obtaVan.Number = ObtavanNr
                    obtaVan.Computer = "HS Explorer"

                    ' The first read skips the line after the header; the second is the date/time
                    ' line, whose second tab field holds the time as four digits after " - ", so
                    ' "1435" gives 14:35.
                    line = stream.ReadLine
                    line = stream.ReadLine
                    dataLine = Split(line, vbTab)
                    dateLine = Split(dataLine(0), " - ")
                    dateLine = Split(dateLine(1), "/")
                    timeLine = Split(dataLine(1), " - ")

                    ' Date & time
                    actTime = New Date(CInt("20" & dateLine(2)), CInt(dateLine(0)), CInt(dateLine(1)), _
                                      CInt(timeLine(1).Substring(0, 2)), CInt(timeLine(1).Substring(2, 2)), 0)

                    ' Divedate
                    obtaVan.Divedate = actTime.ToShortDateString
                    ' Entrytime
                    obtaVan.Entrytime = ToEntrytime(actTime)

                    ' Surface interval
                    line = stream.ReadLine
                    dataLine = Split(line, " - ")
                    ' Thousands separators are removed from the surface interval.
                    obtaVan.Surfint = dataLine(1).Replace(",", "")

                    ' Altitude
                    line = stream.ReadLine
                    dataLine = Split(line, " - ")
                    obtaVan.Altitude = dataLine(1)

                    ' Read tank data
                    Dim tankID As Integer
                    ' Skips ahead to the mix table header, then past one more line, so the second
                    ' read lands on the first tank row.
                    Do While line.StartsWith("Mix" & vbTab & "Composition") = False
                        line = stream.ReadLine()
                    Loop
                    line = stream.ReadLine()
                    line = stream.ReadLine()
                    tankList.Clear()
                    tankUsed.Clear()
                    ' Tank rows run up to a "(null)" line; column 0 is the tank ID, and a repeated
                    ' ID makes Dictionary.Add throw.
                    Do While line.StartsWith("(null)") = False
                        dataLine = Split(line, vbTab)
                        tankID = CInt(dataLine(0))
                        tankList.Add(tankID, New Tank(tankID, "", dataLine(3), dataLine(2)))

                        line = stream.ReadLine()
                    Loop

                    ' Divetime
                    Do While line.StartsWith("Dive Time") = False
                        line = stream.ReadLine
                    Loop
                    dataLine = Split(line, " - ")
                    ' Only the first four characters after " - " are kept as the dive time.
                    obtaVan.Divetime = dataLine(1).Substring(0, 4)

                    ' Max depth
                    line = stream.ReadLine
                    dataLine = Split(line, " - ")
                    ' A "(ft)" label marks the depth as feet, converted to metres and rounded to
                    ' two decimals.
                    If dataLine(0).Contains("(ft)") Then
                        obtaVan.Depth = Math.Round(Units.ToMeter(ToComma(dataLine(1))), 2)
                    Else
                        obtaVan.Depth = ToComma(dataLine(1))
                    End If

                    Do Until line.StartsWith("Sec's")
                        line = stream.ReadLine
                    Loop
                    ' The sample header names the units: "Feet" and "Deg F" switch on conversion
                    ' of each sample's depth and temperature.
                    Dim convFeet As Boolean = line.Contains("Feet")
                    Dim convTemp As Boolean = line.Contains("Deg F")

                    lastGas = 0
                    ' Per-dive state is reset here because these variables are declared once for
                    ' the whole file.
                    temp = -999
                    lastPress = 0
                    profileBuilder1.Clear()
                    ' A call without a value is appended before and after the samples.
                    profileBuilder1.Append1()
                    Do Until line.StartsWith("Dive OTU")
                        line = stream.ReadLine

                        If line.StartsWith("Dive OTU") = False Then
                            ' Sample columns are 0 a time value, 1 the mode ("CC" marks
                            ' rebreather), 2 the tank ID, 3 the depth, 4 the temperature and
                            ' optionally 5 a pressure.
                            dataLine = Split(line, vbTab)

                            actValue = ToComma(dataLine(3))
                            If convFeet = True Then actValue = Math.Round(Units.ToMeter(actValue), 2)
                            profileBuilder1.Append1(actValue)

                            ' A non-numeric temperature comes back as the -999 fallback and is
                            ' skipped, so temp keeps the last valid reading; nothing is written to
                            ' profile 2 until a first reading has been seen.
                            tempValue = Format.ToComma(dataLine(4), -999)
                            If IsNumeric(tempValue) = True And tempValue <> "-999" Then
                                temp = CSng(tempValue)
                                If convTemp = True Then temp = Math.Round(Units.ToCelsius(temp), 2)
                            End If

                            tankID = CInt(dataLine(2))
                            ' Tanks referenced by samples but missing from the mix table are
                            ' ignored; each listed tank is recorded in tankUsed the first time a
                            ' sample uses it.
                            If tankList.ContainsKey(tankID) = True Then
                                tankList.Item(tankID).Rebreather = Format.ToBoolean(dataLine(1), "CC")
                                If tankUsed.ContainsKey(tankID) = False Then
                                    tankUsed.Add(tankID, tankList.Item(tankID))
                                End If
                            End If

                            If temp > -999 Then profileBuilder1.Append2(temp, Nothing, tankID, 0)

                            If dataLine.Length > 5 Then
                                tempValue = Format.ToComma(dataLine(5), -999)
                                If IsNumeric(tempValue) = True And tempValue <> "-999" Then
                                    lastPress = CSng(tempValue)
                                End If
                            End If
                            ' The last valid pressure is carried forward, so rows without column 5
                            ' repeat it; nothing is appended while it is still 0.
                            If lastPress > 0 Then profileBuilder1.Append5(lastPress)

                            ' lastGas holds column 0 of the first sample row and becomes the
                            ' dive's ProfileInt.
                            If lastGas = 0 Then lastGas = CInt(CSng(dataLine(0)))
                        End If
                    Loop
                    profileBuilder1.Append1()

                    profileBuilder1.CalcValues()
                    obtaVan.ProfileInt = lastGas
                    obtaVan.Profile = profileBuilder1(1)
                    obtaVan.Profile2 = profileBuilder1(2)
                    obtaVan.Profile5 = profileBuilder1(5)
                    ' The water temperature is the minimum temperature collected in the profile.
                    obtaVan.Watertemp = profileBuilder1.MinTemp(True)

                    ' Tanks
                    If tankUsed.Count > 0 Then
                        obtaVan.TankList.Clear()
                        For Each sT As KeyValuePair(Of Integer, Tank) In tankUsed
                            ' Tank ID 0 sets the dive's own O2, He and CCR supply type instead of
                            ' entering TankList.
                            If sT.Value.ID = 0 Then
                                obtaVan.O2 = sT.Value.O2
                                obtaVan.He = sT.Value.He
                                If sT.Value.Rebreather = True Then
                                    obtaVan.SupplyType = eSupplyType.CCR
                                End If
                            Else
                                obtaVan.TankList.Add(sT.Value)
                            End If
                        Next
                    End If

                    ' Add to list
                    If m_AddToList = True Then
                        m_DiveList.Add(obtaVan)
                    End If

                    ' Add to table
                    If m_AddToTable = True Then
                        ' Queued UpdateIDs are consumed in order, one per imported dive, so
                        ' existing entries are updated before new ones are appended.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            ObtavanNr = AddDiveToTable(obtaVan, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            ObtavanNr = AddDiveToTable(obtaVan, m_DiveTable)
                        End If
                    End If

                    Count += 1
                    RaiseEvent ImportProgress(ImportNr, ObtavanNr, Count, TotalNr)
                End If
                lineNr += 1
            End If
        Loop
        Finally
            stream.Close()
        End Try
    End Sub
#End Region
End Class
End Namespace
