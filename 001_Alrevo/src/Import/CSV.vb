' Reads delimited or fixed-width text into a two-dimensional string array indexed as (column,
' row), then serves lookups by row and column index or by header name. SplitLine, built on
' CountCharF, breaks one line into fields while honouring double quotes. The CSVtoArray overloads
' read line by line from a file or a supplied stream, while CSVQuickParse reads the whole file at
' once. Each parse stores its result in m_CSVArray, which FillHeaderIndizies, GetValue, RowCount
' and ColumnCount read, so one of the parse methods must run before any of these. Numeric fields
' that do not look like dates are passed through Format.ToComma.
Imports System.Text
Imports System.IO
Imports Alrevo.Converter

Namespace Alrevo.Import
Public Class CSV

    Private m_CSVFile As String
    ''' <summary>
    ''' Maps the header text in row 0 to its column index; it is empty until FillHeaderIndizies
    ''' runs.
    ''' </summary>
    Private m_ColumnIndices As New Dictionary(Of String, Integer)
    Private m_CSVArray(,) As String


    ''' <summary>
    ''' Set by the stream constructor, or opened from the file on the first CSVtoArray call.
    ''' </summary>
    Private sReader As IO.StreamReader

#Region "Constructor"

    Public Sub New(ByVal pCSVFile As String)
        Me.m_CSVFile = pCSVFile
    End Sub

    Public Sub New(ByVal pMemoryStream As MemoryStream)
        Me.sReader = New IO.StreamReader(pMemoryStream)
    End Sub

#End Region


#Region "Properties"

    Public ReadOnly Property CSVFile() As String
        Get
            Return Me.m_CSVFile
        End Get
    End Property

    Public ReadOnly Property ColumnIndices() As Dictionary(Of String, Integer)
        Get
            Return Me.m_ColumnIndices
        End Get
    End Property

    Public ReadOnly Property CSVArray() As String(,)
        Get
            Return Me.m_CSVArray
        End Get
    End Property

    ''' <summary>
    ''' Rows live in the second dimension and columns in the first.
    ''' </summary>
    Public ReadOnly Property RowCount() As Integer
        Get
            Return Me.m_CSVArray.GetUpperBound(1) + 1
        End Get
    End Property

    Public ReadOnly Property ColumnCount() As Integer
        Get
            Return Me.m_CSVArray.GetUpperBound(0) + 1
        End Get
    End Property

#End Region


