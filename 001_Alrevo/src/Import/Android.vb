' Imports dive records from a pipe-separated UTF-8 export into the logbook dive table.
' CreatePreview parses the file into ArrImport and builds one label per record, working from the
' last record to the first. Import reads that same array, so CreatePreview must run first. For
' each selected record, Import reads an identifier and a last-modified time from an option field,
' looks the identifier up in m_DiveTable, and then adds a new row or overwrites the existing row
' only when the incoming record is newer. A progress event is raised once for each record handled.
Imports DevExpress.Xpf.Core
Imports Alrevo.Common
Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Import
Public Class Android
    Inherits ImportBase


#Region "Events"

    ''' <summary>
    ''' ImportNr is the 1-based row index in the file, AsNr is the dive number computed for the
    ''' record, and CurCount of Count tracks how many selected records have been handled so far.
    ''' </summary>
    Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
    Public Event ImportError(ByVal ErrorMessage As String)

#End Region


#Region "Variables"

    ''' <summary>
    ''' Parsed file content indexed as (column, row), filled by CreatePreview and read by Import.
    ''' </summary>
    Private ArrImport(,) As String

#End Region


#Region "Constructor"

    Public Sub New()

        ' Sets the inherited location-splitting flag for this format.
        m_SplitLocation = True
    End Sub

#End Region


#Region "Methods"

    Public Overrides Sub CreatePreview()
        Dim iAdd As Integer
        Dim DiveDate As DateTime
        Dim CSV As New CSV(m_ImportFile)

        'read the import csv and extract the necessary info for the preview
        Me.ClearPreview()

        Me.ArrImport = CSV.CSVQuickParse("|", "", System.Text.Encoding.UTF8)

        ' Walks the rows from last to first, so the preview list holds the file's records in
        ' reverse order.
        For iAdd = Me.ArrImport.GetUpperBound(1) To 0 Step -1
            Dim strEntry As String
            Try
                ' Columns 7 to 11 hold year, month, day, hour and minute, with a zero-based month:
                ' a stored 0 becomes January here.
                DiveDate = New DateTime(CInt(ArrImport(7, iAdd)), CInt(ArrImport(8, iAdd)) + 1, CInt(ArrImport(9, iAdd)), CInt(ArrImport(10, iAdd)), CInt(ArrImport(11, iAdd)), 0)
                strEntry = DiveDate.ToShortDateString & " - " & Format.ToShortTimeString(DiveDate)
            Catch ex As Exception
                Try
                    ' Used when the time parts are missing or invalid; only the date is shown.
                    DiveDate = New DateTime(CInt(ArrImport(7, iAdd)), CInt(ArrImport(8, iAdd)) + 1, CInt(ArrImport(9, iAdd)))
                    strEntry = DiveDate.ToShortDateString
                Catch exIn As Exception
                    ' When no date can be built, column 0 is used as the label instead.
                    strEntry = ArrImport(0, iAdd)
                End Try
            End Try
            Me.m_PreviewList.Add(strEntry)
        Next
    End Sub

    Public Overrides Sub Import()
        'get the importfile and convert to array
        Me.ClearDives()

        Dim iAdd, iImportEntries As Integer
        Dim iCounter As Integer = 0
        Dim strSplit() As String
        Dim TempDive As Logbook.Dive
        Dim DiveDate As DateTime
        Dim DiveRow As DataRow
        Dim iNumber As Integer
        Dim DiveTimeSpan As TimeSpan

        ' The total sent with the progress events is either every row or only the number of
        ' selected entries.
        If m_ImportAll Then
            iImportEntries = Me.ArrImport.GetUpperBound(1) + 1
        Else
            iImportEntries = m_PreviewListSel.Count
        End If

        For iAdd = Me.ArrImport.GetUpperBound(1) To 0 Step -1

            ' The row index is tested against the selection unless everything is imported.
            If m_PreviewListSel.Contains(iAdd) Or m_ImportAll Then
                TempDive = New Logbook.Dive
                ' The number is computed before the duplicate check, but it is written only to new
                ' rows; existing rows keep their number.
                iNumber = Me.GetLastDiveNumber() + 1
                TempDive.Number = iNumber

                Dim SelectRow() As DataRow
                Dim DiveExists As Boolean

                Dim ArrCurrent As Integer = iAdd + 1

                ' Sets TempDive.UUID and TempDive.Updated from column 4; the lookup below depends
                ' on both.
                Me.ParseOptionString(TempDive, Me.ArrImport(4, iAdd))

                'check if dive exists/is identical
                TempDive.UUID.ToString()
                SelectRow = m_DiveTable.Select($"UUID='{TempDive.UUID.ToString()}'")

                ' No row with this UUID exists, so a new row gets the next free ID and is added to
                ' the table at the end.
                If SelectRow.GetLength(0) = 0 Then
                    DiveRow = m_DiveTable.NewRow()
                    DiveRow("ID") = LogDB.GetNextID(m_DiveTable)
                    DiveExists = False
                Else
                    DiveRow = SelectRow(0)
                    DiveExists = True
                    DiveTimeSpan = TimeSpan.Zero
                    Dim LastUpdated = New DateTime()
                    If IsDate(DiveRow("Updated")) Then LastUpdated = CDate(DiveRow("Updated"))
                    ' A negative span means the incoming record is newer. If the stored Updated is
                    ' not a date, LastUpdated stays at DateTime's minimum, so any later incoming
                    ' time counts as newer.
                    DiveTimeSpan = LastUpdated.Subtract(TempDive.Updated.Value)
                End If

                ' Existing rows are overwritten only when the stored time is older. For example, a
                ' stored time 10 s before the incoming one gives -10 and the row is updated; equal
                ' or newer stored times leave the row untouched.
                If Not DiveExists Or DiveTimeSpan.TotalSeconds < 0 Then
                    'Try to convert to a date, try in short form or now
                    Try
                        DiveDate = New DateTime(CInt(ArrImport(7, iAdd)), CInt(ArrImport(8, iAdd)) + 1, CInt(ArrImport(9, iAdd)), CInt(ArrImport(10, iAdd)), CInt(ArrImport(11, iAdd)), 0)
                    Catch ex As Exception
                        Try
                            DiveDate = New DateTime(CInt(ArrImport(7, iAdd)), CInt(ArrImport(8, iAdd)) + 1, CInt(ArrImport(9, iAdd)))
                        Catch exIn As Exception
                            DiveDate = Now
                        End Try
                    End Try

                    strSplit = Me.SplitString(ArrImport(2, iAdd), m_SplitSeperator)

                    ' "City<sep>Country" fills both fields and a single part is taken as the
                    ' country. Three or more parts leave both fields unset.
                    If strSplit.Length = 1 Then
                        DiveRow("Country") = strSplit(0)
                    ElseIf strSplit.Length = 2 Then
                        DiveRow("City") = strSplit(0)
                        DiveRow("Country") = strSplit(1)
                    End If

                    DiveRow("Divedate") = DiveDate
                    DiveRow("Entrytime") = Format.ToEntrytime(DiveDate)
                    DiveRow("Place") = ArrImport(1, iAdd)
                    ' In this format, "~~" in the comment text marks a line break.
                    DiveRow("Comments") = Format.ToNormalString(ArrImport(3, iAdd)).Replace("~~", vbCrLf)
                    ParseLatLon(DiveRow, ArrImport(5, iAdd), ArrImport(6, iAdd))
                    DiveRow("Buddy") = ArrImport(12, iAdd)
                    DiveRow("PresS") = Format.ToComma(ArrImport(17, iAdd))
                    DiveRow("PresE") = Format.ToComma(ArrImport(18, iAdd))
                    ' Column 19 is a count of minutes passed into the minutes slot of the
                    ' TimeSpan, so 75 becomes 1 h 15 min.
                    DiveRow("Surfint") = Format.ToSurfaceInterval(New TimeSpan(0, Format.ToComma(ArrImport(19, iAdd)), 0))
                    DiveRow("Airtemp") = Format.ToComma(ArrImport(23, iAdd))
                    DiveRow("Watertemp") = Format.ToComma(ArrImport(24, iAdd))
                    DiveRow("Depth") = Format.ToComma(ArrImport(25, iAdd))
                    DiveRow("Divetime") = Format.ToComma(ArrImport(26, iAdd))
                    DiveRow("Weight") = Format.ToComma(ArrImport(30, iAdd))
                    DiveRow("Updated") = TempDive.Updated
                    DiveRow("UUID") = TempDive.UUID
                    If Not DiveExists Then
                        DiveRow("Number") = TempDive.Number
                        Me.m_DiveTable.Rows.Add(DiveRow)
                    End If
                End If

                iCounter += 1
                ' Raised for every handled record, including existing rows that were skipped
                ' because they were not older.
                RaiseEvent ImportProgress(ArrCurrent, iNumber, iCounter, iImportEntries)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column 4 holds ';'-separated options. Field 11 is the record GUID and field 12 is the
    ''' last-modified time in milliseconds since 1970-01-01.
    ''' </summary>
    Private Sub ParseOptionString(ByVal TempDive As Logbook.Dive, ByVal OptionString As String)
        Dim OptionStringArray() As String
        Dim UpdatedBase As New DateTime(1970, 1, 1)

        OptionStringArray = Format.ToNormalString(OptionString).Split(";")

        If OptionStringArray.Length > 11 Then
            Try
                TempDive.UUID = New System.Guid(OptionStringArray(11))
            Catch ex As Exception
                ' An unparsable GUID gets a fresh one, so the record is always treated as a new
                ' dive.
                TempDive.UUID = System.Guid.NewGuid()
            End Try
        Else
            TempDive.UUID = System.Guid.NewGuid()
        End If

        If OptionStringArray.Length > 12 Then
            TempDive.Updated = UpdatedBase.AddMilliseconds(Format.ToNumericDbl(OptionStringArray(12)))
        Else
            ' Without a timestamp, Updated is DateTime's default value, which is never newer than
            ' a stored date.
            TempDive.Updated = New DateTime()
        End If

    End Sub

#End Region

End Class
End Namespace
