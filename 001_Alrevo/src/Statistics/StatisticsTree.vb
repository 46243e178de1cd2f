' Builds the data for tree views of the dive logbook: dive counts by location (country, city,
' place), by shop and by trip, plus the dives under any chosen node. Each method sends one SQL
' query through LogDB.LoadData and then reads the rows from LogDB.DBTable. That table is shared
' state which every load replaces, so it must be read before the next query. Locations are
' filtered by name through GetWhereString, while shops and trips are seeded from their full lists
' at zero and then filled with counts keyed by ID.
Imports Common.LogDB
Imports Alrevo.Converter

Namespace Alrevo.Statistics

#Region "Tree location statistics"

    ''' <summary>
    ''' Location branch of the tree: each level narrows the filter of the one above, so GetCities
    ''' takes a country from GetCountries and GetPlaces takes both names.
    ''' </summary>
    Public Class TreeLocations


        ''' <summary>
        ''' Get dives related to each country
        ''' </summary>
        Public Function GetCountries() As SortedDictionary(Of Logbook.Country, Integer)
            ' Keys are ordered by Logbook.Country's own comparison, not by the SQL ORDER BY.
            Dim CountryList As New SortedDictionary(Of Logbook.Country, Integer)
            Dim sqlstr As String

            ' Grouping by the raw Country column gives one row per distinct stored value, with
            ' NULL forming its own group.
            sqlstr = "SELECT Country, Count(*) AS NumberOfDives FROM Logbook GROUP BY Country ORDER BY Country"
            LogDB.LoadData(sqlstr, "Locations")

            ' LogDB.DBTable holds the result of the LoadData call just above; any other load in
            ' between would replace it.
            For Each r As DataRow In LogDB.DBTable.Rows
                Dim ct As New Logbook.Country(Format.ToNormalString(r("Country")))
                ' Two rows can yield equal keys. Their counts are summed, because Add would throw
                ' on a duplicate key.
                If CountryList.ContainsKey(ct) Then CountryList(ct) += CType(r("NumberOfDives"), Integer) Else CountryList.Add(ct, CType(r("NumberOfDives"), Integer))
            Next r

            Return CountryList
        End Function

        ''' <summary>
        ''' Get dives related to each city
        ''' </summary>
        Public Function GetCities(Country As String) As SortedDictionary(Of Logbook.City, Integer)
            Dim CityList As New SortedDictionary(Of Logbook.City, Integer)
            Dim sqlstr As String

            ' The country goes through GetWhereString, so an empty name selects rows whose Country
            ' is either empty or NULL.
            sqlstr = $"SELECT City, Count(*) AS NumberOfDives FROM Logbook WHERE {GetWhereString("Country", Country)} GROUP BY City ORDER BY City"
            LogDB.LoadData(sqlstr, "Locations")

            For Each r As DataRow In LogDB.DBTable.Rows
                Dim ct As New Logbook.City(Format.ToNormalString(r("City")))
                ' Counts for equal keys are summed, as in GetCountries.
                If CityList.ContainsKey(ct) Then CityList(ct) += CType(r("NumberOfDives"), Integer) Else CityList.Add(ct, CType(r("NumberOfDives"), Integer))
            Next r

            Return CityList
        End Function

        ''' <summary>
        ''' Get dives related to each place
        ''' </summary>
        Public Function GetPlaces(Country As String, City As String) As SortedDictionary(Of Logbook.Place, Integer)
            Dim PlaceList As New SortedDictionary(Of Logbook.Place, Integer)
            Dim sqlstr As String

            ' Both conditions are joined with AND, so a given country with an empty city gives
            ' (Country='…') AND (City='' OR City IS NULL), counting the places in that country
            ' that have no city.
            sqlstr = $"SELECT Place, Count(*) AS NumberOfDives FROM Logbook WHERE {GetWhereString("Country", Country)} AND {GetWhereString("City", City)} GROUP BY Place ORDER BY Place"
            LogDB.LoadData(sqlstr, "Locations")

            For Each r As DataRow In LogDB.DBTable.Rows
                Dim pl As New Logbook.Place(Format.ToNormalString(r("Place")))
                If PlaceList.ContainsKey(pl) Then PlaceList(pl) += CType(r("NumberOfDives"), Integer) Else PlaceList.Add(pl, CType(r("NumberOfDives"), Integer))
            Next r

            Return PlaceList
        End Function

        ''' <summary>
        ''' Returns a parenthesised condition for one column. An empty value matches both '' and
        ''' NULL, because an equality test against '' alone never selects NULL rows in SQL. Any
        ''' other value is passed through SQL.ToSQLString before it is placed inside quotes.
        ''' </summary>
        Private Function GetWhereString(fieldName As String, value As String) As String
            Dim sqlstr As String

            If value = "" Then
                sqlstr = $"({fieldName}='' OR {fieldName} IS NULL)"
            Else
                sqlstr = $"({fieldName}='{SQL.ToSQLString(value)}')"
            End If

            Return sqlstr
        End Function


        ''' <summary>
        ''' Get all dives for a selected place
        ''' </summary>
        Public Function GetDives(Country As String, City As String, Place As String) As List(Of Logbook.Dive)
            Dim DiveList As New List(Of Logbook.Dive)
            Dim sqlstr As String
            Dim aDive As Logbook.Dive

            ' Filters on all three names, so the result is exactly the dives under one place node,
            ' sorted by the Number column.
            sqlstr = $"SELECT ID, Number, Divedate, Divetime, Depth, Place FROM Logbook WHERE {GetWhereString("Country", Country)} AND {GetWhereString("City", City)} AND {GetWhereString("Place", Place)} ORDER BY Number"
            LogDB.LoadData(sqlstr, "Locations")

            For Each r As DataRow In LogDB.DBTable.Rows
                aDive = New Logbook.Dive

                aDive.ID = CType(r("ID"), Long)
                aDive.Number = Format.ToNumericInt(r("Number"))
                ' If ToNothingOrDate yields Nothing, CType turns it into the default Date value
                ' (Date.MinValue) instead of failing.
                aDive.Divedate = CType(Format.ToNothingOrDate(r("Divedate")), Date)
                aDive.Divetime = Format.ToNumericDbl(r("Divetime"))
                aDive.Depth = Format.ToNumericDbl(r("Depth"))
                aDive.Place = Format.ToNormalString(r("Place"))

                DiveList.Add(aDive)
            Next r

            Return DiveList
        End Function

        ''' <summary>
        ''' The three ID-based entry points share the private GetDives overload and differ only in
        ''' the ID column they filter on.
        ''' </summary>
        Public Function GetCountryDives(CountryID As Integer) As List(Of Logbook.Dive)
            Return GetDives("CountryID", CountryID)
        End Function

        Public Function GetCityDives(CityID As Integer) As List(Of Logbook.Dive)
            Return GetDives("CityID", CityID)
        End Function

        Public Function GetPlaceDives(PlaceID As Integer) As List(Of Logbook.Dive)
            Return GetDives("PlaceID", PlaceID)
        End Function

        ''' <summary>
        ''' fieldName is inserted directly into the WHERE clause, so it must be a column name; the
        ''' public callers pass only CountryID, CityID or PlaceID. The ID is an Integer and goes in
        ''' unquoted.
        ''' </summary>
        Private Function GetDives(fieldName As String, fieldID As Integer) As List(Of Logbook.Dive)
            Dim DiveList As New List(Of Logbook.Dive)
            Dim sqlstr As String
            Dim aDive As Logbook.Dive

            sqlstr = $"SELECT ID, Number, Divedate, Divetime, Depth, Place FROM Logbook WHERE {fieldName}={fieldID} ORDER BY Number"
            LogDB.LoadData(sqlstr, "Locations")

            For Each r As DataRow In LogDB.DBTable.Rows
                aDive = New Logbook.Dive

                aDive.ID = CType(r("ID"), Long)
                aDive.Number = Format.ToNumericInt(r("Number"))
                aDive.Divedate = CType(Format.ToNothingOrDate(r("Divedate")), Date)
                aDive.Divetime = Format.ToNumericDbl(r("Divetime"))
                aDive.Depth = Format.ToNumericDbl(r("Depth"))
                aDive.Place = Format.ToNormalString(r("Place"))

                DiveList.Add(aDive)
            Next r

            Return DiveList
        End Function
    End Class


