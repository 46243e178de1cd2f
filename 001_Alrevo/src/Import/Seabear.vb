' Imports dives from one or more semicolon-separated text logs, with one dive per file in
' m_ImportFiles. CreatePreview builds one entry per file from the "//DIVE NR:" header and the
' first date line, so preview index i is file i. Import parses each selected file in three phases:
' header lines until the column-name row, then skipping until a blank line, then one profile
' sample per line. Samples are fed into a single ProfileBuilder that is cleared per file. Its
' computed depth, time and temperature fill the dive, and a file that throws is still counted and
' reported with -1 as its dive number.
Imports DevExpress.Xpf.Core
Imports Alrevo.Converter


Namespace Alrevo.Import
    Public Class Seabear
        Inherits ImportBase

        'ImportProgress Eventhandler
        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)

        '#### create import data preview ####
        Public Overrides Sub CreatePreview()
            Dim srchLine, DiveNum As String
            Dim tmpdat As DateTime

            ' Emptied first so entries stay aligned with file indexes on repeated calls.
            ClearPreview()

            'loop through all files
            For i As Integer = 0 To UBound(m_ImportFiles)
                ' m_ImportFile is overwritten on each pass, so after the loop it holds the last
                ' file.
                m_ImportFile = m_ImportFiles(i)

                'read file to array
                Dim lines As String() = System.IO.File.ReadAllLines(m_ImportFile, System.Text.Encoding.Default)
                ' Reset per file so one file's number does not leak into the next file's entry
                ' when its header lacks a dive number.
                DiveNum = ""

                For Each srchLine In lines
                    'DiveNr
                    If srchLine.StartsWith("//DIVE NR: ") Then
                        ' Takes the text after the first ": ", e.g. "//DIVE NR: 12" gives "12".
                        DiveNum = srchLine.Substring(srchLine.IndexOf(": ") + 2)
                    End If

                    'Date & Time
                    If srchLine.Length > 5 AndAlso DateTime.TryParse(srchLine.Substring(2), tmpdat) Then
                        DiveNum = DiveNum & " - " & tmpdat.ToString
                        Exit For
                    End If

                Next

                'Add To PreviewList
                m_PreviewList.Add(DiveNum)
            Next
        End Sub

        '#### Import everything ####
        Public Overrides Sub Import()
            Dim srchLine As String
            Dim CurDive As Logbook.Dive
            Dim tmpDivePro As New Logbook.ProfileBuilder
            Dim z, i, y As Integer
            Dim dicHeader As New Dictionary(Of String, Integer)
            Dim headerFields() As String
            Dim tmpdat As DateTime
            Dim tmpdiveline, tmpProfileVersion As String
            Dim tmpIsHeader, tmpIsProfile As Boolean
            Dim tmpDepth, tmpTemp As Single
            Dim tmpNDT, tmpCurCeiling, tmpTankPress, tmpTankid As Integer
            Dim tmpBailout() As String
            Dim DNum, CurCount, DCount As Integer


            'Reset Divelist
            ClearDives()

            'Optimize Counts
            CurCount = 0
            ' Import all counts every file; otherwise only the selected preview entries are
            ' counted, and these are also the files processed below.
            DCount = If(m_ImportAll, UBound(m_ImportFiles) + 1, m_PreviewListSel.Count)

            'loop through all files
            For i = 0 To UBound(m_ImportFiles)
                ' Index i is both the file index and the preview index, which matches how
                ' CreatePreview filled m_PreviewList.
                If m_PreviewListSel.Contains(i) Or m_ImportAll Then
                    Try
                        m_ImportFile = m_ImportFiles(i)

                        'read file to array
                        Dim TmpLines As New List(Of String)
                        Dim lines As String() = System.IO.File.ReadAllLines(m_ImportFile, System.Text.Encoding.Default)

                        'Check Android Files
                        If lines.Length > 1 AndAlso lines(1) = "" Then
                            For z = 0 To lines.Length - 1 Step 2
                                TmpLines.Add(lines(z))
                            Next
                        Else
                            TmpLines = New List(Of String)(lines)
                        End If

                        'setup variables
                        tmpProfileVersion = ""
                        tmpIsHeader = True
                        tmpIsProfile = False
                        ' Column positions are rebuilt for each file, since the profile header may
                        ' differ from file to file.
                        dicHeader.Clear()

                        'Init Divelist
                        CurDive = New Logbook.Dive
                        ' The default number is one past the highest existing dive. A "//DIVE NR:"
                        ' header later overwrites DNum but not CurDive.Number, so it only affects
                        ' the reported number when the dive is not written to the table.
                        DNum = GetLastDiveNumber()
                        DNum += 1
                        CurDive.Number = DNum

                        'Init DiveProfile-Builder
                        tmpDivePro.Clear()
                        ' y counts profile rows within this file and drives the two-row interval
                        ' calculation below. The sample values reset here and then carry over from
                        ' row to row when a column is absent.
                        y = 0
                        tmpDepth = 0
                        tmpTemp = 0
                        tmpNDT = 0
                        tmpCurCeiling = 0
                        tmpTankPress = 0
                        tmpTankid = 0

                        For Each srchLine In TmpLines
                            If tmpIsHeader Then
                                'Check header params
                                'DiveNr
                                If srchLine.StartsWith("//DIVE NR: ") Then
                                    DNum = Format.ToNumericInt(srchLine.Substring(srchLine.IndexOf(": ") + 2))
                                End If

                                'Computer
                                If srchLine.StartsWith("//Hardware Version: ") Then
                                    CurDive.Computer = srchLine.Substring(srchLine.IndexOf(": ") + 2)
                                End If

                                'Profile Interval
                                If srchLine.StartsWith("//Log interval: ") Then
                                    ' This header interval is replaced by the computed one if the
                                    ' profile has a Time column.
                                    tmpDivePro.Interval = Format.ToNumericInt(srchLine.Substring(srchLine.IndexOf(": ") + 2))
                                End If

                                'Date & Time
                                If srchLine.Length > 5 AndAlso DateTime.TryParse(srchLine.Substring(2), tmpdat) Then
                                    CurDive.Divedate = tmpdat.ToShortDateString
                                    CurDive.Entrytime = Format.ToEntrytime(tmpdat)
                                End If

                                'Gas Setting (O2 Content)
                                If srchLine.StartsWith("//Setting: ") Then
                                    tmpdiveline = srchLine.Substring(srchLine.IndexOf(": ") + 2)
                                    If tmpdiveline.Contains("O2: ") Then
                                        ' Exactly two characters after "O2: " are converted, so
                                        ' "O2: 32%" yields 32.
                                        CurDive.O2 = CDbl(tmpdiveline.Substring(tmpdiveline.IndexOf("O2: ") + 4, 2))
                                    End If
                                End If

                                'Mode
                                If srchLine.StartsWith("//Mode: ") Then
                                    tmpdiveline = srchLine.Substring(srchLine.IndexOf(": ") + 2)
                                    Select Case tmpdiveline
                                        Case "OC"
                                            CurDive.SupplyType = Logbook.eSupplyType.OC
                                        Case "CCR"
                                            CurDive.SupplyType = Logbook.eSupplyType.CCR
                                    End Select
                                End If

                                'Profile Start
                                If srchLine.StartsWith("Time;Depth") OrElse srchLine.StartsWith("Depth;") Then
                                    ' Maps each column name to its position. A repeated column
                                    ' name makes Add throw, which sends the whole file to the
                                    ' Catch below.
                                    headerFields = srchLine.Split(";")
                                    For z = 0 To headerFields.Length - 1
                                        dicHeader.Add(headerFields(z), z)
                                    Next

                                    ' Profile-Header is found
                                    tmpIsHeader = False
                                End If

                            ElseIf Not tmpIsProfile Then
                                'check if we have to search for profile values
                                If srchLine = "" Then tmpIsProfile = True

                            Else
                                'Profile dataset

                                If srchLine.EndsWith(";") Then
                                    ' A trailing ";" is removed so it does not produce an extra
                                    ' empty field when split.
                                    srchLine = srchLine.TrimEnd(";")
                                End If
                                headerFields = srchLine.Split(";")

                                ' The first row's Time is stored, and on the second row it is
                                ' subtracted from that row's Time. Times 0 and 10 give an interval
                                ' of 10.
                                If y = 0 AndAlso dicHeader.ContainsKey("Time") Then
                                    tmpDivePro.Interval = headerFields(dicHeader.Item("Time"))
                                ElseIf y = 1 AndAlso dicHeader.ContainsKey("Time") Then
                                    tmpDivePro.Interval = headerFields(dicHeader.Item("Time")) - tmpDivePro.Interval 'calc interval 
                                End If

                                ' The length check skips a column that a short row does not reach,
                                ' keeping the previous row's value.
                                If dicHeader.ContainsKey("Depth") AndAlso headerFields.Length > dicHeader.Item("Depth") Then
                                    tmpDepth = Format.ToComma(headerFields(dicHeader.Item("Depth")))
                                End If

                                If dicHeader.ContainsKey("NDT") AndAlso headerFields.Length > dicHeader.Item("NDT") Then
                                    tmpNDT = Format.ToComma(headerFields(dicHeader.Item("NDT")))
                                End If

                                If dicHeader.ContainsKey("Ceiling") AndAlso headerFields.Length > dicHeader.Item("Ceiling") Then
                                    tmpCurCeiling = Format.ToComma(headerFields(dicHeader.Item("Ceiling")))
                                End If

                                If dicHeader.ContainsKey("Temperature") AndAlso headerFields.Length > dicHeader.Item("Temperature") Then
                                    tmpTemp = Format.ToComma(headerFields(dicHeader.Item("Temperature")))
                                End If

                                If dicHeader.ContainsKey("Tank pressure") AndAlso headerFields.Length > dicHeader.Item("Tank pressure") Then
                                    tmpTankPress = Format.ToComma(headerFields(dicHeader.Item("Tank pressure")))
                                End If

                                If dicHeader.ContainsKey("Bailout") AndAlso headerFields.Length > dicHeader.Item("Bailout") Then
                                    ' Expects two numeric parts separated by "/". GetTankID turns
                                    ' them into a tank id for this dive, and that id is then
                                    ' recorded on every following sample.
                                    tmpBailout = headerFields(dicHeader.Item("Bailout")).Split("/")
                                    If tmpBailout.Length = 2 Then
                                        If IsNumeric(tmpBailout(0)) AndAlso IsNumeric(tmpBailout(1)) Then
                                            tmpTankid = GetTankID(CurDive, tmpBailout(0), tmpBailout(1))
                                        End If
                                    End If
                                End If

                                ' Each row adds one sample to channels 1, 2 and 4 of the builder;
                                ' the fixed zeros fill slots this format does not provide.
                                tmpDivePro.Append1(tmpDepth)
                                tmpDivePro.Append2(tmpTemp, tmpTankPress, tmpTankid, 0)
                                tmpDivePro.Append4(tmpNDT, 0, tmpCurCeiling)

                                y = y + 1
                            End If
                        Next

                        'Finish DiveProfile
                        tmpDivePro.FixZeroValuesAtStart()
                        tmpDivePro.EnsureZeroDepthEnd()
                        tmpDivePro.CalcValues()

                        'Write profile to Divo
                        CurDive.Depth = tmpDivePro.MaxDepth
                        CurDive.Divetime = Math.Round(tmpDivePro.DiveTime)
                        CurDive.Watertemp = tmpDivePro.MinTemp
                        CurDive.ProfileInt = tmpDivePro.Interval
                        CurDive.Profile = tmpDivePro(1)

                        ' Secondary channels are stored only when they hold data, so dives without
                        ' them keep those profiles unset.
                        If Not tmpDivePro.IsEmptyProfile(2) Then CurDive.Profile2 = tmpDivePro(2)

                        'If we have profile 4 add to divo
                        If Not tmpDivePro.IsEmptyProfile(4) Then CurDive.Profile4 = tmpDivePro(4)


                        'Add dive
                        If m_AddToList Then m_DiveList.Add(CurDive)

                        'Add to Table
                        If m_AddToTable Then
                            ' UpdateIDs is consumed front-first, so the first processed files
                            ' overwrite those existing entries and the rest are added as new
                            ' dives.
                            If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                                DNum = AddDiveToTable(CurDive, m_DiveTable, UpdateIDs(0))
                                UpdateIDs.RemoveAt(0)
                            Else
                                DNum = AddDiveToTable(CurDive, m_DiveTable)
                            End If
                        End If

                        'If we reached this, increase count
                        CurCount += 1
                        ' The progress event identifies the source by the number
                        ' GetNumFromFilename derives from the file name, not by the "//DIVE NR:"
                        ' value.
                        RaiseEvent ImportProgress(GetNumFromFilename(m_ImportFile), DNum, CurCount, DCount)


                    Catch ex As Exception
                        'increase count
                        CurCount += 1
                        ' A failed file still advances the count so CurCount reaches DCount. The
                        ' -1 tells listeners that no dive was stored.
                        RaiseEvent ImportProgress(GetNumFromFilename(m_ImportFile), -1, CurCount, DCount)
                    End Try
                End If
            Next
        End Sub

    End Class
End Namespace