#Region "Methods"

    Public Shared Function CountCharF(ByVal sLine As String, ByVal sChar As String) As Integer
        Dim lPos, lCounter As Integer

        lPos = 0
        lCounter = 0
        Do
            ' InStr is 1-based and returns 0 when nothing is found, so each search starts one past
            ' the previous hit.
            lPos = InStr(lPos + 1, sLine, sChar)
            If lPos > 0 Then
                lCounter = lCounter + 1
            End If
        Loop Until lPos = 0

        CountCharF = lCounter
    End Function

    ''' <summary>
    ''' Splits on FieldSep and strips every double quote. "a,""b,c"",d" gives a | b,c | d. An empty
    ''' line gives one empty field, and a trailing separator adds no empty last field.
    ''' </summary>
    Public Shared Function SplitLine(ByVal sLine As String, ByVal FieldSep As String) As String()
        Dim lPos, lRow As Integer
        Dim sAct As String
        Dim lArrSize As Integer
        Dim Ergebnis() As String = Nothing

        lRow = 0
        lPos = 0
        Do
            lPos = InStr(lPos + 1, sLine, FieldSep)
            If lPos > 0 Then
                sAct = Left(sLine, lPos - 1)
                ' A separator preceded by exactly one quote lies inside a quoted field. It is
                ' skipped, and the search continues past it on the same remaining text.
                If CountCharF(sAct, """") <> 1 Then
                    lRow = lRow + 1
                    ' The buffer doubles when full: at field 3 with room for 2, it grows to 6
                    ' slots (indices 0 to 6).
                    If lRow > lArrSize Then
                        lArrSize = 2 * lRow
                        ReDim Preserve Ergebnis(lArrSize)
                    End If

                    Ergebnis(lRow - 1) = Replace(sAct, """", "")
                    ' The consumed field and its separator are removed, and the search restarts at
                    ' the beginning of what remains.
                    sLine = Mid(sLine, lPos + 1)
                    lPos = 0
                End If
            Else
                sAct = sLine
                sLine = ""
                lRow = lRow + 1
                If lRow > lArrSize Then
                    lArrSize = 2 * lRow
                    ReDim Preserve Ergebnis(lArrSize)
                End If

                Ergebnis(lRow - 1) = Replace(sAct, """", "")
            End If
        Loop Until sLine = ""

        ' Trims the buffer to exactly the number of fields found.
        ReDim Preserve Ergebnis(lRow - 1)

        SplitLine = Ergebnis
    End Function

    Public Function CSVtoArray() As String(,)
        Return CSVtoArray(0, ",")
    End Function

    Public Function CSVtoArray(ByVal ColumnCount As Integer) As String(,)
        Return CSVtoArray(ColumnCount, ",")
    End Function

    Public Function CSVtoArray(ByVal Seperator As String) As String(,)
        Return CSVtoArray(0, Seperator)
    End Function

    ''' <summary>
    ''' ColumnCount is an upper bound, not a count. With 0, the first non-blank line's separator
    ''' count is used, so a line with 3 commas gives 4 columns (indices 0 to 3).
    ''' </summary>
    Public Function CSVtoArray(ByVal ColumnCount As Integer, ByVal Seperator As String) As String(,)
        Dim LineString As String
        Dim ArrCSV(ColumnCount, 0) As String
        Dim ArrSplitString() As String
        Dim iLauf As Integer = 0

        ' The file is read with the system default encoding. The reader is closed at the end, so a
        ' stream-based instance can be parsed only once.
        If Me.sReader Is Nothing Then Me.sReader = New IO.StreamReader(Me.m_CSVFile, System.Text.Encoding.Default)

        Do While Not sReader.EndOfStream
            LineString = sReader.ReadLine
            If LineString.Trim <> "" Then
                If ColumnCount = 0 AndAlso iLauf = 0 Then
                    ColumnCount = CountCharF(LineString, Seperator)
                    ReDim ArrCSV(ColumnCount, 0)
                End If
                ' Only the last dimension can be preserved, which is why rows occupy the second
                ' index.
                ReDim Preserve ArrCSV(ColumnCount, iLauf)

                ArrSplitString = SplitLine(LineString, Seperator)

                For iCol = 0 To UBound(ArrSplitString)
                    If IsNumeric(ArrSplitString(iCol)) AndAlso Not IsDate(ArrSplitString(iCol)) Then
                        ArrCSV(iCol, iLauf) = Format.ToComma(ArrSplitString(iCol)).ToString
                    Else
                        ArrCSV(iCol, iLauf) = ArrSplitString(iCol)
                    End If
                Next

                iLauf += 1
            End If
        Loop
        Me.sReader.Close()

        Me.m_CSVArray = ArrCSV
        Return ArrCSV
    End Function

    ''' <summary>
    ''' Fixed-width reading. Each column starts one character after the previous one ends, so widths
    ''' {4,3} read characters 1-4 and 6-8.
    ''' </summary>
    Public Function CSVtoArray(ByVal ColumnWidthArray() As Integer) As String(,)
        Dim sReader As New StreamReader(m_CSVFile, System.Text.Encoding.Default)
        Dim LineString As String
        Dim FieldString As String
        Dim ArrCSV(UBound(ColumnWidthArray), 0) As String
        Dim i, iLauf As Integer

        iLauf = 0

        Do While Not sReader.EndOfStream
            i = 1
            LineString = sReader.ReadLine

            If LineString.Trim <> "" Then
                ' A line whose first four characters are not numeric continues the previous
                ' record. Its text, cut at the first triple space, is appended on a new line to
                ' column index 50 of that record.
                If Not IsNumeric(LineString.Substring(0, 4).Trim) Then

                    If LineString.Contains("   ") Then
                        LineString = LineString.Substring(0, LineString.IndexOf("   ")).Trim
                    Else
                        LineString = LineString.Trim
                    End If
                    ArrCSV(50, iLauf - 1) += vbCrLf + LineString
                Else
                    ReDim Preserve ArrCSV(UBound(ColumnWidthArray), iLauf)

                    For iCol = 1 To UBound(ColumnWidthArray) + 1
                        FieldString = Mid(LineString, i, ColumnWidthArray(iCol - 1))
                        If IsNumeric(FieldString) AndAlso Not IsDate(FieldString) Then FieldString = Format.ToComma(FieldString)
                        ArrCSV(iCol - 1, iLauf) = FieldString

                        i = i + ColumnWidthArray(iCol - 1) + 1
                    Next
                    iLauf = iLauf + 1
                End If
            End If
        Loop
        sReader.Close()

        Me.m_CSVArray = ArrCSV
        Return ArrCSV
    End Function

    Public Function CSVQuickParse() As String(,)
        Return Me.CSVQuickParse(",", "")
    End Function

    Public Function CSVQuickParse(ByVal Seperator As String) As String(,)
        Return Me.CSVQuickParse(Seperator, "")
    End Function

    Public Function CSVQuickParse(ByVal Seperator As String, ByVal Linebreak As String) As String(,)
        Return Me.CSVQuickParse(Seperator, Linebreak, System.Text.Encoding.Default)
    End Function

    ''' <summary>
    ''' Reads the whole file at once. Without a Linebreak, standard line endings split the rows;
    ''' otherwise the text is split on Linebreak.
    ''' </summary>
    Public Function CSVQuickParse(ByVal Seperator As String, ByVal Linebreak As String, ByVal Enc As System.Text.Encoding) As String(,)
        'Note: Besser als CSVtoArray, ist performanter / Safer for huge files
        Dim ArrCSV(,) As String
        Dim ArrLines() As String
        Dim ArrSplitString() As String
        Dim RecordCounter, FieldCounter, iCol, lines, columns, emptylines As Integer

        emptylines = 0

        If Linebreak = "" Then
            ArrLines = File.ReadAllLines(Me.m_CSVFile, Enc)
        Else
            ArrLines = File.ReadAllText(Me.m_CSVFile, Enc).Split(Linebreak)
        End If

        lines = ArrLines.Length
        ' The column count comes from the first line's fields.
        columns = SplitLine(ArrLines(0), Seperator).Length
        ReDim ArrCSV(columns - 1, lines - 1)

        For RecordCounter = 0 To ArrLines.GetUpperBound(0)
            ' Lines of zero or one character count as empty. Later rows shift up by the number
            ' skipped, so no gaps remain.
            If ArrLines(RecordCounter).Length > 1 Then
                ArrSplitString = SplitLine(ArrLines(RecordCounter), Seperator)

                For FieldCounter = 0 To ArrSplitString.GetUpperBound(0)
                    If IsNumeric(ArrSplitString(FieldCounter)) AndAlso Not IsDate(ArrSplitString(FieldCounter)) Then
                        ArrCSV(FieldCounter, RecordCounter - emptylines) = Format.ToComma(ArrSplitString(FieldCounter)).ToString
                    Else
                        ArrCSV(FieldCounter, RecordCounter - emptylines) = ArrSplitString(FieldCounter)
                    End If
                Next

            Else
                emptylines += 1
            End If
        Next

        ' Drops the unused trailing rows. For example, 5 lines with one empty line give 4 rows,
        ' indices 0 to 3.
        If emptylines > 0 Then
            'ReDim Preserve any empty / dummy lines
            ReDim Preserve ArrCSV(columns - 1, lines - 1 - emptylines)
        End If

        Me.m_CSVArray = ArrCSV
        Return ArrCSV
    End Function

    ''' <summary>
    ''' Takes row 0 as the header row, and only when at least one data row follows it. When a name
    ''' repeats, the first column with that name keeps it.
    ''' </summary>
    Public Sub FillHeaderIndizies()
        Me.m_ColumnIndices.Clear()

        If Me.m_CSVArray.GetUpperBound(1) > 0 Then

            For i As Integer = 0 To Me.m_CSVArray.GetUpperBound(0)
                'Note: Possibly throwing an exception since multiple same columnname, do ignore
                If Not Me.m_ColumnIndices.ContainsKey(Me.m_CSVArray(i, 0)) Then
                    Me.m_ColumnIndices.Add(Me.m_CSVArray(i, 0), i)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 when the name is not a header or the header map has not been filled.
    ''' </summary>
    Public Function GetColumnIndex(ByVal ColumnName As String) As Integer
        If m_ColumnIndices.ContainsKey(ColumnName) Then
            Return m_ColumnIndices(ColumnName)
        Else
            Return -1
        End If
    End Function

    Public Function GetValue(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As String
        Return Me.m_CSVArray(ColumnIndex, RowIndex)
    End Function

    ''' <summary>
    ''' An unknown column name yields an empty string instead of an exception.
    ''' </summary>
    Public Function GetValue(ByVal RowIndex As Integer, ByVal ColumnName As String) As String
        Dim ColumnIndex As Integer = Me.GetColumnIndex(ColumnName)
        If ColumnIndex > -1 Then
            Return Me.m_CSVArray(ColumnIndex, RowIndex)
        Else
            Return ""
        End If
    End Function

#End Region

End Class
End Namespace
