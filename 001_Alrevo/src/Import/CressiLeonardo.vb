' Turns tab-separated text exports, one dive per file, into logbook dives. In each file the second
' line holds the dive header fields, the third line holds the sample interval in its second field,
' and the fourth line holds the depth samples. CreatePreview lists one entry per file in file
' order. Import uses those positions as selection indices, so the previewed files must stay in the
' same order. For each selected file, Import fills a Dive from the header, builds its profile with
' a ProfileBuilder, adds the dive to the list, the table or both, and raises ImportProgress.
Imports System.Globalization
Imports System.IO
Imports Alrevo.Converter
Imports Alrevo.Logbook
Imports Alrevo.Constants
Imports Alrevo.Import
Imports System.Data.OleDb

Namespace Alrevo.Import
    Public Class CressiLeonardo
        Inherits ImportBase

        ''' <summary>
        ''' ImportNr is the number read from the file header, and AsNr is the number given in the
        ''' logbook. CurCount counts the dives imported so far, out of Count.
        ''' </summary>
        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)

        Public Overrides Sub CreatePreview()
            ClearPreview()
            ' Each preview entry's position equals its file index, which Import matches against
            ' m_PreviewListSel.
            For i = 0 To UBound(m_ImportFiles)
                Dim f() As String = File.ReadAllLines(m_ImportFiles(i))
                ' A file with fewer than two lines, or a header with fewer than two fields, throws
                ' here.
                Dim headerlist() As String = f(1).Split(vbTab)
                m_PreviewList.Add(headerlist(0) & " - " & headerlist(1))
            Next
        End Sub

        Public Overrides Sub Import()
            Dim DiveNumber As Integer
            Dim DiveNumberAsNumber As Integer


            Dim dive As Dive
            Dim pb As New ProfileBuilder()
            Dim AsDate As DateTime


            ClearDives()

            Dim CurCount As Integer = 0
            Dim Count As Integer
            If m_ImportAll Then
                Count = m_ImportFiles.Length
            Else
                Count = m_PreviewListSel.Count
            End If

            For n = 0 To UBound(m_ImportFiles)
                ' Or evaluates both sides, so the Contains check runs even when m_ImportAll is
                ' set.
                If m_PreviewListSel.Contains(n) Or m_ImportAll Then
                    dive = New Dive()
                    Dim f() As String = File.ReadAllLines(m_ImportFiles(n))
                    Dim headerlist() As String = f(1).Split(vbTab)
                    ' CInt throws on a non-numeric first field; this number is only reported
                    ' through ImportProgress, never stored as the dive number.
                    DiveNumber = CInt(headerlist(0))
                    DiveNumberAsNumber = GetLastDiveNumber() + 1
                    dive.Number = DiveNumberAsNumber

                    '' Dive
                    dive.Computer = "Cressi Leonardo"
                    ' A header that does not match this exact day/month/year hour:minute pattern
                    ' falls back to today's date and leaves Entrytime unset.
                    If DateTime.TryParseExact(headerlist(1), "dd/MM/yyyy HH\:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, AsDate) Then
                        dive.Divedate = AsDate.ToShortDateString()
                        dive.Entrytime = Format.ToEntrytime(AsDate)
                    Else : dive.Divedate = Now.ToShortDateString()
                    End If

                    ' A zero divetime or depth is kept here so the profile-derived fallbacks
                    ' further down can replace it.
                    dive.Divetime = Format.ToComma(headerlist(3))
                    dive.Depth = Format.ToComma(headerlist(4))
                    ' A temperature of zero is treated as not recorded, so Watertemp keeps its
                    ' default.
                    If Format.ToComma(headerlist(5)) <> 0 Then
                        dive.Watertemp = Format.ToComma(headerlist(5))
                    End If
                    AssignLocation(dive, headerlist(7))

                    dive.Place = headerlist(8)
                    dive.Divemaster = headerlist(9)
                    dive.Buddy = headerlist(10)
                    dive.Weather = headerlist(11)
                    If Format.ToComma(headerlist(12)) <> 0 Then
                        dive.Airtemp = Format.ToComma(headerlist(12))
                    End If
                    dive.Surface = headerlist(13)
                    dive.VisHor = headerlist(14)
                    dive.UWCurrent = headerlist(16)

                    '' Dive profile
                    pb.Clear()
                    headerlist = f(2).Split(vbTab)
                    ' A zero interval is forced to 1 so the profile keeps a usable time step.
                    pb.Interval = Format.ToComma(headerlist(1))
                    If (pb.Interval = 0) Then pb.Interval = 1

                    headerlist = f(3).Split(vbTab)
                    ' Each field of the fourth line becomes one depth sample, appended in order.
                    For m = 0 To headerlist.Length - 1
                        pb.Append1(Format.ToComma(headerlist(m)))
                    Next

                    pb.EnsureZeroDepthEnd()
                    pb.CalcValues()
                    dive.ProfileInt = pb.Interval
                    dive.Profile = pb(1)

                    ' Header values win, and the profile's values are used only when the header
                    ' gave zero.
                    If dive.Divetime = 0 Then dive.Divetime = pb.DiveTime
                    If dive.Depth = 0 Then dive.Depth = pb.MaxDepth()

                    If m_AddToList = True Then
                        m_DiveList.Add(dive)
                    End If
                    If m_AddToTable = True Then
                        ' UpdateIDs is consumed from the front, one per imported dive; once it is
                        ' empty, the remaining dives are added as new rows.
                        If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then
                            DiveNumberAsNumber = AddDiveToTable(dive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else : DiveNumberAsNumber = AddDiveToTable(dive, m_DiveTable)
                        End If
                    End If

                    CurCount += 1
                    RaiseEvent ImportProgress(DiveNumber, DiveNumberAsNumber, CurCount, Count)
                End If

            Next
        End Sub

    End Class
End Namespace
