' Turns a set of text files, one dive per file, into logbook dives from an APECS computer with a
' CCR supply. CreatePreview lists each file by its first line. Import walks the same file list and
' takes the files picked by their position in that list, or all of them when m_ImportAll is set.
' The first line gives the date and time, the first field of the fourth line gives the sample
' interval, and each line from the third on gives one sample for ProfileBuilder.
Option Explicit On

Imports System.IO
Imports Alrevo.Converter

Namespace Alrevo.Import
Public Class Apecs
    Inherits ImportBase

    Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
    Event ImportError(ErrorMessage As String)

    Public Overrides Sub CreatePreview()
        Dim ArrImport() As String
        Dim ImportDate As Date

        ClearPreview()

        For i As Integer = 0 To UBound(m_ImportFiles)

            ArrImport = File.ReadAllLines(m_ImportFiles(i))
            ' A first line that is not a date is shown as it stands, so there is still one preview
            ' entry per file and preview positions match file positions.
            If Date.TryParse(ArrImport(0), ImportDate) Then
                m_PreviewList.Add(ImportDate.ToString)
            Else
                m_PreviewList.Add(ArrImport(0))
            End If
        Next
    End Sub

    Public Overrides Sub Import()
        Dim ArrImport() As String
        Dim ProfileBuilder As New Logbook.ProfileBuilder
        Dim ThisDive As Logbook.Dive
        Dim Zeile() As String
        Dim TankID As Integer
        Dim AsNumber, NewNumber, CurCount, CountDives As Integer
        Dim ImportDate As Date

        ClearDives()
        CurCount = 0
        If m_ImportAll Then
            CountDives = m_ImportFiles.Length
        Else
            CountDives = m_PreviewListSel.Count
        End If

        For i As Integer = 0 To UBound(m_ImportFiles)
            If m_PreviewListSel.Contains(i) Or m_ImportAll Then
                ThisDive = New Logbook.Dive
                ArrImport = File.ReadAllLines(m_ImportFiles(i))
                AsNumber = i + 1
                NewNumber = GetLastDiveNumber() + 1
                ThisDive.Number = NewNumber
                ThisDive.Computer = "APECS"
                ThisDive.SupplyType = Logbook.eSupplyType.CCR
                'Datum
                If Date.TryParse(ArrImport(0), ImportDate) Then
                    ThisDive.Divedate = Format.ToDateWithoutTime(ImportDate)
                    ThisDive.Entrytime = Format.ToEntrytime(ImportDate)
                Else
                    ' Without a parsable date the dive is dated today and Entrytime stays unset.
                    ThisDive.Divedate = Format.ToDateWithoutTime(Now())
                End If

                ProfileBuilder.Clear()

                ' A zero interval falls back to 1.
                ProfileBuilder.Interval = CInt(ArrImport(3).Split(","c)(0))
                If ProfileBuilder.Interval = 0 Then
                    ProfileBuilder.Interval = 1
                End If
                ' Samples start at index 2, so the fourth line both sets the interval and yields a
                ' sample. Fields 4 and 5 pick the tank through GetTankID, and fields 1, 2 and 3 go
                ' to profiles 1, 4 and 5.
                For j As Integer = 2 To ArrImport.Length - 1
                    Zeile = ArrImport(j).Split(","c)
                    TankID = GetTankID(ThisDive, CSng(Format.ToComma(Zeile(4))), CSng(Format.ToComma(Zeile(5))), True)
                    ProfileBuilder.Append1(CSng(Format.ToComma(Zeile(1))))
                    ProfileBuilder.Append2(0, 0, TankID, 0)
                    ProfileBuilder.Append4(0, 0, CInt(Format.ToComma(Zeile(2))))
                    ProfileBuilder.Append5(CSng(Format.ToComma(Zeile(3))))
                Next

                ' CalcValues must run before MaxDepth and DiveTime are read. Profiles 2, 4 and 5
                ' are kept only when they are not empty.
                ProfileBuilder.CalcValues()
                ThisDive.Depth = ProfileBuilder.MaxDepth(True)
                ThisDive.Divetime = ProfileBuilder.DiveTime
                ThisDive.ProfileInt = ProfileBuilder.Interval
                ThisDive.Profile = ProfileBuilder.Profile(1)
                If Not ProfileBuilder.IsEmptyProfile(2) Then ThisDive.Profile2 = ProfileBuilder.Profile(2)
                If Not ProfileBuilder.IsEmptyProfile(4) Then ThisDive.Profile4 = ProfileBuilder.Profile(4)
                If Not ProfileBuilder.IsEmptyProfile(5) Then ThisDive.Profile5 = ProfileBuilder.Profile(5)
                '########################################################################################
                '################################# Daten eintragen ######################################
                '########################################################################################
                If m_AddToList Then MyBase.m_DiveList.Add(ThisDive)
                If m_AddToTable Then
                    ' When updating, each dive takes and removes the first pending ID, so records
                    ' are overwritten in selection order. Once the IDs run out, later dives are
                    ' added as new.
                    If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then
                        NewNumber = ImportBase.AddDiveToTable(ThisDive, MyBase.m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        NewNumber = ImportBase.AddDiveToTable(ThisDive, MyBase.m_DiveTable)
                    End If
                End If
                CurCount += 1
                ' NewNumber is the result of AddDiveToTable when the table was written, otherwise
                ' the last number plus one.
                RaiseEvent ImportProgress(AsNumber, NewNumber, CurCount, CountDives)
            End If
        Next

    End Sub

End Class
End Namespace
