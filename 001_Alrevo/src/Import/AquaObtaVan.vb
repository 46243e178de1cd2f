' Imports dives from a semicolon-separated export, read into ArrImport as (column, row), where row
' 0 is a header and each later row is one dive. CreatePreview must run first, because it fills
' ArrImport and Import only reads it. A nine-column table goes through Import2, which reads a
' short set of fields and loads a per-dive profile file from the same folder. Any other width goes
' through Import1, which reads the full field set and may first load divesites.csv into the Place
' table, so dives can be linked to sites by name. Both paths hand each dive to the list or the
' table and raise ImportProgress.
Imports System.IO
Imports System.Windows.Forms
Imports Alrevo.Converter

Namespace Alrevo.Import
Public Class AquaObtaVan
    Inherits ImportBase

    ''' <summary>
    ''' Holds the parsed export as (column, row). CreatePreview fills it and both import paths share
    ''' it; row 0 is the header.
    ''' </summary>
    Dim ArrImport(,) As String

    Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
    Event ImportError(ErrorMessage As String)

    Public Overrides Sub CreatePreview()
        Dim MyCSV As New CSV(m_ImportFile)

        ClearPreview()
        ArrImport = MyCSV.CSVQuickParse(";", vbCrLf)

        ' Rows start at 1 to skip the header, so preview index k stands for row k+1, which is why
        ' the import loops test i - 1.
        For i As Integer = 1 To ArrImport.GetUpperBound(1)
            MyBase.m_PreviewList.Add(ArrImport(0, i) & " - " & ArrImport(1, i))
        Next

    End Sub

    Public Overrides Sub Import()

        ' An upper bound of 8 in the column dimension means nine columns: number, date, time,
        ' location, place, depth, dive time, buddy and comments.
        If ArrImport.GetUpperBound(0) = 8 Then
            Import2()
            Return
        End If

        Import1()

    End Sub
    Private Sub Import1()
        Dim NewNumber, AsNumber As Integer
        Dim CurCount, CountDives As Integer
        Dim NewDive As Logbook.Dive
        Dim DiveDat As Date
        Dim PlaceID As Integer
        Dim ImportPlaceID As Boolean

        ClearDives()

        CurCount = 0
        If m_ImportAll Then
            ' The upper bound of the row dimension equals the number of data rows, because row 0
            ' is the header.
            CountDives = UBound(ArrImport, 2)
        Else
            CountDives = m_PreviewListSel.Count
        End If

        ' Runs before the loop so that the sites it inserts can be found by the per-dive name
        ' lookup below.
        ImportPlaceID = ImportLocations()

        For i As Integer = 1 To ArrImport.GetUpperBound(1)
            If m_PreviewListSel.Contains(i - 1) Or m_ImportAll Then

                NewDive = New Logbook.Dive
                NewNumber = GetLastDiveNumber() + 1
                NewDive.Number = NewNumber
                ' Column 0 holds the dive's own number in the export. It is reported back through
                ' ImportProgress and is not used as the logbook number.
                AsNumber = CInt(ArrImport(0, i))
                '############ DateTime #####################################################################################
                DiveDat = Format.CombineDateTime(ArrImport(1, i).Trim(), ArrImport(2, i).Trim())
                ' Converting to short date text and back drops the time part; the time is kept in
                ' Entrytime.
                NewDive.Divedate = CDate(DiveDat.ToShortDateString)
                NewDive.Entrytime = Format.ToEntrytime(DiveDat)
                '############# Location ####################################################################################
                AssignLocation(NewDive, ArrImport(4, i).Trim())
                NewDive.Place = ArrImport(5, i).Trim()
                If ImportPlaceID Then
                    ' Looks up the first Place row with the same name, passing -1 as the fallback.
                    ' Only IDs above zero are assigned.
                    PlaceID = Format.ToNumericInt(Common.LogDB.SQLScalar(String.Format("SELECT First(ID) AS FirstID FROM Place WHERE Place='{0}'", SQL.ToSQLString(NewDive.Place)), -1))
                    If PlaceID > 0 Then
                        NewDive.PlaceID = CLng(PlaceID)
                    End If
                End If
                ' Val turns empty or non-numeric text into 0, so missing numbers import as zero
                ' instead of failing.
                NewDive.Depth = Val(ArrImport(6, i).Trim())
                NewDive.Divetime = Val(ArrImport(7, i).Trim())
                NewDive.Tanksize = Val(ArrImport(11, i).Trim())
                ' Only the literal 'air' sets O2 to 21, and anything else is kept as gas text. In
                ' the same way, only 'steel' gives Tanktype 2 and every other value gives 1.
                If ArrImport(12, i).Trim() = "air" Then
                    NewDive.O2 = 21
                Else
                    NewDive.Gas = ArrImport(12, i).Trim()
                End If
                NewDive.PresS = Val(ArrImport(13, i).Trim())
                NewDive.PresE = Val(ArrImport(14, i).Trim())
                If ArrImport(15, i).Trim() = "steel" Then
                    NewDive.Tanktype = 2
                Else
                    NewDive.Tanktype = 1
                End If
                NewDive.Buddy = ArrImport(16, i).Trim()

                NewDive.VisHor = ArrImport(17, i).Trim()
                NewDive.Watertemp = Val(ArrImport(18, i).Trim())
                NewDive.Airtemp = Val(ArrImport(19, i).Trim())
                NewDive.UWCurrent = ArrImport(20, i).Trim()

                NewDive.Divesuit = ArrImport(22, i).Trim()
                NewDive.Weight = Val(ArrImport(25, i).Trim())

                ' Bare line feeds in the comment become CR LF pairs.
                NewDive.Comments = ArrImport(31, i).Trim().Replace(vbLf, vbCrLf)

                If m_AddToList Then MyBase.m_DiveList.Add(NewDive)
                If m_AddToTable Then
                    If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then
                        NewNumber = ImportBase.AddDiveToTable(NewDive, MyBase.m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        NewNumber = ImportBase.AddDiveToTable(NewDive, MyBase.m_DiveTable)
                    End If
                End If
                CurCount += 1
                RaiseEvent ImportProgress(AsNumber, NewNumber, CurCount, CountDives)

            End If
        Next

    End Sub
    Private Sub Import2()
        Dim NewNumber, AsNumber, i, j As Integer
        Dim CurCount, CountDives As Integer
        Dim NewDive As Logbook.Dive
        Dim DiveDat As Date
        Dim Path As String
        Dim ArrImportLogabook(,) As String
        Dim ProfileBuilder As New Logbook.ProfileBuilder

        ClearDives()

        CurCount = 0
        If m_ImportAll Then
            CountDives = UBound(ArrImport, 2)
        Else
            CountDives = m_PreviewListSel.Count
        End If

        For i = 1 To ArrImport.GetUpperBound(1)
            If m_PreviewListSel.Contains(i - 1) Or m_ImportAll Then

                NewDive = New Logbook.Dive
                NewNumber = GetLastDiveNumber() + 1
                NewDive.Number = NewNumber
                AsNumber = CInt(ArrImport(0, i))
                '############ DateTime #####################################################################################
                DiveDat = Format.CombineDateTime(ArrImport(1, i).Trim(), ArrImport(2, i).Trim())
                NewDive.Divedate = CDate(DiveDat.ToShortDateString())
                NewDive.Entrytime = Format.ToEntrytime(DiveDat)
                '############# Location ####################################################################################
                AssignLocation(NewDive, ArrImport(3, i).Trim())
                NewDive.Place = ArrImport(4, i).Trim()
                '############## Data #######################################################################################
                NewDive.Depth = Val(ArrImport(5, i).Trim())
                NewDive.Divetime = Val(ArrImport(6, i).Trim())
                NewDive.Buddy = ArrImport(7, i).Trim()
                NewDive.Comments = ArrImport(8, i).Trim.Replace(vbLf, vbCrLf)

                'Check for Profile
                Path = Tools.File.PathOnly(m_ImportFile) & "\dive" & AsNumber.ToString("D5") & ".csv"
                ' The profile file sits next to the export and is named from the dive number
                ' padded to five digits, e.g. dive 42 gives dive00042.csv.
                If File.Exists(Path) Then
                    ArrImportLogabook = New CSV(Path).CSVQuickParse(",")
                    ' The file needs more than one data row after the header. Each row's column 1
                    ' becomes one sample at a fixed interval of 10, and the file's other columns
                    ' are ignored.
                    If ArrImportLogabook.GetUpperBound(1) > 1 Then
                        ProfileBuilder.Clear()
                        ProfileBuilder.Interval = 10
                        For j = 1 To ArrImportLogabook.GetUpperBound(1)
                            ProfileBuilder.Append1(CSng(Format.ToComma(ArrImportLogabook(1, j))))
                        Next
                        NewDive.ProfileInt = ProfileBuilder.Interval
                        NewDive.Profile = ProfileBuilder.Profile(1)
                    End If
                End If

                If m_AddToList Then MyBase.m_DiveList.Add(NewDive)
                If m_AddToTable Then
                    If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then
                        NewNumber = ImportBase.AddDiveToTable(NewDive, MyBase.m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        NewNumber = ImportBase.AddDiveToTable(NewDive, MyBase.m_DiveTable)
                    End If
                End If
                CurCount += 1
                RaiseEvent ImportProgress(AsNumber, NewNumber, CurCount, CountDives)

            End If
        Next

    End Sub


    Private Function ImportLocations() As Boolean
        Dim LogDiveSitePath, Lat, Lon, Elev As String
        Dim DiveSiteList(,) As String
        Dim i As Integer
        Dim AddLocation As String
        Dim NewID As Integer
        Dim params() As Object

        ' IDs start at the next free Place ID and are counted up locally for each inserted row.
        NewID = CInt(Common.LogDB.GetNextID("Place"))
        LogDiveSitePath = Tools.File.PathOnly(m_ImportFile) & "\divesites.csv"
        If File.Exists(LogDiveSitePath) Then
            Dim MyCSV As New CSV(LogDiveSitePath)

            DiveSiteList = MyCSV.CSVQuickParse(";", vbCrLf)
            For i = 1 To DiveSiteList.GetUpperBound(1)
                ' Two single quotes in a coordinate are turned into a double quote before
                ' formatting.
                Lat = Geo.FormatWG84(DiveSiteList(3, i).Replace("''", """"), Geo.eCoordinateType.Latitude)
                Lon = Geo.FormatWG84(DiveSiteList(4, i).Replace("''", """"), Geo.eCoordinateType.Longitude)
                ' Max depth goes into the statement unquoted, as the text that ToNULLStringOrValue
                ' gives for the value Val read from column 6.
                Elev = Format.ToNULLStringOrValue(Val(DiveSiteList(6, i).Trim()), True)
                ' Columns 2 and 10 give the name and the comments. Each site gets a new GUID and
                ' the current UTC time as its Updated stamp.
                params = New Object() {NewID, SQL.ToSQLString(DiveSiteList(2, i).Trim()), Elev, SQL.ToSQLString(Lat), SQL.ToSQLString(Lon), SQL.ToSQLString(DiveSiteList(10, i).Trim()), Guid.NewGuid, Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")}
                AddLocation = String.Format("INSERT INTO Place (ID, Place, MaxDepth, Lat, Lon, Comments, UUID, Updated) VALUES ({0}, '{1}', {2}, '{3}', '{4}', '{5}', '{6}', '{7}')", params)
                Common.LogDB.SQLQuery(AddLocation)
                NewID += 1
            Next
            ' Returns True as soon as the file exists, even with no data rows, which turns on the
            ' place lookup in Import1.
            Return True
        End If

        Return False
    End Function


End Class
End Namespace