#End Region

#Region "Tree shop statistics"

    ''' <summary>
    ''' Shop branch of the tree: GetShop lists every shop with its dive count, and GetDives lists
    ''' the dives of one shop by ID.
    ''' </summary>
    Public Class TreeShops

        ''' <summary>
        ''' Get all shops with number of dives
        ''' </summary>
        Public Function GetShop() As Dictionary(Of Logbook.Shop, Integer)
            Dim ShopList As New Dictionary(Of Logbook.Shop, Integer)
            Dim _shop As New Dictionary(Of Integer, Logbook.Shop)
            Dim sqlstr As String
            Dim ShopID As Integer

            ' Every shop is entered first with a count of 0, so shops without dives still appear;
            ' _shop maps each ID back to the Shop object used as the key in ShopList.
            For Each s As Logbook.Shop In Logbook.Collections.GetShopList(False)
                If Not ShopList.ContainsKey(s) Then ShopList.Add(s, 0)
                If Not _shop.ContainsKey(s.ID) Then _shop.Add(s.ID, s)
            Next

            ' Rows with no shop are excluded, so Count(ShopID) counts the dives logged at each
            ' shop.
            sqlstr = "SELECT ShopID, Count(ShopID) AS NumberOfDives FROM Logbook WHERE ShopID Is Not Null GROUP BY ShopID"
            LogDB.LoadData(sqlstr, "Shop")

            For Each r As DataRow In LogDB.DBTable.Rows
                ShopID = Format.ToNumericInt(r("ShopID"))
                ' Only IDs known from the shop list are updated and counts for other IDs are
                ' dropped; for example, shops 1 and 2 with result rows (1, 3) and (9, 2) end with
                ' counts 3 and 0.
                If _shop.ContainsKey(ShopID) Then ShopList(_shop(ShopID)) = Format.ToNumericInt(r("NumberOfDives"))
            Next r

            Return ShopList
        End Function

        ''' <summary>
        ''' Get all dives for a selected shop
        ''' </summary>
        Public Function GetDives(ShopID As Integer) As List(Of Logbook.Dive)
            Dim DiveList As New List(Of Logbook.Dive)
            Dim sqlstr As String
            Dim aDive As Logbook.Dive

            sqlstr = $"SELECT ID, Number, Divedate, Divetime, Depth, Place FROM Logbook WHERE ShopID={ShopID} ORDER BY Number"
            LogDB.LoadData(sqlstr, "Shop")

            For Each r As DataRow In LogDB.DBTable.Rows
                aDive = New Logbook.Dive

                aDive.ID = CType(r("ID"), Long)
                aDive.Number = Format.ToNumericInt(r("Number"))
                aDive.Divedate = CType(Format.ToNothingOrDate(r("Divedate")), Date)
                aDive.Divetime = Format.ToNumericDbl(r("Divetime"))
                aDive.Depth = Format.ToNumericDbl(r("Depth"))
                aDive.Place = Format.ToNormalString(r("Place"))

                DiveList.Add(aDive)
            Next r

            Return DiveList
        End Function
    End Class


