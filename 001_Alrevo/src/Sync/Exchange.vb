' Moves single rows of the Country, City, Place and Fish tables between the log database and
' indented JSON exchange files. Exporting builds an ExchangeFile whose ExchangeItems each query
' Common.LogDB for one row by ID and copy its columns into a JObject under JSON-style keys.
' Importing deserializes a file, accepts it only if it carries the expected file type marker, and
' leaves writing to ImportItem, which is called per item and maps the keys back to columns. Both
' the item constructor and ImportItem read rows from Common.LogDB.DBTable right after their own
' LoadData call, so no other query may run between those steps.
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Namespace Alrevo.Sync
Public Class Exchange
    Public Shared Function ImportFile(Filename As String) As ExchangeFile
        ' Any failure returns Nothing, including a missing file or malformed JSON. Empty content
        ' deserializes to Nothing, and reading FileType then throws, which is caught here too.
        Try
            Dim docu As ExchangeFile = JsonConvert.DeserializeObject(Of ExchangeFile)(IO.File.ReadAllText(Filename))

            ' Only the marker written by the ExchangeFile constructors is accepted, so other JSON
            ' files that happen to parse are rejected.
            If docu.FileType = "ObtaVanExchange" Then
                Return docu
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function ExportFile(Filename As String, TableName As String, ID As Long) As ExchangeFile
        ' Building the ExchangeFile queries the database, and the file is written only after that
        ' succeeds. Any exception in either step returns Nothing, which may leave no file written.
        Try
            Dim Exch As New ExchangeFile(TableName, ID)
            ' The JsonIgnore attributes keep IsChecked and the helper properties out of the
            ' output, so each item is written as just ItemType and Data.
            Dim strData As String = JsonConvert.SerializeObject(Exch, Formatting.Indented)

            IO.File.WriteAllText(Filename, strData)

            Return Exch
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function ExportFile(Filename As String, TableNames() As String, IDs() As Long) As ExchangeFile
        Try
            ' If the two arrays differ in length, the file is still written, with an empty data
            ' array.
            Dim Exch As New ExchangeFile(TableNames, IDs)
            Dim strData As String = JsonConvert.SerializeObject(Exch, Formatting.Indented)

            IO.File.WriteAllText(Filename, strData)

            Return Exch
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shared constants for file dialogs; the filter string follows the description|pattern form
    ''' that file dialogs expect.
    ''' </summary>
    Public Shared ReadOnly FileExtension As String = ".dlexch"
    Public Shared ReadOnly FileDialogFilter As String = "Dive Log Exchange (*.dlexch)|*.dlexch"

    Public Class ExchangeFile
        Public Property FileType As String

        Public Property Version As String

        Public Property Program As String

        Public Property Data As ExchangeItem()

        ''' <summary>
        ''' Parameterless constructor used when deserializing, leaving the properties for the JSON
        ''' to fill.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Both constructors stamp the same file type marker that ImportFile checks for, along with
        ''' format version "1".
        ''' </summary>
        Public Sub New(TableName As String, ID As Long)
            FileType = "ObtaVanExchange"
            Version = "1"
            Program = Common.ProgramTitle

            Dim ListOfItems As New List(Of ExchangeItem)

            ListOfItems.Add(New ExchangeItem(TableName, ID))

            Data = ListOfItems.ToArray
        End Sub

        Public Sub New(TableNames() As String, IDs() As Long)
            FileType = "ObtaVanExchange"
            Version = "1"
            Program = Common.ProgramTitle

            Dim ListOfItems As New List(Of ExchangeItem)

            ' Pairs are matched by index, so TableNames {"City","Fish"} with IDs {5,9} yield a
            ' City item for ID 5 and a MarineLife item for ID 9.
            If TableNames.Length = IDs.Length Then
                For i = 0 To TableNames.Length - 1
                    ListOfItems.Add(New ExchangeItem(TableNames(i), IDs(i)))
                Next
            End If

            Data = ListOfItems.ToArray
        End Sub

        ''' <summary>
        ''' Returns each distinct database table name once, in order of first appearance, skipping
        ''' unknown item types. For example, items MarineLife, City, MarineLife give
        ''' {"Fish","City"}.
        ''' </summary>
        Public Function GetTableNames() As List(Of String)
            Dim lstTables As New List(Of String)

            For Each itm As ExchangeItem In Data
                If Not lstTables.Contains(itm.TableName) AndAlso itm.IsKnownItemType Then
                    lstTables.Add(itm.TableName)
                End If
            Next

            Return lstTables
        End Function

        ''' <summary>
        ''' IsChecked is never serialized, so right after import every item is unchecked and this
        ''' count stays 0 until code sets the flags.
        ''' </summary>
        Public Function GetCheckCount() As Integer
            Return (From itm As ExchangeItem In Data
                      Where itm.IsChecked = True).Count
        End Function

        Public Function GetCheckCount(ByVal TableName As String) As Integer
            Return (From itm As ExchangeItem In Data
                      Where itm.IsChecked = True AndAlso itm.TableName = TableName).Count
        End Function

        ''' <summary>
        ''' Matches on the database table name, not ItemType, so pass "Fish" for marine life.
        ''' Unknown types have TableName "", so passing "" counts them.
        ''' </summary>
        Public Function GetItemCount(ByVal TableName As String) As Integer
            Return (From itm As ExchangeItem In Data
                      Where itm.TableName = TableName).Count
        End Function
    End Class

    Public Class ExchangeItem
        Public Property ItemType As String

        ''' <summary>
        ''' Holds the row's values keyed by the JSON names from DBNameToJson, plus a gpsLocation
        ''' object for places.
        ''' </summary>
        Public Property Data() As JObject

        <JsonIgnore>
        Public Property IsChecked As Boolean

