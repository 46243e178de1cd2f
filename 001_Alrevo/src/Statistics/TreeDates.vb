' Drills dive counts down by date, from years to the months of a year to the days of a month, and
' lists the dives of a month or of one day. Each method runs one query through LogDB.LoadData and
' reads the rows from LogDB.DBTable. Grouping and counting happen in SQL with Year, Month and Day
' applied to Divedate, so the loops only copy rows into the result.
Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Statistics
Public Class TreeDates
    ''' <summary>
    ''' Keys are years and values are the number of dives in each year. Count(Divedate) skips rows
    ''' whose Divedate is null, so those rows add to no year's count.
    ''' </summary>
    Public Function GetYears() As Dictionary(Of Integer, Integer)
        Dim DiveYearsDict As New Dictionary(Of Integer, Integer)
        Dim SQL As String

        SQL = "SELECT Year(Divedate) AS Diveyear, Count(Divedate) AS NumberOfDives FROM Logbook GROUP BY Year(Divedate) ORDER BY Year(Divedate)"
        LogDB.LoadData(SQL, "Dates")
        For Each Row As DataRow In LogDB.DBTable.Rows
            ' Dictionary.Add throws on a repeated key. GROUP BY returns one row per distinct year,
            ' so each year arrives once.
            DiveYearsDict.Add(ToNumericInt(Row("Diveyear")), CInt(Row("NumberOfDives")))
        Next


        Return DiveYearsDict
    End Function

    ''' <summary>
    ''' Returns the months of the given year, keyed as Month() returns them, with their dive counts.
    ''' Months without dives are absent rather than present with zero.
    ''' </summary>
    Public Function GetMonth(ByVal Year As Integer) As Dictionary(Of Integer, Integer)
        Dim DiveMonthsDict As New Dictionary(Of Integer, Integer)
        Dim SQL As String

        SQL = String.Format("SELECT Month(Divedate) AS Divemonth, Count(Divedate) AS NumberOfDives FROM Logbook WHERE Year(Divedate)='{0}' GROUP BY Month(Divedate) ORDER BY Month(Divedate)", Year)
        LogDB.LoadData(SQL, "Dates")
        For Each Row As DataRow In LogDB.DBTable.Rows
            DiveMonthsDict.Add(ToNumericInt(Row("Divemonth")), CInt(Row("NumberOfDives")))
        Next

        Return DiveMonthsDict
    End Function

    ''' <summary>
    ''' Works like GetMonth one level down: the days of the given year and month with their counts.
    ''' Both arguments are formatted straight into the query text.
    ''' </summary>
    Public Function GetDays(ByVal Year As Integer, ByVal Month As Integer) As Dictionary(Of Integer, Integer)
        Dim DiveDaysDict As New Dictionary(Of Integer, Integer)
        Dim SQL As String

        SQL = String.Format("SELECT Day(Divedate) AS Diveday, Count(Divedate) AS NumberOfDives FROM Logbook WHERE Year(Divedate)='{0}' AND Month(Divedate)='{1}' GROUP BY Day(Divedate) ORDER BY Day(Divedate)", Year, Month)
        LogDB.LoadData(SQL, "Dates")
        For Each Row As DataRow In LogDB.DBTable.Rows
            DiveDaysDict.Add(ToNumericInt(Row("Diveday")), CInt(Row("NumberOfDives")))
        Next

        Return DiveDaysDict
    End Function

    ''' <summary>
    ''' Only the year, month and day of Divedate are compared. Any time of day, in the argument or
    ''' in the stored values, does not affect which dives match.
    ''' </summary>
    Public Function GetDives(ByVal Divedate As Date) As List(Of Dive)
        Dim DivesList As New List(Of Dive)
        Dim SQL As String
        Dim SingleDive As Dive

        SQL = String.Format("SELECT ID, Number, Divedate, Divetime, Depth, Place FROM Logbook WHERE Year(Divedate)='{0}' AND Month(Divedate)='{1}' AND Day(Divedate)='{2}' ORDER BY Number", Divedate.Year, Divedate.Month, Divedate.Day)
        LogDB.LoadData(SQL, "Dates")
        For Each Row As DataRow In LogDB.DBTable.Rows
            SingleDive = New Dive
            SingleDive.ID = Row("ID")
            SingleDive.Number = ToNumericInt(Row("Number"))
            SingleDive.Divedate = ToNothingOrDate(Row("Divedate"))
            SingleDive.Divetime = ToNumericDbl(Row("Divetime"))
            SingleDive.Depth = ToNumericDbl(Row("Depth"))
            SingleDive.Place = ToNormalString(Row("Place"))
            DivesList.Add(SingleDive)
        Next

        Return DivesList
    End Function

    ''' <summary>
    ''' Lists all dives of the given year and month, ordered by dive number.
    ''' </summary>
    Public Function GetDives(ByVal Year As Integer, ByVal Month As Integer) As List(Of Dive)
        Dim DivesList As New List(Of Dive)
        Dim SQL As String
        Dim SingleDive As Dive

        SQL = String.Format("SELECT ID, Number, Divedate, Divetime, Depth, Place FROM Logbook WHERE Year(Divedate)='{0}' AND Month(Divedate)='{1}' ORDER BY Number", Year, Month)
        LogDB.LoadData(SQL, "Dates")
        For Each Row As DataRow In LogDB.DBTable.Rows
            SingleDive = New Dive
            SingleDive.ID = Row("ID")
            SingleDive.Number = ToNumericInt(Row("Number"))
            SingleDive.Divedate = ToNothingOrDate(Row("Divedate"))
            SingleDive.Divetime = ToNumericDbl(Row("Divetime"))
            SingleDive.Depth = ToNumericDbl(Row("Depth"))
            SingleDive.Place = ToNormalString(Row("Place"))
            DivesList.Add(SingleDive)
        Next

        Return DivesList
    End Function


End Class
End Namespace