#End Region

#Region "Tree trip statistics"

    ''' <summary>
    ''' Trip branch, built the same way as TreeShops: all trips start at 0 and are then filled with
    ''' counts from the TripID column.
    ''' </summary>
    Public Class TreeTrips

        ''' <summary>
        ''' Get all trips with number of dives
        ''' </summary>
        Public Function GetTrip() As Dictionary(Of Logbook.Trip, Integer)
            Dim TripList As New Dictionary(Of Logbook.Trip, Integer)
            Dim _trip As New Dictionary(Of Integer, Logbook.Trip)
            Dim sqlstr As String
            Dim TripID As Integer

            For Each s As Logbook.Trip In Logbook.Collections.GetTripList(False)
                If Not TripList.ContainsKey(s) Then TripList.Add(s, 0)
                If Not _trip.ContainsKey(s.ID) Then _trip.Add(s.ID, s)
            Next

            sqlstr = "SELECT TripID, Count(TripID) AS NumberOfDives FROM Logbook WHERE TripID Is Not Null GROUP BY TripID"
            LogDB.LoadData(sqlstr, "Trip")

            For Each r As DataRow In LogDB.DBTable.Rows
                TripID = Format.ToNumericInt(r("TripID"))
                ' A count row whose TripID is not in the trip list is ignored, so those dives are
                ' not counted under any trip.
                If _trip.ContainsKey(TripID) Then TripList(_trip(TripID)) = Format.ToNumericInt(r("NumberOfDives"))
            Next r

            Return TripList
        End Function

        ''' <summary>
        ''' Get all dives for a selected trip
        ''' </summary>
        Public Function GetDives(TripID As Integer) As List(Of Logbook.Dive)
            Dim DiveList As New List(Of Logbook.Dive)
            Dim sqlstr As String
            Dim aDive As Logbook.Dive

            ' Returns the dives of one trip sorted by Number; an ID with no dives gives an empty
            ' list.
            sqlstr = $"SELECT ID, Number, Divedate, Divetime, Depth, Place FROM Logbook WHERE TripID={TripID} ORDER BY Number"
            LogDB.LoadData(sqlstr, "Trip")

            For Each r As DataRow In LogDB.DBTable.Rows
                aDive = New Logbook.Dive

                aDive.ID = CType(r("ID"), Long)
                aDive.Number = Format.ToNumericInt(r("Number"))
                aDive.Divedate = CType(Format.ToNothingOrDate(r("Divedate")), Date)
                aDive.Divetime = Format.ToNumericDbl(r("Divetime"))
                aDive.Depth = Format.ToNumericDbl(r("Depth"))
                aDive.Place = Format.ToNormalString(r("Place"))

                DiveList.Add(aDive)
            Next r

            Return DiveList
        End Function
    End Class


#End Region
End Namespace
