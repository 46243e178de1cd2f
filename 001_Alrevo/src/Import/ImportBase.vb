Imports System.ComponentModel
Imports Alrevo.Common
Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Import

    ''' <summary>
    ''' Holds the import file, the options, the preview and the read dives for each importer, and
    ''' the shared helpers that write an imported dive into the logbook table. Importers override
    ''' CreatePreview and Import and raise their own progress and error events.
    ''' </summary>
    Public MustInherit Class ImportBase
        Implements IImport

        ''' <summary>
        ''' A logbook inside an import source that holds more than one, as offered by
        ''' CreatePreview(LogbookID).
        ''' </summary>
        Public Class ImportLogbook
            Public Property Name As String
            Public Property ID As Integer

            Public Sub New(ByVal pName As String, ByVal pID As Integer)
                Name = pName
                ID = pID
            End Sub

            Public Overrides Function ToString() As String
                Return Name
            End Function
        End Class

        ''' <summary>
        ''' Where a location text of the source goes when it is not split.
        ''' </summary>
        Public Enum eLocationAssignment
            LocationToCountry
            LocationToCity
            LocationToPlace
        End Enum

        ''' <summary>
        ''' The ID the next new Logbook row gets. The caller sets it from LogDB.GetNextID before an
        ''' import starts; AddDiveToTable counts it up.
        ''' </summary>
        Public Shared Property NextID As Long

        Protected m_ImportFile As String = ""
        Protected m_ImportFiles As String() = New String() {}
        Protected m_DBPassword As String = ""
        Protected m_ImportAll As Boolean
        Protected m_AddToList As Boolean = True
        Protected m_AddToTable As Boolean = True
        Protected m_UpdateDives As Boolean
        Protected m_UpdateIDs As New List(Of Integer)
        Protected m_DiveTable As DataTable
        Protected m_LastDiveNumber As Integer
        Protected m_PreviewList As New ArrayList
        Protected m_PreviewListSel As New ArrayList
        Protected m_PreviewDateList As New List(Of Date)
        Protected m_LogbookList As New List(Of ImportLogbook)
        Protected m_DiveList As New List(Of Dive)
        Protected m_DefaultPath As String = ""
        Protected m_ImperialUnits As Boolean
        Protected m_KeepDiveNumbers As Boolean
        Protected m_SplitLocation As Boolean
        Protected m_SplitSeperator As String = ","
        Protected m_LocationAssignment As eLocationAssignment = eLocationAssignment.LocationToCity

        Public MustOverride Sub CreatePreview() Implements IImport.CreatePreview
        Public MustOverride Sub Import() Implements IImport.Import

        ''' <summary>
        ''' Runs each time ImportFile is set, so an importer can open the file before the preview.
        ''' </summary>
        Protected Overridable Sub FileOpened()
        End Sub

#Region "Properties"

        <Browsable(False)>
        Public Property ImportFile As String Implements IImport.ImportFile
            Get
                Return m_ImportFile
            End Get
            Set(ByVal value As String)
                m_ImportFile = value
                m_ImportFiles = New String() {value}
                FileOpened()
            End Set
        End Property

        <Browsable(False)>
        Public Property ImportFiles As String() Implements IImport.ImportFiles
            Get
                Return m_ImportFiles
            End Get
            Set(ByVal value As String())
                m_ImportFiles = value
                If value IsNot Nothing AndAlso value.Length > 0 Then m_ImportFile = value(0)
            End Set
        End Property

        Public Property DBPassword As String Implements IImport.DBPassword
            Get
                Return m_DBPassword
            End Get
            Set(ByVal value As String)
                m_DBPassword = value
            End Set
        End Property

        Public Property ImportAll As Boolean Implements IImport.ImportAll
            Get
                Return m_ImportAll
            End Get
            Set(ByVal value As Boolean)
                m_ImportAll = value
            End Set
        End Property

        Public Property AddToList As Boolean Implements IImport.AddToList
            Get
                Return m_AddToList
            End Get
            Set(ByVal value As Boolean)
                m_AddToList = value
            End Set
        End Property

        Public Property AddToTable As Boolean Implements IImport.AddToTable
            Get
                Return m_AddToTable
            End Get
            Set(ByVal value As Boolean)
                m_AddToTable = value
            End Set
        End Property

        Public Property UpdateDives As Boolean Implements IImport.UpdateDives
            Get
                Return m_UpdateDives
            End Get
            Set(ByVal value As Boolean)
                m_UpdateDives = value
            End Set
        End Property

        Public Property UpdateIDs As List(Of Integer) Implements IImport.UpdateIDs
            Get
                Return m_UpdateIDs
            End Get
            Set(ByVal value As List(Of Integer))
                m_UpdateIDs = value
            End Set
        End Property

        Public Property DiveTable As DataTable Implements IImport.DiveTable
            Get
                Return m_DiveTable
            End Get
            Set(ByVal value As DataTable)
                m_DiveTable = value
            End Set
        End Property

        Public Property LastDiveNumber As Integer Implements IImport.LastDiveNumber
            Get
                Return m_LastDiveNumber
            End Get
            Set(ByVal value As Integer)
                m_LastDiveNumber = value
            End Set
        End Property

        Public Property PreviewListSel As ArrayList Implements IImport.PreviewListSel
            Get
                Return m_PreviewListSel
            End Get
            Set(ByVal value As ArrayList)
                m_PreviewListSel = value
            End Set
        End Property

        Public Property KeepDiveNumbers As Boolean Implements IImport.KeepDiveNumbers
            Get
                Return m_KeepDiveNumbers
            End Get
            Set(ByVal value As Boolean)
                m_KeepDiveNumbers = value
            End Set
        End Property

        Public Property SplitLocation As Boolean Implements IImport.SplitLocation
            Get
                Return m_SplitLocation
            End Get
            Set(ByVal value As Boolean)
                m_SplitLocation = value
            End Set
        End Property

        Public Property SplitSeperator As String Implements IImport.SplitSeperator
            Get
                Return m_SplitSeperator
            End Get
            Set(ByVal value As String)
                m_SplitSeperator = value
            End Set
        End Property

        Public Property LocationAssignment As eLocationAssignment
            Get
                Return m_LocationAssignment
            End Get
            Set(ByVal value As eLocationAssignment)
                m_LocationAssignment = value
            End Set
        End Property

        Public Property ImperialUnits As Boolean
            Get
                Return m_ImperialUnits
            End Get
            Set(ByVal value As Boolean)
                m_ImperialUnits = value
            End Set
        End Property

        Public ReadOnly Property PreviewList As ArrayList Implements IImport.PreviewList
            Get
                Return m_PreviewList
            End Get
        End Property

        Public ReadOnly Property PreviewDateList As List(Of Date) Implements IImport.PreviewDateList
            Get
                Return m_PreviewDateList
            End Get
        End Property

        Public ReadOnly Property LogbookList As List(Of ImportLogbook) Implements IImport.LogbookList
            Get
                Return m_LogbookList
            End Get
        End Property

        Public ReadOnly Property DiveList As List(Of Dive) Implements IImport.DiveList
            Get
                Return m_DiveList
            End Get
        End Property

        Public ReadOnly Property CountPreview As Integer Implements IImport.CountPreview
            Get
                Return m_PreviewList.Count
            End Get
        End Property

        Public ReadOnly Property CountDivelist As Integer Implements IImport.CountDivelist
            Get
                Return m_DiveList.Count
            End Get
        End Property

        Public ReadOnly Property DefaultPath As String Implements IImport.DefaultPath
            Get
                Return m_DefaultPath
            End Get
        End Property

#End Region

#Region "Methods"

        Public Sub ClearPreview() Implements IImport.ClearPreview
            m_PreviewList.Clear()
            m_PreviewDateList.Clear()
        End Sub

        ''' <summary>
        ''' ClearPreview that also empties the list of logbooks in the source when ClearLogbooks.
        ''' </summary>
        Public Sub ClearPreview(ByVal ClearLogbooks As Boolean)
            ClearPreview()
            If ClearLogbooks Then m_LogbookList.Clear()
        End Sub

        Public Sub ClearDives() Implements IImport.ClearDives
            m_DiveList.Clear()
        End Sub

        Public Sub ClearAll() Implements IImport.ClearAll
            ClearPreview()
            ClearDives()
            m_LogbookList.Clear()
        End Sub

        ''' <summary>
        ''' The highest dive number of the target table, or the count of the read dives when the
        ''' importer writes to no table.
        ''' </summary>
        Public Function GetLastDiveNumber() As Integer
            If m_DiveTable Is Nothing Then Return m_DiveList.Count
            Return GetLastDiveNumber(m_DiveTable)
        End Function

        Public Shared Function GetLastDiveNumber(ByVal Table As DataTable) As Integer
            Dim Last As Integer = 0
            For Each Row As DataRow In Table.Rows
                If Row.RowState <> DataRowState.Deleted Then Last = Math.Max(Last, Format.ToNumericInt(Row("Number")))
            Next
            Return Last
        End Function

        ''' <summary>
        ''' Splits Text at Seperator into trimmed parts when SplitLocation is set; else the whole
        ''' text is the one part.
        ''' </summary>
        Protected Function SplitString(ByVal Text As String, ByVal Seperator As String) As String()
            Text = Format.ToNormalString(Text)
            If Not m_SplitLocation OrElse String.IsNullOrEmpty(Seperator) Then Return New String() {Text.Trim}
            Return Text.Split(New String() {Seperator}, StringSplitOptions.None).Select(Function(s) s.Trim).ToArray
        End Function

        ''' <summary>
        ''' Puts a location text of the source into the dive. Split, its parts go to place, city and
        ''' country from the first on; else the whole text goes where LocationAssignment says.
        ''' </summary>
        Public Sub AssignLocation(ByVal Dive As Dive, ByVal Location As String)
            Dim Parts() As String = SplitString(Location, m_SplitSeperator)
            If Parts.Length > 1 Then
                Dive.Place = Parts(0)
                Dive.City = Parts(1)
                If Parts.Length > 2 Then Dive.Country = Parts(2)
                Return
            End If
            Select Case m_LocationAssignment
                Case eLocationAssignment.LocationToCountry
                    Dive.Country = Parts(0)
                Case eLocationAssignment.LocationToCity
                    Dive.City = Parts(0)
                Case Else
                    Dive.Place = Parts(0)
            End Select
        End Sub

        ''' <summary>
        ''' The ID of the dive's tank that holds the gas O2/He (percent): 0 for the dive's own gas,
        ''' which the first gas becomes, else a tank of TankList, which is added when none holds it.
        ''' Diluent marks an added tank as a rebreather's.
        ''' </summary>
        Public Function GetTankID(ByVal Dive As Dive, ByVal O2 As Single, ByVal He As Single, Optional ByVal Diluent As Boolean = False) As Integer
            If Dive.O2 Is Nothing OrElse (Dive.O2 = O2 AndAlso Format.ToNumericSng(Dive.He) = He) Then
                Dive.O2 = O2
                Dive.He = He
                Return 0
            End If
            For Each Tank As Tank In Dive.TankList
                If Tank.O2 = O2 AndAlso Tank.He = He Then Return Tank.ID
            Next
            Dim NewTank As New Tank(Dive.TankList.Count + 1, "", O2, He) With {.Rebreather = Diluent}
            Dive.TankList.Add(NewTank)
            Return NewTank.ID
        End Function

        ''' <summary>
        ''' The number in the name of File, as "dive_12.txt" gives 12; 0 when it holds none.
        ''' </summary>
        Protected Shared Function GetNumFromFilename(ByVal File As String) As Integer
            Dim Digits As String = New String(IO.Path.GetFileNameWithoutExtension(File).Where(Function(c) Char.IsDigit(c)).ToArray)
            Return Format.ToNumericInt(Digits)
        End Function

        ''' <summary>
        ''' Links the dive to the logbook's shop named ShopName, which is added when it is not there.
        ''' </summary>
        Public Sub AddShop(ByVal Dive As Dive, ByVal ShopName As String)
            If String.IsNullOrEmpty(ShopName) Then Return
            Dim Found As Object = LogDB.SQLScalar("SELECT ID FROM Shop WHERE ShopName=?", -1, ShopName)
            If Found IsNot Nothing AndAlso Not IsDBNull(Found) AndAlso CLng(Found) >= 0 Then
                Dive.ShopID = CInt(Found)
                Return
            End If
            Dive.ShopID = CInt(LogDB.GetNextID("Shop"))
            LogDB.SQLQuery("INSERT INTO Shop (ID, ShopName, UUID, Updated) VALUES (?, ?, ?, ?)",
                           Dive.ShopID, ShopName, Guid.NewGuid.ToString, Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
        End Sub

        ''' <summary>
        ''' Writes the dive into Table: as a new row with the next ID and the dive's number, or into
        ''' the row with the ID UpdateID. On an update, Overwrite False fills only the empty fields.
        ''' The dive's further tanks and its bookmarks go to the logbook's Tank and Bookmarks tables;
        ''' an overwritten dive's tanks and bookmarks are replaced by those it brings.
        ''' Returns the number the dive has in the table.
        ''' </summary>
        Public Shared Function AddDiveToTable(ByVal Dive As Dive, ByVal Table As DataTable, Optional ByVal UpdateID As Integer = -1, Optional ByVal Overwrite As Boolean = True) As Integer
            Dim Row As DataRow = Nothing
            Dim IsNew As Boolean = True
            If UpdateID >= 0 Then
                Dim Found() As DataRow = Table.Select("ID=" & UpdateID)
                If Found.Length > 0 Then
                    Row = Found(0)
                    IsNew = False
                End If
            End If
            If IsNew Then
                Row = Table.NewRow
                Dive.ID = NextID
                NextID += 1
                If Dive.UUID Is Nothing Then Dive.UUID = Guid.NewGuid
            End If
            If Dive.Updated Is Nothing Then Dive.Updated = Date.UtcNow

            For Each Column As DataColumn In Table.Columns
                Dim Prop = GetType(Dive).GetProperty(Column.ColumnName)
                If Prop Is Nothing OrElse Not Prop.CanRead Then Continue For
                If Not IsNew AndAlso (Column.ColumnName = "ID" OrElse Column.ColumnName = "Number" OrElse Column.ColumnName = "UUID") Then Continue For
                Dim Value As Object = Prop.GetValue(Dive, Nothing)
                If Value Is Nothing OrElse Column.ReadOnly Then Continue For
                If Not IsNew AndAlso Not Overwrite AndAlso Not IsDBNull(Row(Column)) Then Continue For
                If Column.DataType Is GetType(String) Then Value = Value.ToString
                Row(Column) = Value
            Next
            If IsNew Then Table.Rows.Add(Row)

            Dim LogID As Integer = CInt(Row("ID"))
            If Not IsNew AndAlso Overwrite AndAlso Dive.TankList.Count > 0 Then LogDB.SQLQuery("DELETE FROM Tank WHERE LogID=?", LogID)
            If Not IsNew AndAlso Overwrite AndAlso Dive.BookmarkList.Count > 0 Then LogDB.SQLQuery("DELETE FROM Bookmarks WHERE LogID=?", LogID)
            For Each Tank As Tank In Dive.TankList
                AddTankToTable(LogID, Tank)
            Next
            For Each Mark As Bookmark In Dive.BookmarkList
                LogDB.SQLQuery("INSERT INTO Bookmarks (ID, LogID, Divetime, Bookmark, UUID, Updated) VALUES (?, ?, ?, ?, ?, ?)",
                               LogDB.GetNextID("Bookmarks"), LogID, Mark.Divetime, Mark.BookmarkText, Guid.NewGuid.ToString, Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
            Next
            Return Format.ToNumericInt(Row("Number"))
        End Function

        ''' <summary>
        ''' Adds a further tank of the dive LogID to the logbook's Tank table, after its others.
        ''' </summary>
        Public Shared Sub AddTankToTable(ByVal LogID As Integer, ByVal Tank As Tank)
            LogDB.SQLQuery("INSERT INTO Tank (ID, LogID, TankID, SortOrd, O2, He, Tanksize, Tanktype, DblTank, SupplyType, PresS, PresE, PresW, MinPPO2, MaxPPO2, UUID, Updated) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                           LogDB.GetNextID("Tank"), LogID, Tank.GetNextID(LogID), Tank.GetNextSortOrd(LogID), Tank.O2, Tank.He, Tank.Tanksize, Tank.Tanktype, Tank.DblTank,
                           If(Tank.Rebreather, CInt(eSupplyType.CCR), CInt(eSupplyType.OC)), Tank.PresS, Tank.PresE, Tank.PresW, Tank.MinPPO2, Tank.MaxPPO2,
                           Guid.NewGuid.ToString, Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
        End Sub

        ''' <summary>
        ''' Gives the dive's place the position Lat/Lon (degrees). With SaveToLogbook the place is
        ''' also written to the logbook's Place table (the place of that name and position, or a new
        ''' one) and linked.
        ''' </summary>
        Public Shared Sub ParseLatLon(ByVal Dive As Dive, ByVal Lat As Double, ByVal Lon As Double, ByVal SaveToLogbook As Boolean)
            Dive.LinkedPlace = New Place(Format.ToNormalString(Dive.Place))
            Dive.LinkedPlace.Lat = Geo.DoubleToWG84(Lat, Geo.eCoordinateType.Latitude)
            Dive.LinkedPlace.Lon = Geo.DoubleToWG84(Lon, Geo.eCoordinateType.Longitude)
            If SaveToLogbook Then Dive.PlaceID = SavePlace(Dive.LinkedPlace)
        End Sub

        ''' <summary>
        ''' The same for a Logbook row whose position comes as text in degrees; "0" or an empty
        ''' text is no position.
        ''' </summary>
        Public Shared Sub ParseLatLon(ByVal Row As DataRow, ByVal Lat As String, ByVal Lon As String)
            Dim dLat As Double = Format.ToComma(Lat)
            Dim dLon As Double = Format.ToComma(Lon)
            If dLat = 0 AndAlso dLon = 0 Then Return
            Dim NewPlace As New Place(Format.ToNormalString(Row("Place")))
            NewPlace.Lat = Geo.DoubleToWG84(dLat, Geo.eCoordinateType.Latitude)
            NewPlace.Lon = Geo.DoubleToWG84(dLon, Geo.eCoordinateType.Longitude)
            Row("PlaceID") = SavePlace(NewPlace)
        End Sub

        Private Shared Function SavePlace(ByVal NewPlace As Place) As Long
            Dim Found As Object = LogDB.SQLScalar("SELECT ID FROM Place WHERE Place=? AND Lat=? AND Lon=?", -1, NewPlace.LocationName, NewPlace.Lat, NewPlace.Lon)
            If Found IsNot Nothing AndAlso Not IsDBNull(Found) AndAlso CLng(Found) >= 0 Then Return CLng(Found)
            Dim NewID As Long = LogDB.GetNextID("Place")
            LogDB.SQLQuery("INSERT INTO Place (ID, Place, Lat, Lon, UUID, Updated) VALUES (?, ?, ?, ?, ?, ?)",
                           NewID, NewPlace.LocationName, NewPlace.Lat, NewPlace.Lon, Guid.NewGuid.ToString, Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
            Return NewID
        End Function

        ''' <summary>
        ''' True when the logbook holds no dive on DiveDate.
        ''' </summary>
        Public Shared Function DiveIsNew(ByVal DiveDate As Date) As Boolean
            Return Format.ToNumericInt(LogDB.SQLScalar("SELECT Count(ID) FROM Logbook WHERE Divedate=?", -1, DiveDate.Date)) = 0
        End Function

#End Region

    End Class

    ''' <summary>
    ''' An importer of a format that the import menu offers and whose layout is not known to this
    ''' build (see the README): it reads no dives; CreatePreview reports that through ImportError and
    ''' leaves the preview empty.
    ''' </summary>
    Public MustInherit Class UnknownFormatImport
        Inherits ImportBase

        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
        Public Event ImportError(ErrorMessage As String)

        Private ReadOnly m_FormatName As String

        Protected Sub New(FormatName As String)
            m_FormatName = FormatName
        End Sub

        Public Overrides Sub CreatePreview()
            ClearPreview()
            RaiseEvent ImportError("This build cannot read the " & m_FormatName & ".")
        End Sub

        Public Overrides Sub Import()
            ClearDives()
        End Sub
    End Class

End Namespace