#Region "Auxiliary functions"
        <JsonIgnore>
        Public ReadOnly Property TableName As String
            Get
                ' Maps the serialized ItemType to its database table. Only marine life differs,
                ' being stored in Fish, which is the reverse of the mapping in the constructor.
                Select Case ItemType
                    Case "Country" : Return "Country"
                    Case "City" : Return "City"
                    Case "Place" : Return "Place"
                    Case "MarineLife" : Return "Fish"
                    Case Else : Return ""
                End Select
            End Get
        End Property

        <JsonIgnore>
        Public ReadOnly Property TableLabel As String
            Get
                ' Localized display name per type, loaded through Common.lngDLL. Unknown types get
                ' "".
                Select Case ItemType
                    Case "Country" : Return Common.lngDLL.LoadText(18012, True)
                    Case "City" : Return Common.lngDLL.LoadText(18013, True)
                    Case "Place" : Return Common.lngDLL.LoadText(18014, True)
                    Case "MarineLife" : Return Common.lngDLL.LoadText(4594)
                    Case Else : Return ""
                End Select
            End Get
        End Property

        <JsonIgnore>
        Public ReadOnly Property IsKnownItemType As Boolean
            Get
                Select Case ItemType
                    Case "Country" : Return True
                    Case "City" : Return True
                    Case "Place" : Return True
                    Case "MarineLife" : Return True
                    Case Else : Return False
                End Select
            End Get
        End Property
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Used by deserialization. Data and ItemType come from the JSON.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Takes the database table name ("Fish", not "MarineLife"). Any other name exits at once
        ''' and leaves ItemType and Data as Nothing.
        ''' </summary>
        Public Sub New(TableName As String, ID As Long)
            Dim dblqry As String
            Dim CurrentDataRow As DataRow = Nothing

            Select Case TableName
                Case "Country"
                    dblqry = String.Format("SELECT * FROM Country WHERE ID={0}", ID.ToString)
                    ItemType = "Country"
                Case "City"
                    dblqry = String.Format("SELECT * FROM City WHERE ID={0}", ID.ToString)
                    ItemType = "City"
                Case "Place"
                    dblqry = String.Format("SELECT * FROM Place WHERE ID={0}", ID.ToString)
                    ItemType = "Place"
                Case "Fish"
                    dblqry = String.Format("SELECT * FROM Fish WHERE ID={0}", ID.ToString)
                    ItemType = "MarineLife"
                Case Else
                    Exit Sub
            End Select

            Common.LogDB.LoadData(dblqry, "Details")

            ' Values are copied only when exactly one row matches. If no row matches, Data stays
            ' an empty JObject.
            If Common.LogDB.DBTable.Rows.Count = 1 Then
                CurrentDataRow = Common.LogDB.DBTable.Rows(0)
            End If

            Data = New JObject
            If Not CurrentDataRow Is Nothing Then
                For i = 0 To Common.LogDB.DBTable.Columns.Count - 1
                    Dim ColumnName As String = Common.LogDB.DBTable.Columns(i).ColumnName

                    ' Keys, sync metadata and Lat/Lon are excluded, so they fall through to the
                    ' ElseIf. For a Place, the Lat column then adds the gpsLocation object once,
                    ' and only when both coordinates are non-null.
                    If Not IsDBNull(CurrentDataRow(i)) AndAlso Not IsFieldExcluded(ColumnName) Then
                        Data.Add(DBNameToJson(ColumnName), New JValue(CurrentDataRow(i)))
                    ElseIf TableName = "Place" AndAlso ColumnName = "Lat" AndAlso Not IsDBNull(CurrentDataRow("Lat")) AndAlso Not IsDBNull(CurrentDataRow("Lon")) Then
                        Dim JLatLon As New JObject

                        ' The stored coordinate strings are converted to decimal degrees here, and
                        ' ImportItem converts them back with DoubleToWG84.
                        JLatLon.Add("latitude", New JValue(Converter.Geo.WG84ToDouble(Converter.Format.ToNormalString(CurrentDataRow("Lat")))))
                        JLatLon.Add("longitude", New JValue(Converter.Geo.WG84ToDouble(Converter.Format.ToNormalString(CurrentDataRow("Lon")))))

                        Data.Add("gpsLocation", JLatLon)
                    End If
                Next
            End If
        End Sub
