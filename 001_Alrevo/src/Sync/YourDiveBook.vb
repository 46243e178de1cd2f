' Synchronises dives between the local logbook database and the YourDiveBook web API by POSTing
' form values (credentials plus one command-specific field) and reading the XML replies. The
' public methods set the shared Command string and start BWorker, whose DoWork branches on
' Command; a separate ProfileWorker fetches the diver's profile link and picture. Outgoing dives
' are built by GetDiveXML from a Logbook row in the user's chosen units, while incoming dives are
' parsed by ParseDive back into metric values and saved. Progress, completion and errors reach the
' caller through events raised by the WebAPI base class, and only one BWorker job can run at a
' time because Command is shared.
Imports System.Text
Imports System.Net
Imports System.Xml
Imports System.IO
Imports System.ComponentModel
Imports System.Collections.Specialized

Imports Alrevo.Converter
Imports Alrevo.Logbook

Namespace Alrevo.Sync
  Public Class YourDiveBook
    Inherits WebAPI

    ''' <summary>
    ''' Chooses the branch BWorker_DoWork runs and the completion event BWorker_RunWorkerCompleted
    ''' raises; it is written before RunWorkerAsync and read again after the job ends, so it must
    ''' not change while the worker is busy.
    ''' </summary>
    Private Command As String
    ''' <summary>
    ''' Runs every list, download and upload job, so these jobs never overlap each other.
    ''' </summary>
    Private WithEvents BWorker As New BackgroundWorker
    ''' <summary>
    ''' Kept separate from BWorker so a profile fetch can run while a dive transfer is in progress.
    ''' </summary>
    Private WithEvents ProfileWorker As New BackgroundWorker
    ''' <summary>
    ''' Holds each remote dive's UUID with the server's updatedAt time. ParseDiveList rebuilds it on
    ''' each list download, and a duplicate UUID in the reply makes Dictionary.Add throw inside the
    ''' worker.
    ''' </summary>
    Private m_IndexList As New Dictionary(Of Guid, Date)
    Public Property IndexList() As Dictionary(Of Guid, Date)
      Get
        Return m_IndexList
      End Get
      Set(ByVal value As Dictionary(Of Guid, Date))
        m_IndexList = value
      End Set
    End Property

#Region "Constructor"
    Public Sub New()
      m_APIUrl = "https://yourdivebook.com/api/"
      m_APIKey = "YOUR_API_KEY"
      m_Website = "http://www.yourdivebook.com"
      m_RegisterUrl = "http://www.yourdivebook.com/diver/create"
      m_ProfileUrl = "http://www.yourdivebook.com"
      m_WebsiteName = "YourDiveBook"

      ' ReportProgress throws InvalidOperationException unless this is True, and every DoWork
      ' branch reports progress.
      BWorker.WorkerReportsProgress = True
      BWorker.WorkerSupportsCancellation = True
    End Sub

