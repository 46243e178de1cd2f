' Imports Paralenz dives from CSV files, one dive per file, each with a profile sampled at a fixed
' one-second interval. CreatePreview lists one file name per file, so preview indexes match
' m_ImportFiles indexes. Import parses each selected file and reads the start time from the first
' data row. For every row it adds depth and temperature to the profile, then removes the trailing
' run of shallow samples. Dive time, maximum depth and minimum water temperature are then taken
' from the finished profile.
Imports System.Globalization
Imports Alrevo.Calculations
Imports Alrevo.Logbook
Imports Alrevo.Tools
Imports Alrevo.Converter

Namespace Alrevo.Import
    Public Class Paralenz
        Inherits ImportBase

        ''' <summary>
        ''' Occurs if the Import process changes the progress
        ''' </summary>
        ''' <param name="ImportNr">In file Number</param>
        ''' <param name="AsNr">Number the dive was imported as</param>
        ''' <param name="CurCount">Number of dives actually imported</param>
        ''' <param name="Count">Dives to be imported</param>
        Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)

        Public Event ImportError(ByVal ErrorMessage As String)

        Public Overrides Sub CreatePreview()
            Dim LogNr As Integer

            ClearPreview()
            For LogNr = 0 To m_ImportFiles.Length - 1
                m_PreviewList.Add(FileOnly(m_ImportFiles(LogNr), True))
            Next
        End Sub

        Public Overrides Sub Import()
            Dim Profile As New ProfileBuilder
            Dim ListNr, ImportNr, ImportCount, ImportAsNr As Integer
            Dim TotalCount As Integer
            Dim NewDive As Dive
            Dim CsvFile As CSV
            Dim Pos As Integer
            Dim tempDate As DateTime
            Dim tempDepth As Double
            Dim bookmarkPos As Integer
            Dim BmCount As Integer

            ClearDives()
            ImportCount = 0
            If m_ImportAll Then
                TotalCount = m_ImportFiles.Length
            Else
                TotalCount = m_PreviewListSel.Count
            End If

            Try
                For ListNr = 0 To UBound(m_ImportFiles)
                    If m_PreviewListSel.Contains(ListNr) Or m_ImportAll Then
                        ' ImportNr is the one-based position of the file in the import list,
                        ' reported as the in-file number.
                        ImportNr = ListNr + 1
                        ImportAsNr = GetLastDiveNumber() + 1

                        CsvFile = New CSV(m_ImportFiles(ListNr))
                        CsvFile.CSVQuickParse()

                        NewDive = New Dive
                        NewDive.Number = ImportAsNr
                        ' The profile builder is reused for every file, so it is cleared before
                        ' each dive.
                        NewDive.Computer = "Paralenz"

                        'Convert values
                        Profile.Clear()
                        bookmarkPos = -1
                        BmCount = 0
                        Profile.Interval = 1
                        ' Row 0 is skipped; data rows start at index 1. Column 0 holds the
                        ' timestamp, column 1 the temperature and column 2 the depth.
                        For Pos = 1 To CsvFile.RowCount - 1
                            If Pos = 1 Then
                                ' The timestamp uses colons in the date part as well. If it does
                                ' not parse, the current time becomes the dive date.
                                If Not DateTime.TryParseExact(CsvFile.CSVArray(0, Pos), "yyyy\:MM\:dd HH\:mm\:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, tempDate) Then
                                    tempDate = DateTime.Now
                                End If
                                NewDive.Divedate = tempDate.ToShortDateString
                                NewDive.Entrytime = Format.ToEntrytime(tempDate)
                            End If
                            tempDepth = ToComma(CsvFile.CSVArray(2, Pos))
                            ' Tracks the current run of samples at 0.6 m or shallower. bookmarkPos
                            ' is the one-based sample position where the run began, and BmCount is
                            ' the number of further samples in it. For example, depths 5.0, 0.5,
                            ' 0.4, 0.3 give bookmarkPos 2 and BmCount 2.
                            If tempDepth <= 0.6 Then
                                If bookmarkPos = -1 Then  'First time
                                    ' The number of samples already in channel 1, plus one, is the
                                    ' position of the sample about to be appended.
                                    bookmarkPos = CInt(Profile(1).Length / Profile.BlockLength(1) + 1)
                                    BmCount = 0
                                Else
                                    BmCount += 1        'Count consecutive values less or equal 0.6m
                                End If
                            Else
                                ' Any deeper sample ends the run, so only a run that lasts to the
                                ' last row is still marked after the loop.
                                bookmarkPos = -1        'Reset
                                BmCount = 0
                            End If
                            Profile.Append1(CSng(tempDepth)) 'Depth
                            Profile.Append2(CSng(ToComma(CsvFile.CSVArray(1, Pos)))) 'Temperatur
                        Next
                        ' Removes the marked trailing shallow run. When the last sample was
                        ' deeper, bookmarkPos is still -1 here.
                        Profile.DeleteProfile(bookmarkPos, BmCount)
                        Profile.EnsureZeroDepthEnd()
                        ' CalcValues runs after the final profile edits, and the dive time, depth
                        ' and temperature below are read only after it.
                        Profile.CalcValues()

                        NewDive.Divetime = Profile.DiveTime
                        NewDive.Depth = Profile.MaxDepth(True)
                        NewDive.Watertemp = Profile.MinTemp(True)
                        NewDive.ProfileInt = Profile.Interval
                        NewDive.Profile = Profile(1)
                        NewDive.Profile2 = Profile(2)

                        If m_AddToList Then m_DiveList.Add(NewDive)
                        If m_AddToTable Then
                            ' Update IDs are used in order, one per imported file, until the list
                            ' is empty.
                            If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                                ImportAsNr = AddDiveToTable(NewDive, m_DiveTable, UpdateIDs(0))
                                UpdateIDs.RemoveAt(0)
                            Else
                                ImportAsNr = AddDiveToTable(NewDive, m_DiveTable)
                            End If
                        End If
                        ImportCount += 1
                        RaiseEvent ImportProgress(ImportNr, ImportAsNr, ImportCount, TotalCount)
                    End If
                Next
            Catch exc As Exception
                ' An exception ends the whole loop, so later files are not imported, while dives
                ' already added remain.
                RaiseEvent ImportError(exc.Message)
            End Try

        End Sub

    End Class
End Namespace