#End Region

        Public Sub ImportItem(ByVal Update As Boolean)
            Dim dblqry As String
            Dim CurrentDataRow As DataRow = Nothing
            Dim TableName As String

            ' Existing rows are found by the item's name from ToString, not by ID, because IDs are
            ' excluded from export and differ between databases.
            Select Case ItemType
                Case "Country"
                    dblqry = String.Format("SELECT * FROM Country WHERE Country='{0}'", Converter.SQL.ToSQLString(ToString))
                    TableName = "Country"
                Case "City"
                    dblqry = String.Format("SELECT * FROM City WHERE City='{0}'", Converter.SQL.ToSQLString(ToString))
                    TableName = "City"
                Case "Place"
                    dblqry = String.Format("SELECT * FROM Place WHERE Place='{0}'", Converter.SQL.ToSQLString(ToString))
                    TableName = "Place"
                Case "MarineLife"
                    dblqry = String.Format("SELECT * FROM Fish WHERE CommonName='{0}'", Converter.SQL.ToSQLString(ToString))
                    TableName = "Fish"
                Case Else
                    Exit Sub
            End Select

            Common.LogDB.LoadData(dblqry, "Details")


            ' A new row is added when Update is False or the name does not match exactly one row.
            ' For example, two existing places named the same give Count 2, so a new row is
            ' inserted even with Update True. New rows get the next ID, a fresh UUID and a
            ' timestamp, since the file carries none of these.
            If Common.LogDB.DBTable.Rows.Count <> 1 OrElse Update = False Then
                CurrentDataRow = Common.LogDB.DBTable.NewRow
                CurrentDataRow("ID") = Common.LogDB.GetNextID(TableName)
                CurrentDataRow("UUID") = System.Guid.NewGuid
                CurrentDataRow("Updated") = DateTime.UtcNow
                Common.LogDB.DBTable.Rows.Add(CurrentDataRow)
            ElseIf Common.LogDB.DBTable.Rows.Count = 1 AndAlso Update = True Then
                CurrentDataRow = Common.LogDB.DBTable.Rows(0)
            End If

            If CurrentDataRow IsNot Nothing Then
                ' Each property is written on its own inside a Try, so a key with no matching
                ' column, or a value the column rejects, is skipped without stopping the rest.
                For Each child As JProperty In Data.Children()
                    Try
                        If child.Name = "photo" Then
                            ' "photo" holds Base64 text, decoded to binary for the picture column
                            ' chosen by JsonToDBName (FlagPic for countries, Map for cities and
                            ' places).
                            CurrentDataRow(JsonToDBName(child.Name)) = Converter.Binary.FromBase64String(child.Value.ToString)
                        ElseIf child.Name = "gpsLocation" AndAlso ItemType = "Place" Then
                            CurrentDataRow("Lat") = Converter.Geo.DoubleToWG84(child.Value("latitude").Value(Of Double), Converter.Geo.eCoordinateType.Latitude)
                            CurrentDataRow("Lon") = Converter.Geo.DoubleToWG84(child.Value("longitude").Value(Of Double), Converter.Geo.eCoordinateType.Longitude)
                        Else
                            ' Other values are assigned as strings, relying on the column to
                            ' convert them.
                            CurrentDataRow(JsonToDBName(child.Name)) = child.Value.ToString
                        End If
                    Catch ex As Exception

                    End Try
                Next
                ' Set after the loop, so the timestamp marks this import whichever branch created
                ' the row.
                CurrentDataRow("Updated") = DateTime.UtcNow
                Common.LogDB.UpdateData(Common.LogDB.DBTable)
            End If
        End Sub

        ''' <summary>
        ''' Gives the item's name as stored in Data, or Nothing when the name property is absent.
        ''' Unknown types return a descriptive text instead.
        ''' </summary>
        Public Overrides Function ToString() As String
            Select Case ItemType
                Case "Country"
                    Return Data("name")?.ToString
                Case "City"
                    Return Data("name")?.ToString
                Case "Place"
                    Return Data("name")?.ToString
                Case "MarineLife"
                    Return Data("commonName")?.ToString
                Case Else
                    Return "Unknown Item (" & Me.ItemType & ")"
            End Select
        End Function

        ''' <summary>
        ''' For example, a Place named "Reef" gives "Reef" followed by its localized table label in
        ''' parentheses. Unknown types get no suffix.
        ''' </summary>
        Public Function ToLongString()
            Dim itm As String = ToString()

            If Me.IsKnownItemType Then
                itm &= " (" & TableLabel & ")"
            End If

            Return itm
        End Function

        ''' <summary>
        ''' Reverse of DBNameToJson for renamed columns only. Other keys pass through in lower case,
        ''' such as "maxDepth" or "notes". They still reach "MaxDepth" or "Notes" because DataTable
        ''' column lookup by name falls back to a case-insensitive match.
        ''' </summary>
        Private Function JsonToDBName(ByVal JsonName As String) As String
            Select Case ItemType
                Case "Country"
                    Select Case JsonName
                        Case "gmtOffset" : Return "Gmt"
                        Case "name" : Return "Country"
                        Case "exchangeRate" : Return "CurFactor"
                        Case "photo" : Return "FlagPic"
                        Case "photoURL" : Return "FlagPath"
                        Case Else : Return JsonName
                    End Select
                Case "City"
                    Select Case JsonName
                        Case "name" : Return "City"
                        Case "cityType" : Return "Type"
                        Case "photo" : Return "Map"
                        Case "photoURL" : Return "MapPath"
                        Case Else : Return JsonName
                    End Select
                Case "Place"
                    Select Case JsonName
                        Case "name" : Return "Place"
                        Case "waterType" : Return "Water"
                        Case "photo" : Return "Map"
                        Case "photoURL" : Return "MapPath"
                        Case Else : Return JsonName
                    End Select
                Case "MarineLife"
                    Select Case JsonName
                        Case "className" : Return "Class"
                        Case "legalNotices" : Return "Legal"
                        Case "order" : Return "Ord"
                        Case "photoURL" : Return "PhotoPath"
                        Case Else : Return JsonName
                    End Select
                Case Else
                    Return JsonName
            End Select
        End Function

        ''' <summary>
        ''' Columns without an explicit mapping are lowercased. For a Country, "CurFactor" becomes
        ''' "exchangeRate", while an unlisted column "Notes" becomes "notes".
        ''' </summary>
        Private Function DBNameToJson(ByVal DBName As String) As String
            Select Case ItemType
                Case "Country"
                    Select Case DBName
                        Case "Gmt" : Return "gmtOffset"
                        Case "Country" : Return "name"
                        Case "CurFactor" : Return "exchangeRate"
                        Case "FlagPic" : Return "photo"
                        Case "FlagPath" : Return "photoURL"
                        Case Else : Return DBName.ToLower
                    End Select
                Case "City"
                    Select Case DBName
                        Case "City" : Return "name"
                        Case "Type" : Return "cityType"
                        Case "Map" : Return "photo"
                        Case "MapPath" : Return "photoURL"
                        Case Else : Return DBName.ToLower
                    End Select
                Case "Place"
                    Select Case DBName
                        Case "Place" : Return "name"
                        Case "MaxDepth" : Return "maxDepth"
                        Case "Water" : Return "waterType"
                        Case "WaterName" : Return "waterName"
                        Case "Map" : Return "photo"
                        Case "MapPath" : Return "photoURL"
                        Case Else : Return DBName.ToLower
                    End Select
                Case "MarineLife"
                    Select Case DBName
                        Case "CommonName" : Return "commonName"
                        Case "CommonCat" : Return "commonCat"
                        Case "ScientificName" : Return "scientificName"
                        Case "Class" : Return "className"
                        Case "Ord" : Return "order"
                        Case "Legal" : Return "legalNotices"
                        Case "PhotoPath" : Return "photoURL"
                        Case "URL" : Return "URL"
                        Case Else : Return DBName.ToLower
                    End Select
                Case Else
                    Return DBName.ToLower
            End Select
        End Function

        ''' <summary>
        ''' Drops row IDs, link IDs and sync fields, which ImportItem regenerates or leaves unset.
        ''' Lat and Lon are dropped so that Place coordinates travel only as the converted
        ''' gpsLocation object.
        ''' </summary>
        Private Function IsFieldExcluded(ByVal ColumnName As String) As Boolean
            Select Case ColumnName
                Case "ID" : Return True
                Case "LogID" : Return True
                Case "CountryID" : Return True

                Case "UUID" : Return True
                Case "Updated" : Return True

                Case "Lat" : Return True
                Case "Lon" : Return True

                Case Else : Return False
            End Select
        End Function
    End Class
End Class
End Namespace