#End Region

    ' ------------------- API ---------------------
    Public Sub UserProfile()
      ' A request made while a fetch is already running is dropped, not queued; the result arrives
      ' through EventProfileComplete.
      If ProfileWorker.IsBusy = False Then ProfileWorker.RunWorkerAsync()
    End Sub
    Public Sub DownloadDiveList()
      ' Returns silently while a job runs, so the request is lost rather than queued, and the
      ' Command in use is not overwritten.
      If BWorker.IsBusy Then Exit Sub
      Command = "DownloadList"
      WebClientSettings()
      If BWorker.IsBusy <> True Then BWorker.RunWorkerAsync()
    End Sub
    ''' <summary>
    ''' The UUID travels as the worker argument and is sent as the "uuid" form field of getDive.
    ''' </summary>
    Public Sub DownloadDive(ByVal UUID As String)
      If BWorker.IsBusy Then Exit Sub
      Command = "DownloadDive"
      WebClientSettings()
      If BWorker.IsBusy <> True Then BWorker.RunWorkerAsync(UUID)
    End Sub
    Public Sub DownloadDives(ByVal UUIDs As List(Of String))
      ' An empty list returns before any state is touched; m_DiveList is cleared only when a job
      ' really starts.
      If UUIDs.Count = 0 Then Exit Sub
      If BWorker.IsBusy Then Exit Sub

      m_DiveList.Clear()
      Command = "DownloadDives"
      WebClientSettings()
      If BWorker.IsBusy <> True Then BWorker.RunWorkerAsync(UUIDs)
    End Sub
    ''' <summary>
    ''' ID is the local Logbook row ID; GetDiveXML reads that row later, on the worker thread.
    ''' </summary>
    Public Sub UploadDive(ByVal ID As Integer)
      If BWorker.IsBusy Then Exit Sub
      Command = "UploadDive"
      WebClientSettings()
      If BWorker.IsBusy <> True Then BWorker.RunWorkerAsync(ID)
    End Sub
    Public Sub UploadDives(ByVal IDs As List(Of Integer))
      ' As with DownloadDives, an empty list does nothing and raises no event.
      If IDs.Count = 0 Then Exit Sub
      If BWorker.IsBusy Then Exit Sub

      Command = "UploadDives"
      WebClientSettings()
      If BWorker.IsBusy <> True Then BWorker.RunWorkerAsync(IDs)
    End Sub
    ' ------------------- Internal -------------------
    Private Function GetCredentials() As NameValueCollection
      ' A fresh collection per call, so the uuid or dive field one job adds never leaks into the
      ' next job.
      GetCredentials = New NameValueCollection

      GetCredentials.Add("username", m_Username)
      GetCredentials.Add("password", m_Password)
      GetCredentials.Add("apiKey", m_APIKey)
    End Function
    ''' <summary>
    ''' Builds the upload document for one Logbook row and returns it as a string, or "" when the
    ''' row is not found exactly once. The database holds metric values, and each one is converted
    ''' only when its unit flag is set, with a units tag telling the server which scale was used.
    ''' Conditions stored as localized text are mapped to the API's fixed keywords and omitted when
    ''' unmatched.
    ''' </summary>
    Private Function GetDiveXML(ByVal ID As Integer) As String
      Dim xmlDoc As New XmlDocument
      Dim xmlRoot As XmlElement
      Dim R As DataRow
      Dim Starttime As Date
      Dim strTemp As String

      ' The LEFT JOIN keeps dives that have no place; their Lat and Lon come back null and are
      ' written as empty elements below.
      LogDB.LoadData("SELECT Place.Lat, Place.Lon, Logbook.* FROM Logbook LEFT JOIN Place ON Logbook.PlaceID = Place.ID WHERE Logbook.ID = " & ID.ToString, "Logbook")
      ' Both zero rows and several rows give "", and the upload branches still send that empty
      ' string as the dive field.
      If LogDB.DBTable.Rows.Count <> 1 Then Return ""

      R = LogDB.DBTable.Rows(0)
      ' Joins the separate date and time columns into one DateTime that feeds startTime, endTime
      ' and date.
      Starttime = Format.CombineDateTime(R.Item("Divedate"), R.Item("Entrytime"))
      xmlRoot = xmlDoc.CreateElement("dive")
      xmlRoot.SetAttribute("id", R.Item("ID").ToString)
      xmlDoc.AppendChild(xmlRoot)
      ' Inserting the declaration before the root puts it at the start of the OuterXml that is
      ' returned.
      Dim xmlDec As XmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
      xmlDoc.InsertBefore(xmlDec, xmlRoot)

      'Distance
      If UnitFeet = True Then
        ' These unit labels must match exactly what ParseDive compares against ("in/ft/yd", "F",
        ' "psi", "lbs"), or imported values will not be converted back.
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "distanceUnits", "in/ft/yd"))
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "maxDepth", XML.NumberToXMLString(Calculations.Units.ToFeet(Format.ToNumericDbl(R.Item("Depth"))), 0)))
      Else
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "distanceUnits", "mm/cm/m"))
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "maxDepth", XML.NumberToXMLString(Format.ToNumericDbl(R.Item("Depth")), 0)))
      End If

      'Temperature
      If UnitFahrenh = True Then
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "temperatureUnits", "F"))
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "airTemp", XML.NumberToXMLString(Calculations.Units.ToFahrenheit(Format.ToNumericDbl(R.Item("Airtemp"))), 0)))
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "waterTemp", XML.NumberToXMLString(Calculations.Units.ToFahrenheit(Format.ToNumericDbl(R.Item("Watertemp"))), 0)))
      Else
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "temperatureUnits", "C"))
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "airTemp", XML.NumberToXMLString(Format.ToNumericDbl(R.Item("Airtemp")), 0)))
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "waterTemp", XML.NumberToXMLString(Format.ToNumericDbl(R.Item("Watertemp")), 0)))
      End If

      'Pressure
      If UnitPsi = True Then
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "pressureUnits", "psi"))
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "airAtStart", XML.NumberToXMLString(Calculations.Units.ToPSI(Format.ToNumericDbl(R.Item("PresS"))), 0)))
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "airAtStop", XML.NumberToXMLString(Calculations.Units.ToPSI(Format.ToNumericDbl(R.Item("PresE"))), 0)))
      Else
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "pressureUnits", "bar"))
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "airAtStart", XML.NumberToXMLString(Format.ToNumericDbl(R.Item("PresS")), 0)))
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "airAtStop", XML.NumberToXMLString(Format.ToNumericDbl(R.Item("PresE")), 0)))
      End If

      'Weight
      If UnitLbs = True Then
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "weightUnits", "lbs"))
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "weight", XML.NumberToXMLString(Calculations.Units.ToLbs(Format.ToNumericDbl(R.Item("Weight"))), 0)))
      Else
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "weightUnits", "kg"))
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "weight", XML.NumberToXMLString(Format.ToNumericDbl(R.Item("Weight")), 0)))
      End If

      'Time
      xmlRoot.AppendChild(XML.AddTag(xmlDoc, "timeUnits", "24"))
      xmlRoot.AppendChild(XML.AddTag(xmlDoc, "startTime", Starttime.ToString("yyyy-MM-dd HH:mm:ss")))
      ' End time is start plus Divetime minutes: entry 10:15 with Divetime 45 gives 11:00, and 90
      ' minutes from 23:00 rolls over to 00:30 on the next day.
      xmlRoot.AppendChild(XML.AddTag(xmlDoc, "endTime", Starttime.AddMinutes(Format.ToNumericDbl(R.Item("Divetime"))).ToString("yyyy-MM-dd HH:mm:ss")))

      'Comments
      xmlRoot.AppendChild(XML.AddTag(xmlDoc, "description", Converter.RTF.ToText(Format.ToNormalString(R.Item("Comments")))))
      ' The stored comments are RTF and are reduced to plain text for the description element
      ' above; on import the description is stored as it arrives.
      xmlRoot.AppendChild(XML.AddTag(xmlDoc, "uuid", Format.ToNormalString(R.Item("UUID"))))
      xmlRoot.AppendChild(XML.AddTag(xmlDoc, "date", Starttime.ToString("yyyy-MM-dd HH:mm:ss")))
      xmlRoot.AppendChild(XML.AddTag(xmlDoc, "buddy", Format.ToNormalString(R.Item("Buddy"))))
      Dim Duration As Double = Format.ToNumericDbl(R.Item("Divetime"))
      xmlRoot.AppendChild(XML.AddTag(xmlDoc, "duration", XML.NumberToXMLString(Duration, 0)))
      ' Rating is always sent as "0".
      xmlRoot.AppendChild(XML.AddTag(xmlDoc, "rating", "0"))
      xmlRoot.AppendChild(XML.AddTag(xmlDoc, "profile", Format.ToNormalString(R.Item("Profile"))))
      xmlRoot.AppendChild(XML.AddTag(xmlDoc, "profile2", Format.ToNormalString(R.Item("Profile2"))))

      'Dive Site
      Dim xmlSite As XmlElement = xmlDoc.CreateElement("diveSite")
      ' The site's id attribute is left empty, so the site is described only by spot, area,
      ' country and coordinates.
      xmlSite.SetAttribute("id", "")
      xmlRoot.AppendChild(xmlSite)
      xmlSite.AppendChild(XML.AddTag(xmlDoc, "divespot", Format.ToNormalString(R.Item("Place"))))
      xmlSite.AppendChild(XML.AddTag(xmlDoc, "area", Format.ToNormalString(R.Item("City"))))
      xmlSite.AppendChild(XML.AddTag(xmlDoc, "country", Format.ToNormalString(R.Item("Country"))))
      ' An empty Lat, whether blank or null from the join, gives an empty latitude element instead
      ' of a conversion; otherwise Geo.WG84ToDouble turns the stored coordinate string into a
      ' number.
      If Format.ToNormalString(R.Item("Lat")) = "" Then
        xmlSite.AppendChild(XML.AddTag(xmlDoc, "latitude", ""))
      Else
        xmlSite.AppendChild(XML.AddTag(xmlDoc, "latitude", XML.NumberToXMLString(Geo.WG84ToDouble(Format.ToNormalString(R.Item("Lat"))))))
      End If
      If Format.ToNormalString(R.Item("Lon")) = "" Then
        xmlSite.AppendChild(XML.AddTag(xmlDoc, "longitude", ""))
      Else
        xmlSite.AppendChild(XML.AddTag(xmlDoc, "longitude", XML.NumberToXMLString(Geo.WG84ToDouble(Format.ToNormalString(R.Item("Lon"))))))
      End If

      ' Uses the row's Updated time when it is set, and otherwise the current local time.
      If Format.IsNull(R.Item("Updated")) = False Then
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "updatedAt", CDate(R.Item("Updated")).ToString("yyyy-MM-dd HH:mm:ss")))
      Else
        xmlRoot.AppendChild(XML.AddTag(xmlDoc, "updatedAt", Now.ToString("yyyy-MM-dd HH:mm:ss")))
      End If

      ' The computer element is written only when the Computer column is non-empty; no element is
      ' sent as false.
      If Format.ToNormalString(R.Item("Computer")) <> "" Then xmlRoot.AppendChild(XML.AddTag(xmlDoc, "computer", "true"))
      ' Entry and Water values other than the two listed produce no element at all.
      Select Case Format.ToNumericInt(R.Item("Entry"))
        Case eEntryType.Boat
          xmlRoot.AppendChild(XML.AddTag(xmlDoc, "access", "boat"))
        Case eEntryType.Shore
          xmlRoot.AppendChild(XML.AddTag(xmlDoc, "access", "shore"))
      End Select
      Select Case Format.ToNumericInt(R.Item("Water"))
        Case eWaterType.Salt
          xmlRoot.AppendChild(XML.AddTag(xmlDoc, "typeOfWater", "Saltwater"))
        Case eWaterType.Fresh
          xmlRoot.AppendChild(XML.AddTag(xmlDoc, "typeOfWater", "Freshwater"))
      End Select

      Dim WeatherString As String = Format.ToNormalString(R.Item("Weather"))
      ' The Weather column holds localized text from lngDLL, compared here with the same entries
      ' ParseDive writes, so a value survives the round trip; "UNSETTLED" is matched as a literal.
      Select Case WeatherString
        Case lngDLL.LoadText(18061)
          strTemp = "SUNNY"
        Case "UNSETTLED"
          strTemp = "UNSETTLED"
        Case lngDLL.LoadText(18062)
          strTemp = "CLOUDY"
        Case lngDLL.LoadText(18064)
          strTemp = "RAINY"
        Case Else
          strTemp = ""
      End Select
      If strTemp <> "" Then xmlRoot.AppendChild(XML.AddTag(xmlDoc, "weather", strTemp))

      Dim SuitString As String = Format.ToNormalString(R.Item("Divesuit"))
      Select Case SuitString
        ' A blank suit counts as "NO SUIT", so blank rows still send a suit element.
        Case "", lngDLL.LoadText(18067)
          strTemp = "NO SUIT"
        Case lngDLL.LoadText(18068)
          strTemp = "SPRING SUIT"
        Case lngDLL.LoadText(18070)
          strTemp = "FULL SUIT"
        Case lngDLL.LoadText(18069)
          strTemp = "LONG JOHN AND JACKET"
        Case lngDLL.LoadText(18072)
          strTemp = "DRY SUIT"
        Case Else
          strTemp = ""
      End Select
      If strTemp <> "" Then xmlRoot.AppendChild(XML.AddTag(xmlDoc, "suit", strTemp))

      Dim SurfaceString As String = Format.ToNormalString(R.Item("Surface"))
      ' Unmatched surface or current text sends no element, just as with weather.
      Select Case SurfaceString
        Case lngDLL.LoadText(18177)
          strTemp = "calm"
        Case lngDLL.LoadText(18178)
          strTemp = "intermediate"
        Case lngDLL.LoadText(18179)
          strTemp = "rough"
        Case Else
          strTemp = ""
      End Select
      If strTemp <> "" Then xmlRoot.AppendChild(XML.AddTag(xmlDoc, "waterCond", strTemp))

      Dim CurrentString As String = Format.ToNormalString(R.Item("UWCurrent"))
      Select Case CurrentString
        Case lngDLL.LoadText(18181)
          strTemp = "weak"
        Case lngDLL.LoadText(18182)
          strTemp = "medium"
        Case lngDLL.LoadText(18183)
          strTemp = "strong"
        Case Else
          strTemp = ""
      End Select
      If strTemp <> "" Then xmlRoot.AppendChild(XML.AddTag(xmlDoc, "current", strTemp))

      'XML ausschreiben
      Return xmlDoc.OuterXml
    End Function
    ''' <summary>
    ''' Returns "" when the reply carries no error, otherwise the text of result/error or map/entry.
    ''' If both are present map/entry wins because it is checked second, and callers treat any
    ''' non-empty string as failure.
    ''' </summary>
    Private Function ContainsError(ByVal xmlDoc As XmlDocument) As String
      Dim ErrorString As String = ""

      If xmlDoc.SelectSingleNode("result") IsNot Nothing AndAlso XML.NodeExists(xmlDoc.SelectSingleNode("result"), "error") = True Then
        ErrorString = xmlDoc.SelectSingleNode("result/error").InnerText
      End If
      If xmlDoc.SelectSingleNode("map") IsNot Nothing AndAlso XML.NodeExists(xmlDoc.SelectSingleNode("map"), "entry") = True Then
        ErrorString = xmlDoc.SelectSingleNode("map/entry").InnerText
      End If

      Return ErrorString
    End Function

    ''' <summary>
    ''' Clears both collections first so they reflect only the latest list, then builds one Dive per
    ''' results/ydbdives/dive holding just ID, Updated, UUID and Divedate. Nothing is written to the
    ''' database here, and a missing or malformed uuid makes New Guid throw, ending the job through
    ''' e.Error.
    ''' </summary>
    Private Sub ParseDiveList(ByVal xmlDoc As XmlDocument)
      m_DiveList.Clear()
      m_IndexList.Clear()

      Dim nodeDives As XmlNodeList = xmlDoc.SelectNodes("results/ydbdives/dive")
      For Each nodeDive As XmlNode In nodeDives
        Dim D As New Dive
        D.ID = XML.GetXMLValue(nodeDive.Attributes("id"), XML.NodeType.TypeInteger)
        D.Updated = XML.GetXMLValue(nodeDive.SelectSingleNode("updatedAt"), XML.NodeType.TypeDate)
        D.UUID = New Guid(XML.GetXMLValue(nodeDive.SelectSingleNode("uuid"), XML.NodeType.TypeString).ToString)
        D.Divedate = XML.GetXMLValue(nodeDive.SelectSingleNode("date"), XML.NodeType.TypeDate)
        m_DiveList.Add(D)
        m_IndexList.Add(D.UUID, D.Updated)
      Next
    End Sub
    ''' <summary>
    ''' Writes one downloaded dive into Logbook, keyed by UUID: an existing row is updated in place,
    ''' otherwise a new row gets the next ID and the next dive number. Measurements are converted to
    ''' metres, Celsius, bar and kg according to the units tags. If results/ydbdive/dive is missing,
    ''' nodeDive is Nothing, the next line throws, and the job ends through e.Error.
    ''' </summary>
    Private Sub ParseDive(ByVal xmlDoc As XmlDocument)
      Dim nodeDive As XmlNode = xmlDoc.SelectSingleNode("results/ydbdive/dive")
      Dim UUID As Guid = New Guid(XML.GetXMLValue(nodeDive.SelectSingleNode("uuid"), XML.NodeType.TypeString).ToString)
      Dim R As DataRow
      ' The "B" format wraps the GUID in braces for the comparison in this query.
      LogDB.LoadData(String.Format("SELECT * FROM Logbook WHERE UUID = {0}", UUID.ToString("B")), "Logbook")
      Dim IsUpdate As Boolean
      If LogDB.DBTable.Rows.Count = 0 Then
        'Insert New Record
        R = LogDB.DBTable.NewRow
        IsUpdate = False
        ' The ID comes from GetNextID because the new row is not in the table yet.
        R.Item("ID") = LogDB.GetNextID("Logbook")
        R.Item("UUID") = UUID
      Else
        'Update Record
        R = LogDB.DBTable.Rows(0)
        IsUpdate = True
      End If

      Dim Starttime As Date = XML.GetXMLValue(nodeDive.SelectSingleNode("startTime"), XML.NodeType.TypeDate)
      ' Splits the start time back into the date and time columns, the reverse of CombineDateTime
      ' in GetDiveXML.
      R.Item("Divedate") = Starttime.ToShortDateString
      R.Item("Entrytime") = Format.ToShortTimeString(Starttime)
      R.Item("Comments") = XML.GetXMLValue(nodeDive.SelectSingleNode("description"), XML.NodeType.TypeString)
      ' Gas is read from airmixture, a tag GetDiveXML never sends, so it is empty unless the
      ' server supplies it.
      R.Item("Gas") = XML.GetXMLValue(nodeDive.SelectSingleNode("airmixture"), XML.NodeType.TypeString)
      R.Item("Buddy") = XML.GetXMLValue(nodeDive.SelectSingleNode("buddy"), XML.NodeType.TypeString)

      R.Item("Country") = XML.GetXMLValue(nodeDive.SelectSingleNode("diveSite/country"), XML.NodeType.TypeString)
      R.Item("City") = XML.GetXMLValue(nodeDive.SelectSingleNode("diveSite/area"), XML.NodeType.TypeString)
      R.Item("Place") = XML.GetXMLValue(nodeDive.SelectSingleNode("diveSite/divespot"), XML.NodeType.TypeString)

      R.Item("Divetime") = XML.GetXMLValue(nodeDive.SelectSingleNode("duration"), XML.NodeType.TypeDouble)
      R.Item("Profile") = XML.GetXMLValue(nodeDive.SelectSingleNode("profile"), XML.NodeType.TypeString)
      R.Item("Profile2") = XML.GetXMLValue(nodeDive.SelectSingleNode("profile2"), XML.NodeType.TypeString)
      ' ProfileInt is derived from Profile and Divetime, so this line must stay after both are
      ' assigned.
      R.Item("ProfileInt") = ProfileBuilder.CalculateInterval(R.Item("Profile"), R.Item("Divetime")) 'Varibale Messintervalle auf alte Profile anwenden

      ' Any distance unit other than exactly "in/ft/yd" is treated as metres; the temperature,
      ' pressure and weight checks below work the same way.
      If XML.GetXMLValue(nodeDive.SelectSingleNode("distanceUnits"), XML.NodeType.TypeString) = "in/ft/yd" Then
        R.Item("Depth") = Calculations.Units.ToMeter(XML.GetXMLValue(nodeDive.SelectSingleNode("maxDepth"), XML.NodeType.TypeDouble))
      Else
        R.Item("Depth") = XML.GetXMLValue(nodeDive.SelectSingleNode("maxDepth"), XML.NodeType.TypeDouble)
      End If
      If XML.GetXMLValue(nodeDive.SelectSingleNode("temperatureUnits"), XML.NodeType.TypeString) = "F" Then
        R.Item("Airtemp") = Calculations.Units.ToCelsius(XML.GetXMLValue(nodeDive.SelectSingleNode("airTemp"), XML.NodeType.TypeDouble))
        R.Item("Watertemp") = Calculations.Units.ToCelsius(XML.GetXMLValue(nodeDive.SelectSingleNode("waterTemp"), XML.NodeType.TypeDouble))
      Else
        R.Item("Airtemp") = XML.GetXMLValue(nodeDive.SelectSingleNode("airTemp"), XML.NodeType.TypeDouble)
        R.Item("Watertemp") = XML.GetXMLValue(nodeDive.SelectSingleNode("waterTemp"), XML.NodeType.TypeDouble)
      End If
      If XML.GetXMLValue(nodeDive.SelectSingleNode("pressureUnits"), XML.NodeType.TypeString) = "psi" Then
        R.Item("PresS") = Calculations.Units.ToBar(XML.GetXMLValue(nodeDive.SelectSingleNode("airAtStart"), XML.NodeType.TypeDouble))
        R.Item("PresE") = Calculations.Units.ToBar(XML.GetXMLValue(nodeDive.SelectSingleNode("airAtStop"), XML.NodeType.TypeDouble))
      Else
        R.Item("PresS") = XML.GetXMLValue(nodeDive.SelectSingleNode("airAtStart"), XML.NodeType.TypeDouble)
        R.Item("PresE") = XML.GetXMLValue(nodeDive.SelectSingleNode("airAtStop"), XML.NodeType.TypeDouble)
      End If

      If XML.GetXMLValue(nodeDive.SelectSingleNode("weightUnits"), XML.NodeType.TypeString) = "lbs" Then
        R.Item("Weight") = Calculations.Units.ToKg(XML.GetXMLValue(nodeDive.SelectSingleNode("weight"), XML.NodeType.TypeDouble))
      Else
        R.Item("Weight") = XML.GetXMLValue(nodeDive.SelectSingleNode("weight"), XML.NodeType.TypeDouble)
      End If

      ' Unlike weather, suit, surface and current, an unknown or missing water or access value
      ' leaves the stored value unchanged on update.
      Dim tempString As String = XML.GetXMLValue(nodeDive.SelectSingleNode("typeOfWater"), XML.NodeType.TypeString)
      If tempString = "Saltwater" Then
        R.Item("Water") = eWaterType.Salt
      ElseIf tempString = "Freshwater" Then
        R.Item("Water") = eWaterType.Fresh
      End If
      tempString = XML.GetXMLValue(nodeDive.SelectSingleNode("access"), XML.NodeType.TypeString)
      If tempString = "boat" Then
        R.Item("Entry") = eEntryType.Boat
      ElseIf tempString = "shore" Then
        R.Item("Entry") = eEntryType.Shore
      End If

      tempString = XML.GetXMLValue(nodeDive.SelectSingleNode("weather"), XML.NodeType.TypeString)
      ' An unrecognised keyword clears the stored value, because Case Else writes "".
      Select Case tempString
        Case "SUNNY"
          R.Item("Weather") = lngDLL.LoadText(18061)
        Case "UNSETTLED"
          R.Item("Weather") = "UNSETTLED"
        Case "CLOUDY"
          R.Item("Weather") = lngDLL.LoadText(18062)
        Case "RAINY"
          R.Item("Weather") = lngDLL.LoadText(18064)
        Case Else
          R.Item("Weather") = ""
      End Select
      tempString = XML.GetXMLValue(nodeDive.SelectSingleNode("suit"), XML.NodeType.TypeString)
      Select Case tempString
        Case "NO SUIT"
          R.Item("Divesuit") = lngDLL.LoadText(18067)
        Case "SPRING SUIT"
          R.Item("Divesuit") = lngDLL.LoadText(18068)
        Case "FULL SUIT"
          R.Item("Divesuit") = lngDLL.LoadText(18070)
        Case "LONG JOHN AND JACKET"
          R.Item("Divesuit") = lngDLL.LoadText(18069)
        Case "DRY SUIT"
          R.Item("Divesuit") = lngDLL.LoadText(18072)
        Case Else
          R.Item("Divesuit") = ""
      End Select
      tempString = XML.GetXMLValue(nodeDive.SelectSingleNode("waterCond"), XML.NodeType.TypeString)
      Select Case tempString
        Case "calm"
          R.Item("Surface") = lngDLL.LoadText(18177)
        Case "intermediate"
          R.Item("Surface") = lngDLL.LoadText(18178)
        Case "rough"
          R.Item("Surface") = lngDLL.LoadText(18179)
        Case Else
          R.Item("Surface") = ""
      End Select

      tempString = XML.GetXMLValue(nodeDive.SelectSingleNode("current"), XML.NodeType.TypeString)
      Select Case tempString
        Case "weak"
          R.Item("UWCurrent") = lngDLL.LoadText(18181)
        Case "medium"
          R.Item("UWCurrent") = lngDLL.LoadText(18182)
        Case "strong"
          R.Item("UWCurrent") = lngDLL.LoadText(18183)
        Case Else
          R.Item("UWCurrent") = ""
      End Select

      ' Updated records the local import time in UTC, not the server's updatedAt.
      R.Item("Updated") = DateTime.UtcNow
      If IsUpdate = False Then
        ' Only new rows get a number (last dive + 1) and are added to the table; an updated row is
        ' already part of DBTable.
        R.Item("Number") = Info.LastDive + 1
        LogDB.DBTable.Rows.Add(R)
      End If
      ' One call saves both the inserted and the updated case.
      LogDB.UpdateData(LogDB.DBTable)
    End Sub
    ''' <summary>
    ''' Uses its own WebClient with the configured proxy, posts the credentials to getDiverProfile,
    ''' and on success stores the profile link and a thumbnail of the diver picture. When the
    ''' request or parse fails, m_ProfileUrl and m_ProfileImage keep their earlier values.
    ''' </summary>
    Private Sub ProfileWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ProfileWorker.DoWork
      Dim WebC As New WebClient
      Dim Data As NameValueCollection = GetCredentials()

      ' Disabled clears the proxy for a direct connection, Auto keeps the WebClient default, and
      ' Manual builds a proxy that gets credentials only when both username and password are
      ' non-empty.
      Select Case m_ProxySetting
        Case eProxySetting.Disabled
          WebC.Proxy = Nothing
        Case eProxySetting.Auto
          'Nothing to do
        Case eProxySetting.Manual
          WebC.Proxy = New WebProxy(m_ProxyHost, m_ProxyPort)
          If (m_ProxyUsername <> "") And (m_ProxyPassword <> "") Then
            WebC.Proxy.Credentials = New NetworkCredential(m_ProxyUsername, m_ProxyPassword)
          End If
      End Select
      WebC.Headers.Add("user-agent", m_UserAgent)

      Dim strError As String
      Dim xmlDoc As New XmlDocument
      Dim xmlNode As XmlNode
      Try
        ' The reply bytes are decoded with Encoding.Default before parsing, so a network failure
        ' or malformed XML lands in the Catch block.
        xmlDoc.LoadXml(Encoding.Default.GetString(WebC.UploadValues(New Uri(String.Concat(m_APIUrl, "getDiverProfile")), "POST", Data)))
        strError = ContainsError(xmlDoc)
      Catch ex As Exception
        strError = "Error loading profile"
      End Try

      If strError = "" Then
        xmlNode = xmlDoc.SelectSingleNode("results/ydbdive/diver")
        m_ProfileUrl = XML.GetXMLValue(xmlNode.SelectSingleNode("profileurl"), XML.NodeType.TypeString)
        Dim imgUrl As String = XML.GetXMLValue(xmlNode.SelectSingleNode("pictureurl"), XML.NodeType.TypeString)
        Dim data1() As Byte = WebC.DownloadData(imgUrl)
        Dim ms1 As New MemoryStream(data1)
        ' The picture is decoded from the downloaded bytes and shrunk to m_ProfileImageSize.
        m_ProfileImage = Tools.Graphic.GenerateThumbnail(System.Drawing.Image.FromStream(ms1), m_ProfileImageSize)
      End If

    End Sub
    Private Sub ProfileWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles ProfileWorker.RunWorkerCompleted
      ' Raised whether or not the profile was loaded.
      EventProfileComplete()
    End Sub
    ''' <summary>
    ''' Runs on the worker thread. e.Result ends as "" on success or as error text, which
    ''' RunWorkerCompleted reads. Exceptions outside the Try blocks, such as those from ParseDive or
    ''' ParseDiveList, reach RunWorkerCompleted as e.Error instead.
    ''' </summary>
    Private Sub BWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
      Dim Data As NameValueCollection = GetCredentials()
      Dim SelectionCount As Integer
      Dim xmlDoc As New XmlDocument
      WebC.Headers.Add("user-agent", m_UserAgent)

      Select Case Command
        Case "DownloadList"
          BWorker.ReportProgress(0, "Download Dive List")
          Try
            xmlDoc.LoadXml(Encoding.Default.GetString(WebC.UploadValues(New Uri(String.Concat(m_APIUrl, "listDives")), "POST", Data)))
            e.Result = ContainsError(xmlDoc)
          Catch ex As Exception
            e.Result = ex.Message
          End Try
          ' Parses only on success; e.Result is never Nothing here because both the Try and the
          ' Catch assign it.
          If e.Result.ToString = "" Then ParseDiveList(xmlDoc)
        Case "DownloadDive"
          BWorker.ReportProgress(0, "Download Dive")
          Data.Add("uuid", e.Argument.ToString)
          Try
            xmlDoc.LoadXml(Encoding.Default.GetString(WebC.UploadValues(New Uri(String.Concat(m_APIUrl, "getDive")), "POST", Data)))
            e.Result = ContainsError(xmlDoc)
          Catch ex As Exception
            e.Result = ex.Message
          End Try
          If e.Result.ToString = "" Then ParseDive(xmlDoc)
        Case "DownloadDives"
          ' The field is added once with an empty value and replaced by Set on each pass, so each
          ' request carries exactly one uuid.
          Data.Add("uuid", "")
          Dim UUIDs As List(Of String) = e.Argument
          SelectionCount = 0
          Dim str As String
          For Each str In UUIDs
            Data.Set("uuid", str)
            Try
              xmlDoc.LoadXml(Encoding.Default.GetString(WebC.UploadValues(New Uri(String.Concat(m_APIUrl, "getDive")), "POST", Data)))
              e.Result = ContainsError(xmlDoc)
            Catch ex As Exception
              e.Result = ex.Message
            End Try
            ' Stops at the first failing dive and leaves its message in e.Result; dives parsed
            ' before it stay saved.
            If e.Result.ToString <> "" Then Exit For
            ParseDive(xmlDoc)
            SelectionCount += 1
            ' Percent done: 3 of 4 gives CInt(75.0) = 75, and 1 of 3 gives 33.33…, which rounds to
            ' 33.
            BWorker.ReportProgress(CInt(SelectionCount / UUIDs.Count * 100), "Download Dives")
          Next

        Case "UploadDive"
          BWorker.ReportProgress(0, "Upload Dive")
          ' e.Argument is the boxed Integer from UploadDive; an unknown ID uploads an empty dive
          ' field.
          Dim xmlDive As String = GetDiveXML(e.Argument)
          Data.Add("dive", xmlDive)
          Try
            xmlDoc.LoadXml(Encoding.Default.GetString(WebC.UploadValues(New Uri(String.Concat(m_APIUrl, "uploadDive")), "POST", Data)))
            e.Result = ContainsError(xmlDoc)
          Catch ex As Exception
            e.Result = ex.Message
          End Try
        Case "UploadDives"
          ' Same add-once then Set pattern as DownloadDives, so each request carries one dive
          ' document.
          Data.Add("dive", "")
          Dim IDs As List(Of Integer) = e.Argument
          SelectionCount = 0
          Dim ID As Integer
          For Each ID In IDs
            Data.Set("dive", GetDiveXML(ID))
            Try
              xmlDoc.LoadXml(Encoding.Default.GetString(WebC.UploadValues(New Uri(String.Concat(m_APIUrl, "uploadDive")), "POST", Data)))
              e.Result = ContainsError(xmlDoc)
              ' Leaving DoWork here keeps the server's error in e.Result; dives uploaded earlier
              ' stay uploaded. A full loop leaves "" from the last check.
              If e.Result <> "" Then Exit Sub
            Catch ex As Exception
              e.Result = ex.Message
              Exit Sub
            End Try
            SelectionCount += 1
            BWorker.ReportProgress(CInt(SelectionCount / IDs.Count * 100), "Upload Dives")
          Next
      End Select
    End Sub
    Private Sub BWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
      ' The list download has no known size, so it shows a marquee bar; the other jobs show block
      ' progress with a percentage.
      If e.UserState.ToString = "Download Dive List" Then
        EventProgressChanged(e.ProgressPercentage, e.UserState.ToString, System.Windows.Forms.ProgressBarStyle.Marquee)
      Else
        EventProgressChanged(e.ProgressPercentage, e.UserState.ToString, System.Windows.Forms.ProgressBarStyle.Blocks)
      End If
    End Sub
    ''' <summary>
    ''' An unhandled exception takes priority, then "" means success, and any other result text is
    ''' reported as an error. A successful list download raises the dive-list event, and every other
    ''' successful command raises transfer-complete.
    ''' </summary>
    Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
      If e.Error IsNot Nothing Then
        EventErrorOccurred(e.Error.Message)
      ElseIf Format.ToNormalString(e.Result) = "" Then
        If Command = "DownloadList" Then
          EventDiveListComplete(Command)
        Else
          EventTransferComplete()
        End If
      Else
        EventErrorOccurred(e.Result.ToString)
      End If
    End Sub
    ''' <summary>
    ''' Overrides the base class hook and raises transfer-complete without looking at Result.
    ''' </summary>
    Protected Overrides Sub AsyncComplete(ByVal Result As String)
      EventTransferComplete()
    End Sub

  End Class

End Namespace
