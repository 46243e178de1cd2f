' Maintains the logbook database: it applies versioned SQL updates from an embedded XML resource,
' fills missing UUIDs, repairs or creates the links between Logbook rows and the Country, City,
' Place and Buddy lookup tables, restamps entry times, and converts images to and from blob byte
' arrays. All database access goes through the shared LogDB helper. LoadData refills
' LogDB.DBTable, DBDataSet and DBDataAdapterOle, so routines that keep editing one table while
' running further lookups copy those references into locals first. The larger repair routines take
' a QuickBackup before changing data and report a count in a message box.
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Xml

Namespace Alrevo.Tools
''' <summary>
''' Has only Shared members and keeps no state of its own; every routine works on whatever LogDB
''' currently points at.
''' </summary>
Public Class Database
    ''' <summary>
    ''' Runs the SQL statements of the embedded update file that apply to the current database version
    ''' </summary>
    ''' <returns>Return false if update not successful</returns>
    Public Shared Function UpdateDB() As Boolean
        Dim XML As New XmlDocument
        Dim xmlNode As XmlNode
        Dim xmlNodes As XmlNodeList
        Dim xmlSQLNode As XmlNode
        Dim xmlSQLNodes As XmlNodeList
        Dim CurVersion As Version
        Dim SQLErrors As Integer = 0

        ' The resource name must match the embedded file's namespace plus file name; a Nothing or
        ' empty stream reports a missing file and returns False before the database is touched.
        Dim xmlStream As Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Alrevo.DBUpdate.xml")

        If Not xmlStream Is Nothing AndAlso xmlStream.Length > 0 Then

            ' Each Update element is compared to this value by Version equality, so every
            ' FromVersion attribute must be a parseable version string or the Version constructor
            ' throws.
            CurVersion = Logbook.Info.DBVersion
            ' Clearing the resolver keeps the loader from fetching external DTDs or entities
            ' referenced by the resource.
            XML.XmlResolver = Nothing
            XML.Load(xmlStream)

            ' The whole document is in memory after Load, so the resource stream can be released
            ' before any SQL runs.
            xmlStream.Close()
            xmlStream.Dispose()

            ' Update elements are visited once, in document order, so a chain of upgrades must be
            ' listed oldest first: with elements FromVersion 1.0 then 1.1, both run in one call if
            ' the 1.0 SQL stores version 1.1; listed the other way round, only the 1.0 step runs.
            xmlNodes = XML.SelectNodes("DBUpdate/Update")
            For Each xmlNode In xmlNodes
                If New Version(xmlNode.Attributes("FromVersion").Value) = CurVersion Then
                    xmlSQLNodes = xmlNode.SelectNodes("SQL")
                    For Each xmlSQLNode In xmlSQLNodes
                        ' A return of -1 from SQLQuery counts as one failed statement, but the
                        ' loop continues, so the remaining statements of the same step still run.
                        If LogDB.SQLQuery(xmlSQLNode.InnerText) = -1 Then
                            SQLErrors = SQLErrors + 1
                        End If
                    Next
                    ' Re-read from the database, not derived from the XML, so the step's own SQL
                    ' must write the new version for the next element to match.
                    CurVersion = Logbook.Info.DBVersion

                    UpdateTasks(CurVersion)
                End If
            Next
        Else
            MessageBox.Show("Database update file not found.", "Update Database", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        ' Any failed statement makes the result False even though the statements that succeeded
        ' remain applied.
        If SQLErrors > 0 Then
            MessageBox.Show(SQLErrors.ToString + " errors occurred during the database update.", "Update Database", MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        Return True
    End Function

    Public Shared Sub UpdateTasks(CurVersion As Version)

    End Sub

    ''' <summary>
    ''' Gives rows with no usable UUID a new GUID. DBInfo and Personal are fixed by one SQL update
    ''' each, using one GUID per statement, so every matching row in such a table gets the same
    ''' value; all other base tables are then edited row by row through the data set.
    ''' </summary>
    Public Shared Sub FillUUIDs()
        Dim Names As DataTable
        Dim Name As DataRow
        Dim TableName As String
        Dim TableChanged As Boolean

        'Update UUID for DBInfo and Personal
        LogDB.SQLQuery("UPDATE DBInfo SET UUID={" + Guid.NewGuid.ToString + "} WHERE UUID IS NULL OR UUID={00000000-0000-0000-0000-000000000000} OR UUID={F0AB4D33-254D-4C12-AA13-37A7E36BA8F2}")
        ' Besides null and the all-zero GUID, each of these two updates also replaces one specific
        ' fixed GUID.
        LogDB.SQLQuery("UPDATE Personal SET UUID={" + Guid.NewGuid.ToString + "} WHERE UUID IS NULL OR UUID={00000000-0000-0000-0000-000000000000} OR UUID={A0017260-8E0F-4599-BAA5-2E9D8B2F0583}")

        'Set UUID for all tables
        Names = LogDB.GetTableNames()
        ' The rows are OLE DB schema entries; only TABLE_TYPE "TABLE" is kept, so views and system
        ' tables are skipped.
        For Each Name In Names.Rows
            If Name.Item("TABLE_TYPE").ToString.ToUpper = "TABLE" Then
                TableChanged = False
                TableName = Name.Item("TABLE_NAME").ToString
                ' Only rows that lack a UUID are loaded, so the later adapter update writes back
                ' just those rows; every base table is expected to have a UUID column.
                LogDB.LoadData("SELECT * FROM " & TableName & " WHERE UUID IS NULL OR UUID={00000000-0000-0000-0000-000000000000}", TableName)
                For Each x As DataRow In LogDB.DBTable.Rows
                    ' A new GUID per row, unlike the single GUID per statement above, so these
                    ' rows each end up with a distinct UUID.
                    x.Item("UUID") = Guid.NewGuid
                    TableChanged = True
                Next
                ' The adapter write is skipped when no row in the table needed a UUID.
                If TableChanged Then
                    LogDB.UpdateData(LogDB.DBDataSet, TableName, LogDB.DBDataAdapterOle)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Checks each Logbook row's CountryID, CityID and PlaceID. An ID with no lookup row is
    ''' cleared. An ID whose lookup name differs from the dive's own text is repaired: with
    ''' UpdateIDs True the ID moves to the lookup row named like the text, otherwise the text is
    ''' overwritten with the lookup name.
    ''' </summary>
    Public Shared Sub FixLogbookLinks(UpdateIDs As Boolean)
        Dim LinkErrors As Integer = 0
        Dim Table As Dictionary(Of String, String)
        Dim SQL As String
        Dim _ID As Integer
        Dim LogbookSet As DataSet
        Dim LogbookAdapter As OleDbDataAdapter

        Backup.QuickBackup()
        ' Key is the ID column and Value serves both as the Logbook text column and as the lookup
        ' table, so the format strings below depend on table and column sharing one name.
        Table = New Dictionary(Of String, String)
        Table.Add("CountryID", "Country")
        Table.Add("CityID", "City")
        Table.Add("PlaceID", "Place")
        SQL = "SELECT ID, Country, CountryID, City, CityID, Place, PlaceID FROM Logbook ORDER BY Number"
        LogDB.LoadData(SQL, "Logbook")
        ' Kept in locals because the lookups in the loop call LoadData again, while the final
        ' write must use the Logbook data set and its adapter.
        LogbookSet = LogDB.DBDataSet
        LogbookAdapter = LogDB.DBDataAdapterOle
        For Each z As DataRow In LogbookSet.Tables("Logbook").Rows
            For Each y As KeyValuePair(Of String, String) In Table
                If Not Converter.Format.IsNull(z.Item(y.Key)) Then
                    ' For example CountryID 7 becomes SELECT Country FROM Country WHERE ID = 7.
                    LogDB.LoadData(String.Format("SELECT {0} FROM {0} WHERE ID = {1}", y.Value, z.Item(y.Key)), "Details")
                    If LogDB.DBTable.Rows.Count = 0 Then
                        z.Item(y.Key) = DBNull.Value
                        LinkErrors += 1
                    Else
                        ' Both names go through ToNormalString before comparing; equal names leave
                        ' the row untouched.
                        If Converter.Format.ToNormalString(LogDB.DBTable.Rows(0).Item(y.Value)) <> Converter.Format.ToNormalString(z.Item(y.Value)) Then
                            If UpdateIDs Then
                                ' Searches by the dive's text and switches the ID only when
                                ' exactly one lookup row has that name; zero or several matches
                                ' leave both fields as they are.
                                LogDB.LoadData(String.Format("SELECT ID, {0} FROM {0} WHERE {0} = '{1}'", y.Value, Converter.SQL.ToSQLString(Converter.Format.ToNormalString(z.Item(y.Value)))), "Details")

                                If LogDB.DBTable.Rows.Count = 1 Then
                                    _ID = CInt(LogDB.DBTable.Rows(0).Item("ID"))
                                    z.Item(y.Key) = _ID
                                    LinkErrors += 1
                                End If
                            Else
                                ' Reloads the lookup row for the stored ID so the dive's text can
                                ' be copied from it while the ID stays.
                                LogDB.LoadData(String.Format("SELECT ID, {0} FROM {0} WHERE ID = {1}", y.Value, z.Item(y.Key)), "Details")
                                If LogDB.DBTable.Rows.Count = 1 Then
                                    z.Item(y.Value) = LogDB.DBTable.Rows(0).Item(y.Value)
                                    LinkErrors += 1
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next
        ' All row edits go back in one adapter update. LinkErrors counts changed fields, not
        ' dives: one dive with both Country and City repaired adds 2.
        LogDB.UpdateData(LogbookSet, "Logbook", LogbookAdapter)
        System.Windows.MessageBox.Show(LinkErrors.ToString + " dives updated.", "FixLogbookLinks", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Rebuilds each dive's Buddy text and BuddyIDs from the comma-separated IDs it already holds,
    ''' keeping only IDs that match exactly one Buddy row.
    ''' </summary>
    Public Shared Sub FixLogbookBuddyLinks()
        ' One group is reused for every dive and cleared before each, so buddies never carry over
        ' between dives.
        Dim d As New Logbook.BuddyGroup
        Dim BuddyIDs() As String
        Dim x As DataRow
        Dim z As DataRow
        Dim LogbookSet As DataSet
        Dim LogbookAdapter As OleDbDataAdapter

        Backup.QuickBackup()

        LogDB.LoadData("SELECT ID, Buddy, BuddyIDs FROM Logbook ORDER BY Number", "Logbook")
        LogbookSet = LogDB.DBDataSet
        LogbookAdapter = LogDB.DBDataAdapterOle

        For Each z In LogbookSet.Tables("Logbook").Rows
            ' Dives without stored IDs keep their Buddy text unchanged.
            If Converter.Format.ToNormalString(z.Item("BuddyIDs")) <> "" Then
                BuddyIDs = Split(Converter.Format.ToNormalString(z.Item("BuddyIDs")), ",")

                d.Buddies.Clear()
                For i As Integer = 0 To BuddyIDs.Length - 1
                    ' Each list entry becomes its own lookup: "3,5" runs one query for ID=3 and
                    ' one for ID=5.
                    LogDB.LoadData("SELECT ID, FirstName, LastName FROM Buddy WHERE ID=" + BuddyIDs(i), "Buddies")
                    If LogDB.DBTable.Rows.Count = 1 Then
                        x = LogDB.DBTable.Rows(0)
                        d.Buddies.Add(New Logbook.Buddy(CInt(x.Item("ID")), Converter.Format.ToNormalString(x.Item("FirstName")), Converter.Format.ToNormalString(x.Item("LastName")), True))
                    End If
                Next
                ' Text and IDs are both produced from the same group, so the two fields agree and
                ' list only the buddies that were found.
                z.Item("Buddy") = d.ToString
                z.Item("BuddyIDs") = d.ToIDString
            End If
        Next

        LogDB.UpdateData(LogbookSet, "Logbook", LogbookAdapter)
        System.Windows.MessageBox.Show("Dives updated.", "FixLogbookBuddyLinks", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Runs the country, city, place and buddy link creation in one pass behind a single backup:
    ''' each distinct text value in Logbook gets a lookup row if none has that name, then four join
    ''' updates write the IDs. Inserted rows are not counted; only the joins' row counts are
    ''' reported.
    ''' </summary>
    Public Shared Sub AutoCreateLinks()
        Dim DiveChanged As Integer = 0
        Dim SearchString As String
        Dim BuddyNames() As String
        Dim BuddyFirstname As String
        Dim BuddyLastname As String

        Backup.QuickBackup()
        'Country
        'Check list
        LogDB.LoadData("SELECT Country from Logbook GROUP BY Country", "Country")
        ' GROUP BY returns each distinct Country text once, so repeated values cause one check and
        ' at most one insert.
        For Each x As DataRow In LogDB.DBTable.Rows
            ' The same string is used for the existence check and the insert, so a new row's name
            ' equals the text the join later compares against.
            SearchString = Converter.SQL.ToSQLString(Converter.Format.ToNormalString(x.Item("Country")))

            ' Only a count of exactly 0 leads to an insert.
            If Converter.Format.ToNumericInt(LogDB.SQLScalar(String.Format("SELECT Count(Country) AS Anz FROM Country WHERE Country='{0}'", SearchString), -1)) = 0 Then
                ' GetNextID supplies the key, as the insert gives an explicit ID instead of
                ' relying on the table.
                LogDB.SQLQuery(String.Format("INSERT INTO Country (ID, Country) VALUES ({0},'{1}')", LogDB.GetNextID("Country"), SearchString))
            End If
        Next

        'City
        'Check list
        LogDB.LoadData("SELECT City from Logbook GROUP BY City", "City")
        For Each x As DataRow In LogDB.DBTable.Rows
            SearchString = Converter.SQL.ToSQLString(Converter.Format.ToNormalString(x.Item("City")))

            If Converter.Format.ToNumericInt(LogDB.SQLScalar(String.Format("SELECT Count(City) AS Anz FROM City WHERE City='{0}'", SearchString), -1)) = 0 Then
                LogDB.SQLQuery(String.Format("INSERT INTO City (ID, City) VALUES ({0},'{1}')", LogDB.GetNextID("City"), SearchString))
            End If
        Next

        'Place
        'Check list
        LogDB.LoadData("SELECT Place from Logbook GROUP BY Place", "Place")
        For Each x As DataRow In LogDB.DBTable.Rows
            SearchString = Converter.SQL.ToSQLString(Converter.Format.ToNormalString(x.Item("Place")))

            If Converter.Format.ToNumericInt(LogDB.SQLScalar(String.Format("SELECT Count(Place) AS Anz FROM Place WHERE Place='{0}'", SearchString), -1)) = 0 Then
                LogDB.SQLQuery(String.Format("INSERT INTO Place (ID, Place) VALUES ({0},'{1}')", LogDB.GetNextID("Place"), SearchString))
            End If
        Next

        'Buddy
        'Check list
        LogDB.LoadData("SELECT Buddy from Logbook GROUP BY Buddy", "Buddy")
        For Each x As DataRow In LogDB.DBTable.Rows
            ' The buddy text is split on single spaces: the first word is the first name and the
            ' remaining words, rejoined, the last name. For example "Jo van Dam" gives FirstName
            ' "Jo" and LastName "van Dam"; a single word gives an empty last name.
            BuddyNames = Converter.Format.ToNormalString(x.Item("Buddy")).Split(" "c)

            BuddyFirstname = Converter.SQL.ToSQLString(BuddyNames(0))
            BuddyLastname = ""
            If BuddyNames.Length > 1 Then
                For i As Integer = 1 To BuddyNames.Length - 1
                    BuddyLastname = BuddyLastname + BuddyNames(i) + " "
                Next
            End If
            ' TrimEnd drops the trailing space that the loop leaves after the last word.
            BuddyLastname = Converter.SQL.ToSQLString(New String(BuddyLastname.TrimEnd(" "c).ToCharArray))

            If Converter.Format.ToNumericInt(LogDB.SQLScalar(String.Format("SELECT Count(FirstName) AS Anz FROM Buddy WHERE FirstName='{0}' AND LastName='{1}'", BuddyFirstname, BuddyLastname), -1)) = 0 Then
                LogDB.SQLQuery(String.Format("INSERT INTO Buddy (ID, FirstName, LastName) VALUES ({0},'{1}','{2}')", LogDB.GetNextID("Buddy"), BuddyFirstname, BuddyLastname))
            End If
        Next

        'Update IDs
        DiveChanged += LogDB.SQLQuery("UPDATE Logbook INNER JOIN Country ON Logbook.Country=Country.Country SET Logbook.CountryID = Country.ID")
        DiveChanged += LogDB.SQLQuery("UPDATE Logbook INNER JOIN City ON Logbook.City=City.City SET Logbook.CityID = City.ID")
        DiveChanged += LogDB.SQLQuery("UPDATE Logbook INNER JOIN Place ON Logbook.Place=Place.Place SET Logbook.PlaceID = Place.ID")
        ' BuddyIDs receives the single ID of the buddy whose first and last name, joined by one
        ' space, equal the whole Buddy text.
        DiveChanged += LogDB.SQLQuery("UPDATE Logbook INNER JOIN Buddy ON Logbook.Buddy=Buddy.FirstName + ' ' + Buddy.LastName SET Logbook.BuddyIDs = Buddy.ID")

        ' The total sums the four joins' affected-row counts, so a dive matched in all four tables
        ' adds 4.
        System.Windows.MessageBox.Show(DiveChanged.ToString + " rows updated.", "AutoCreateLinks", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' The country step of AutoCreateLinks on its own, without a backup, reporting inserted
    ''' countries and updated dives separately.
    ''' </summary>
    Public Shared Sub AutoCreateCountryLinks()
        Dim SearchString As String
        Dim CountryChanged As Integer = 0
        Dim DiveChanged As Integer = 0

        LogDB.LoadData("SELECT Country from Logbook GROUP BY Country", "Country")
        For Each x As DataRow In LogDB.DBTable.Rows
            SearchString = Converter.SQL.ToSQLString(Converter.Format.ToNormalString(x.Item("Country")))

            If Converter.Format.ToNumericInt(LogDB.SQLScalar(String.Format("SELECT Count(Country) AS Anz FROM Country WHERE Country='{0}'", SearchString), -1)) = 0 Then
                LogDB.SQLQuery(String.Format("INSERT INTO Country (ID, Country) VALUES ({0},'{1}')", LogDB.GetNextID("Country"), SearchString))
                CountryChanged += 1
            End If
        Next

        ' Runs after all inserts so the new countries are already joinable; the result is the
        ' number of rows the join updated.
        DiveChanged = LogDB.SQLQuery("UPDATE Logbook INNER JOIN Country ON Logbook.Country=Country.Country SET Logbook.CountryID = Country.ID")

        MessageBox.Show(String.Format("{0} countries were added and {1} dives updated", CountryChanged, DiveChanged), "Convert", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Same steps as AutoCreateCountryLinks, for the City text and CityID.
    ''' </summary>
    Public Shared Sub AutoCreateCityLinks()
        Dim SearchString As String
        Dim CityChanged As Integer = 0
        Dim DiveChanged As Integer = 0

        LogDB.LoadData("SELECT City from Logbook GROUP BY City", "City")
        For Each x As DataRow In LogDB.DBTable.Rows
            SearchString = Converter.SQL.ToSQLString(Converter.Format.ToNormalString(x.Item("City")))

            If Converter.Format.ToNumericInt(LogDB.SQLScalar(String.Format("SELECT Count(City) AS Anz FROM City WHERE City='{0}'", SearchString), -1)) = 0 Then
                LogDB.SQLQuery(String.Format("INSERT INTO City (ID, City) VALUES ({0},'{1}')", LogDB.GetNextID("City"), SearchString))
                CityChanged += 1
            End If
        Next

        DiveChanged = LogDB.SQLQuery("UPDATE Logbook INNER JOIN City ON Logbook.City=City.City SET Logbook.CityID = City.ID")

        MessageBox.Show(String.Format("{0} cities were added and {1} dives updated", CityChanged, DiveChanged), "Convert", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Same steps as AutoCreateCountryLinks, for the Place text and PlaceID.
    ''' </summary>
    Public Shared Sub AutoCreatePlaceLinks()
        Dim SearchString As String
        Dim PlaceChanged As Integer = 0
        Dim DiveChanged As Integer = 0

        LogDB.LoadData("SELECT Place from Logbook GROUP BY Place", "Place")
        For Each x As DataRow In LogDB.DBTable.Rows
            SearchString = Converter.SQL.ToSQLString(Converter.Format.ToNormalString(x.Item("Place")))

            If Converter.Format.ToNumericInt(LogDB.SQLScalar(String.Format("SELECT Count(Place) AS Anz FROM Place WHERE Place='{0}'", SearchString), -1)) = 0 Then
                LogDB.SQLQuery(String.Format("INSERT INTO Place (ID, Place) VALUES ({0},'{1}')", LogDB.GetNextID("Place"), SearchString))
                PlaceChanged += 1
            End If
        Next

        DiveChanged = LogDB.SQLQuery("UPDATE Logbook INNER JOIN Place ON Logbook.Place=Place.Place SET Logbook.PlaceID = Place.ID")

        MessageBox.Show(String.Format("{0} dive sites were added and {1} dives updated", PlaceChanged, DiveChanged), "Convert", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' The buddy step of AutoCreateLinks alone, with the same first-word/remaining-words split and
    ''' a count of inserted buddies.
    ''' </summary>
    Public Shared Sub AutoCreateBuddyLinks()
        Dim BuddyNames() As String
        Dim BuddyFirstname As String
        Dim BuddyLastname As String
        Dim i As Integer
        Dim BuddyChanged As Integer = 0
        Dim DiveChanged As Integer = 0

        LogDB.LoadData("SELECT Buddy from Logbook GROUP BY Buddy", "Buddy")
        For Each x As DataRow In LogDB.DBTable.Rows
            BuddyNames = Converter.Format.ToNormalString(x.Item("Buddy")).Split(" "c)

            BuddyFirstname = Converter.SQL.ToSQLString(BuddyNames(0))
            BuddyLastname = ""
            If BuddyNames.Length > 1 Then
                For i = 1 To BuddyNames.Length - 1
                    BuddyLastname = BuddyLastname + BuddyNames(i) + " "
                Next
            End If
            BuddyLastname = Converter.SQL.ToSQLString(New String(BuddyLastname.TrimEnd(" "c).ToCharArray))

            If Converter.Format.ToNumericInt(LogDB.SQLScalar(String.Format("SELECT Count(FirstName) AS Anz FROM Buddy WHERE FirstName='{0}' AND LastName='{1}'", BuddyFirstname, BuddyLastname), -1)) = 0 Then
                LogDB.SQLQuery(String.Format("INSERT INTO Buddy (ID, FirstName, LastName) VALUES ({0},'{1}','{2}')", LogDB.GetNextID("Buddy"), BuddyFirstname, BuddyLastname))
                BuddyChanged += 1
            End If
        Next

        ' Matches the concatenated full name against the whole Buddy text and stores one ID in
        ' BuddyIDs.
        DiveChanged = LogDB.SQLQuery("UPDATE Logbook INNER JOIN Buddy ON Logbook.Buddy=Buddy.FirstName + ' ' + Buddy.LastName SET Logbook.BuddyIDs = Buddy.ID")

        MessageBox.Show(String.Format("{0} buddies were added and {1} dives updated", BuddyChanged, DiveChanged), "Convert", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Restamps every dive by calling the per-dive overload; the ID list is held in a local because
    ''' each call reloads LogDB.DBTable.
    ''' </summary>
    Public Shared Sub FixConcurrencyError()
        Dim ID As Integer
        Dim LogIDs As DataTable
        LogDB.LoadData("SELECT ID from Logbook", "LogIDs")
        LogIDs = LogDB.DBTable
        For Each x As DataRow In LogIDs.Rows
            ID = CInt(x(0))
            FixConcurrencyError(ID)
        Next
        MessageBox.Show("Fix done", "Fix Concurrency", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Rewrites one dive's Entrytime using ToTimeString and sets Updated to the current UTC time;
    ''' an ID with no matching row does nothing.
    ''' </summary>
    Public Shared Sub FixConcurrencyError(DiveID As Integer)
        Dim SQLString As String = "SELECT Entrytime FROM Logbook WHERE ID=" + DiveID.ToString
        Dim Entrytime As String
        LogDB.LoadData(SQLString, "Logbook")
        If LogDB.DBTable.Rows.Count = 1 Then
            ' IsDate accepts either a date value or text that parses as a date.
            If IsDate(LogDB.DBTable.Rows(0)("Entrytime")) Then
                Entrytime = Converter.Format.ToTimeString(LogDB.DBTable.Rows(0)("Entrytime"))
            Else
                Entrytime = "Null"
            End If
            ' UtcNow is formatted with the current culture's default date and time text.
            SQLString = String.Format("UPDATE Logbook SET Entrytime='{0}', Updated='{1}' WHERE ID={2}", Entrytime, DateTime.UtcNow, DiveID.ToString)
            LogDB.SQLQuery(SQLString)
        End If
    End Sub

    ''' <summary>
    ''' Encodes a GDI+ image into bytes, as PNG unless a format is given; a Nothing image gives
    ''' Nothing.
    ''' </summary>
    Public Shared Function ImageToBlob(DBImage As System.Drawing.Image, Optional ImgFormat As System.Drawing.Imaging.ImageFormat = Nothing) As Byte()
        Dim _Bin As Byte()

        If DBImage Is Nothing Then
            Return Nothing
        End If

        _Bin = Nothing
        Using _Stream As New MemoryStream
            If Not ImgFormat Is Nothing Then
                DBImage.Save(_Stream, ImgFormat)
            Else
                DBImage.Save(_Stream, System.Drawing.Imaging.ImageFormat.Png)
            End If

            ' The buffer is sized to the encoded length, and Position goes back to 0 because Save
            ' leaves it at the end.
            ReDim _Bin(CInt(_Stream.Length) - 1)
            _Stream.Position = 0
            _Stream.Read(_Bin, 0, CInt(_Stream.Length))
        End Using
        Return _Bin
    End Function

    ''' <summary>
    ''' WPF variant: only BitmapSource images can be encoded, so any other ImageSource returns
    ''' Nothing; PNG is used when no encoder is passed.
    ''' </summary>
    Public Shared Function ImageToBlob(DBImage As Media.ImageSource, Optional Encoder As BitmapEncoder = Nothing) As Byte()
        Dim BitmapImage As BitmapSource = TryCast(DBImage, BitmapSource)
        Dim _Bin As Byte()

        If BitmapImage Is Nothing Then Return Nothing
        _Bin = Nothing

        If Encoder Is Nothing Then Encoder = New PngBitmapEncoder

        ' The frame is added to the encoder passed in, and a WPF encoder can be saved only once,
        ' so callers need a fresh encoder for each call.
        Encoder.Frames.Add(BitmapFrame.Create(BitmapImage))
        Using _Stream As New MemoryStream

            Encoder.Save(_Stream)
            ' ToArray copies exactly the bytes written, with no manual sizing.
            _Bin = _Stream.ToArray
        End Using
        Return _Bin
    End Function

    ''' <summary>
    ''' Decodes a blob value into a WPF BitmapImage; null values, values that are not byte arrays
    ''' and undecodable data all return Nothing through the null check or the catch.
    ''' </summary>
    Public Shared Function ImageFromBlob(ByVal DBItem As Object) As BitmapImage
        Dim BMP As BitmapImage
        Dim IMG() As Byte
        Dim MS As MemoryStream

        If Converter.Format.IsNull(DBItem) Then Return Nothing

        Try
            BMP = New BitmapImage
            IMG = DirectCast(DBItem, Byte())
            MS = New MemoryStream(IMG)

            ' The MemoryStream is not disposed, because with the default cache option the image
            ' may still read from it after EndInit.
            BMP.BeginInit()
            BMP.StreamSource = MS
            BMP.EndInit()
            Return BMP
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Read image from database (blob) data as a standard System.Drawing.Image format.
    ''' </summary>
    ''' <param name="DBItem">The blob value from the database.</param>
    ''' <returns>Return the image object or Nothing on fail.</returns>
    Public Shared Function DrawingImageFromBlob(ByVal DBItem As Object) As System.Drawing.Image
        Dim IMG() As Byte
        Dim MS As MemoryStream

        ' Only DBNull is checked here; Nothing or a non-byte value fails in the cast or stream
        ' constructor and returns Nothing through the catch.
        If IsDBNull(DBItem) Then Return Nothing

        Try
            IMG = DirectCast(DBItem, Byte())
            MS = New MemoryStream(IMG)
            ' GDI+ needs its source stream for the image's whole lifetime, so MS is deliberately
            ' left open.
            Return System.Drawing.Image.FromStream(MS)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
End Namespace
