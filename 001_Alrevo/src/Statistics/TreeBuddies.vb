' Builds a drill-down of dive counts for one buddy, going from buddies to countries, then cities,
' then places, and lists the dives at the end of a path. Every method sends its query through
' LogDB.LoadData and then reads the rows from the shared LogDB.DBTable. The Buddy column holds a
' comma-separated list of names, which SQL does not filter here. So each method splits the list,
' trims the parts and keeps only rows that contain the chosen buddy. GetWhereString narrows the
' query by country, city and place.
Imports System.Data.OleDb
Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Statistics
Public Class TreeBuddies
    ''' <summary>
    ''' Counts how many dives list each name, with the keys kept sorted by name. A dive with "Anna,
    ''' Ben" adds one to Anna and one to Ben, and a later dive with only "Ben" brings Ben to 2.
    ''' </summary>
    Public Function GetBuddies() As SortedDictionary(Of String, Integer)
        Dim BuddyDict As New SortedDictionary(Of String, Integer)
        Dim SQL As String
        Dim SingleBuddy As String

        SQL = "SELECT Buddy FROM Logbook"
        LogDB.LoadData(SQL, "Buddies")
        For Each row As DataRow In LogDB.DBTable.Rows
            For Each SingleBuddy In Format.ToNormalString(row("Buddy")).Split(",")
                ' Trimming turns the " Ben" part of "Anna, Ben" into "Ben". Without it, names
                ' written with and without a space after the comma would fall into separate keys.
                SingleBuddy = SingleBuddy.Trim
                If BuddyDict.ContainsKey(SingleBuddy) Then
                    BuddyDict(SingleBuddy) += 1
                Else
                    BuddyDict.Add(SingleBuddy, 1)
                End If
            Next
        Next

        Return BuddyDict
    End Function

    ''' <summary>
    ''' Counts dives per country for one buddy by exact match against the trimmed entries, so Buddy
    ''' must be given as GetBuddies returned it. A name listed twice in one dive's field counts that
    ''' dive twice.
    ''' </summary>
    Public Function GetCountries(ByVal Buddy As String) As SortedDictionary(Of String, Integer)
        Dim CountryDict As New SortedDictionary(Of String, Integer)
        Dim SQL As String
        Dim SingleBuddy As String
        Dim Country As String

        SQL = "SELECT Buddy, Country FROM Logbook"
        LogDB.LoadData(SQL, "Buddies")
        For Each row As DataRow In LogDB.DBTable.Rows
            For Each SingleBuddy In Format.ToNormalString(row("Buddy")).Split(",")
                If SingleBuddy.Trim = Buddy Then
                    Country = Format.ToNormalString(row("Country"))
                    If CountryDict.ContainsKey(Country) Then
                        CountryDict(Country) += 1
                    Else
                        CountryDict.Add(Country, 1)
                    End If
                End If
            Next
        Next

        Return CountryDict
    End Function

    ''' <summary>
    ''' Counts the same way as GetCountries, but the query keeps only rows of the given country, so
    ''' the keys are that buddy's cities within it.
    ''' </summary>
    Public Function GetCities(ByVal Buddy As String, ByVal Country As String) As SortedDictionary(Of String, Integer)
        Dim CityDict As New SortedDictionary(Of String, Integer)
        Dim SQL As String
        Dim SingleBuddy As String
        Dim City As String

        SQL = String.Format("SELECT Buddy, City FROM Logbook WHERE {0}", GetWhereString("Country", Country))
        LogDB.LoadData(SQL, "Buddies")
        For Each row As DataRow In LogDB.DBTable.Rows
            For Each SingleBuddy In Format.ToNormalString(row("Buddy")).Split(",")
                If SingleBuddy.Trim = Buddy Then
                    City = Format.ToNormalString(row("City"))
                    If CityDict.ContainsKey(City) Then
                        CityDict(City) += 1
                    Else
                        CityDict.Add(City, 1)
                    End If
                End If
            Next
        Next

        Return CityDict
    End Function

    ''' <summary>
    ''' Country and city are both required by the query through AND. Each must be passed exactly as
    ''' the level above returned it, or no rows match.
    ''' </summary>
    Public Function GetPlaces(ByVal Buddy As String, ByVal Country As String, ByVal City As String) As SortedDictionary(Of String, Integer)
        Dim PlaceDict As New SortedDictionary(Of String, Integer)
        Dim SQL As String
        Dim SingleBuddy As String
        Dim Place As String

        SQL = String.Format("SELECT Buddy, Place FROM Logbook WHERE {0} AND {1}", GetWhereString("Country", Country), GetWhereString("City", City))
        LogDB.LoadData(SQL, "Buddies")
        For Each row As DataRow In LogDB.DBTable.Rows
            For Each SingleBuddy In Format.ToNormalString(row("Buddy")).Split(",")
                If SingleBuddy.Trim = Buddy Then
                    Place = Format.ToNormalString(row("Place"))
                    If PlaceDict.ContainsKey(Place) Then
                        PlaceDict(Place) += 1
                    Else
                        PlaceDict.Add(Place, 1)
                    End If
                End If
            Next
        Next

        Return PlaceDict
    End Function

    ''' <summary>
    ''' Returns the dives at the end of one buddy, country, city and place path, in dive-number
    ''' order as the query sorts them. Only the fields read here are filled in each Dive.
    ''' </summary>
    Public Function GetDives(ByVal Buddy As String, ByVal Country As String, ByVal City As String, ByVal Place As String) As List(Of Dive)
        Dim DivesList As New List(Of Dive)
        Dim SQL As String
        Dim SingleDive As Dive
        Dim SingleBuddy As String

        SQL = String.Format("SELECT ID, Number, Divedate, Divetime, Depth, Buddy, Place FROM Logbook WHERE {0} AND {1} AND {2} ORDER BY Number", GetWhereString("Country", Country), GetWhereString("City", City), GetWhereString("Place", Place))
        LogDB.LoadData(SQL, "Buddies")
        For Each row As DataRow In LogDB.DBTable.Rows
            For Each SingleBuddy In row("Buddy").ToString.Split(",")
                If SingleBuddy.Trim = Buddy Then
                    SingleDive = New Dive
                    SingleDive.ID = row("ID")
                    SingleDive.Number = ToNumericInt(row("Number"))
                    SingleDive.Divedate = ToNothingOrDate(row("Divedate"))
                    SingleDive.Divetime = ToNumericDbl(row("Divetime"))
                    SingleDive.Depth = ToNumericDbl(row("Depth"))
                    SingleDive.Place = ToNormalString(row("Place"))
                    DivesList.Add(SingleDive)
                End If
            Next
        Next

        Return DivesList
    End Function

    ''' <summary>
    ''' Lists every dive with the given buddy, whatever the location, ordered by dive number.
    ''' </summary>
    Public Function GetDives(ByVal Buddy As String) As List(Of Dive)
        Dim DivesList As New List(Of Dive)
        Dim SQL As String
        Dim SingleDive As Dive
        Dim SingleBuddy As String

        SQL = "SELECT ID, Number, Divedate, Divetime, Depth, Buddy, Place FROM Logbook ORDER BY Number"
        LogDB.LoadData(SQL, "Buddies")
        For Each row As DataRow In LogDB.DBTable.Rows
            For Each SingleBuddy In ToNormalString(row("Buddy")).Split(",")
                If SingleBuddy.Trim = Buddy Then
                    SingleDive = New Dive
                    SingleDive.ID = row("ID")
                    SingleDive.Number = ToNumericInt(row("Number"))
                    SingleDive.Divedate = ToNothingOrDate(row("Divedate"))
                    SingleDive.Divetime = ToNumericDbl(row("Divetime"))
                    SingleDive.Depth = ToNumericDbl(row("Depth"))
                    SingleDive.Place = ToNormalString(row("Place"))
                    DivesList.Add(SingleDive)
                End If
            Next
        Next

        Return DivesList
    End Function

    ''' <summary>
    ''' Builds one bracketed WHERE condition. For FieldName "City" an empty Value gives "(City='' OR
    ''' City IS NULL)", matching both empty and missing values. Any other value goes through
    ''' SQL.ToSQLString, is quoted and is compared with =.
    ''' </summary>
    Private Function GetWhereString(ByVal FieldName As String, ByVal Value As String) As String
        If Value = "" Then
            Return String.Format("({0}='' OR {0} IS NULL)", FieldName)
        Else
            Return String.Format("({0}='{1}')", FieldName, SQL.ToSQLString(Value))
        End If
    End Function
End Class
End Namespace
