' Synchronises the local dive logbook with a remote web service: it downloads the list of
' available dives, imports chosen dives, uploads local dives, and searches dive sites by name or
' coordinates. Each public entry method records the job in Command and starts the shared
' BackgroundWorker, and DoWork branches on that same field to run the network call and the
' matching parser. Uploads go through CreateZipFile, which writes one XML file per dive from the
' Access logbook and zips them, then SendToObtavans posts the zip. Downloads arrive as a zip that
' ParseDives unpacks and merges into the Logbook and Tank tables. Progress and completion are
' reported back through the worker events and the base class's Event* methods.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports Alrevo.Converter
Imports Alrevo.Converter.Geo
Imports Alrevo.Converter.Geo.eCoordinateType
Imports Alrevo.Import.ImportBase
Imports Alrevo.Logbook
Imports Alrevo.Logbook.Dive
Imports Alrevo.Logbook.Tank
Imports Alrevo.Tools.File
Imports Alrevo.Tools.SystemTools
Imports Ionic.Zip

Namespace Alrevo.Sync
Class Obtavans
    Inherits WebAPI

    'Properties
    '-----------------------------------
    Public Event SearchComplete()
    ''' <summary>
    ''' Name of the job that is running or last ran. DoWork reads it to pick a branch and
    ''' RunWorkerCompleted reads it to pick the completion event, so it must only change while the
    ''' worker is idle.
    ''' </summary>
    Private Command As String
    ''' <summary>
    ''' Visibility texts by index. Export turns the stored index into text, and import turns the
    ''' text back into the index, so both directions rely on this array's order.
    ''' </summary>
    Private ArrVisibility As String()
    ''' <summary>
    ''' Tank type texts by index, used in both directions the same way as ArrVisibility.
    ''' </summary>
    Private ArrTank As String()
    Private AvailableDivesUrl As String
    Private ExportUrl As String
    ''' <summary>
    ''' One worker serves every job. The IsBusy checks in the public methods keep a second job from
    ''' starting, and from overwriting Command, while one is still running.
    ''' </summary>
    Private WithEvents BWorker As New BackgroundWorker
    ''' <summary>
    ''' Path of the zip file used for both upload and download. Its folder also receives the
    ''' per-dive XML files, which are written there and extracted there.
    ''' </summary>
    Private m_TempFile As String
    ''' <summary>
    ''' Maps each remote dive ID to its dive date. ParseDiveList fills it from the downloaded dive
    ''' list.
    ''' </summary>
    Private m_IndexList As New Dictionary(Of Long, Date)
    Private m_GoogleZoomLevel As Integer
    ''' <summary>
    ''' Search results. SearchPlace clears it before a search starts, and ParseSearchResult fills it
    ''' on the worker thread.
    ''' </summary>
    Private m_PlaceList As New List(Of Place)

    Public Property TempFile() As String
        Get
            Return m_TempFile
        End Get
        Set(ByVal Value As String)
            m_TempFile = Value
        End Set
    End Property

    Public Property IndexList() As Dictionary(Of Long, Date)
        Get
            Return m_IndexList
        End Get
        Set(ByVal Value As Dictionary(Of Long, Date))
            m_IndexList = Value
        End Set
    End Property

    Public Property GoogleZoomLevel() As Integer
        Get
            Return m_GoogleZoomLevel
        End Get
        Set(ByVal Value As Integer)
            m_GoogleZoomLevel = Value
        End Set
    End Property

    Public ReadOnly Property PlaceList() As List(Of Place)
        Get
            Return m_PlaceList
        End Get
    End Property

    ' Constructor
    Public Sub New()
        ' Where RunsOnVista reports true, the process-wide ServicePointManager protocol is set to
        ' TLS 1.2. That setting then applies to every later request made in the process, not only
        ' to this class.
        If RunsOnVista() Then
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        End If
        m_APIUrl = "https://www.obtavans.de/ObtavansDirectImport.php"
        AvailableDivesUrl = "https://www.obtavans.de/xml_available_dives.php"
        ExportUrl = "https://www.obtavans.de/ObtavansDirectExport.php"
        m_TempFile = Common.AppDataPath & "Obtavans.zip"
        m_WebsiteName = "Obtavans"
        m_GoogleZoomLevel = 14

        ' German users get the German site; any other selected language gets the English site.
        If Common.lngDLL.SelectedLanguage = Language.eLanguages.German Then
            m_Website = "https://www.obtavans.de"
            m_RegisterUrl = "https://www.obtavans.de/newuser.php"
            m_ProfileUrl = "https://www.obtavans.de"
        Else
            m_Website = "https://en.obtavans.de"
            m_RegisterUrl = "https://en.obtavans.de/newuser.php"
            m_ProfileUrl = "https://en.obtavans.de"
        End If
        ' Both lists are read once, here, so the index-to-text mapping stays the same for the
        ' whole life of the object.
        ArrVisibility = Collections.GetVisibilityList.ToArray
        ArrTank = Collections.GetTankTypeList.ToArray

        ' Without this, every ReportProgress call in the worker methods would throw
        ' InvalidOperationException.
        BWorker.WorkerReportsProgress = True
    End Sub

    Public Sub DownloadDiveList()
        ' Leaves early while another job runs, so the running job's Command is not replaced before
        ' its completion handler reads it.
        If BWorker.IsBusy Then Exit Sub
        Command = "DownloadList"
        WebClientSettings()
        If Not BWorker.IsBusy Then BWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' CSVIDs is passed on unchanged and sent to the server as the "ids" form field in DoWork.
    ''' </summary>
    Public Sub DownloadDives(ByVal CSVIDs As String)
        If BWorker.IsBusy Then Exit Sub
        Command = "DownloadDives"
        WebClientSettings()
        If BWorker.IsBusy = False Then
            BWorker.RunWorkerAsync(CSVIDs)
        End If
    End Sub

    ''' <summary>
    ''' An empty list is ignored. The list itself becomes the worker argument and is turned into an
    ''' array in DoWork. Unlike the other jobs, this one does not call WebClientSettings, because
    ''' the upload goes through HTTPWorker.
    ''' </summary>
    Public Sub UploadDives(ByVal IDs As List(Of Integer))
        If IDs.Count <> 0 AndAlso Not BWorker.IsBusy Then
            Command = "UploadDives"
            If BWorker.IsBusy = False Then
                BWorker.RunWorkerAsync(IDs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' An empty name starts nothing. Otherwise the escaped name becomes the query string that
    ''' DoWork appends to the search URL.
    ''' </summary>
    Public Sub SearchPlace(ByVal PlaceName As String)
        If PlaceName = "" Then
            Exit Sub
        End If
        If BWorker.IsBusy Then Exit Sub
        Command = "SearchSpot"

        ' Cleared before the worker starts, so a caller reading PlaceList during the search never
        ' sees the previous results.
        m_PlaceList.Clear()
        WebClientSettings()
        If Not BWorker.IsBusy Then
            BWorker.RunWorkerAsync("search=" & Uri.EscapeDataString(PlaceName))
        End If
    End Sub

    ''' <summary>
    ''' Latitude and longitude both 0 count as "no position" and start nothing. A point on only one
    ''' zero axis still starts a search.
    ''' </summary>
    Public Sub SearchPlace(Lat As Double, Lon As Double, Radius As Double)
        If Lat = 0 AndAlso Lon = 0 Then
            Exit Sub
        End If
        If BWorker.IsBusy Then Exit Sub
        Command = "SearchSpot"

        m_PlaceList.Clear()
        WebClientSettings()
        If Not BWorker.IsBusy Then
            ' Each number passes through Converter.Format.CommaToPeriod before being placed into
            ' the lat, lng and radius query parameters.
            BWorker.RunWorkerAsync(String.Format("lat={0}&lng={1}&radius={2}", Converter.Format.CommaToPeriod(Lat), Converter.Format.CommaToPeriod(Lon), Converter.Format.CommaToPeriod(Radius)))
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds m_DiveList and m_IndexList from the list response. Each date element holds an
    ''' obtavansId attribute, a lastModified attribute and the dive date as its text. Dives are
    ''' numbered 1, 2, 3 and so on in document order.
    ''' </summary>
    Private Sub ParseDiveList(ByVal xmlDoc As XmlDocument)
        Dim xNode As XmlNode
        Dim xNodeList As XmlNodeList
        Dim i As Integer = 1
        Dim NewDive As Dive
        Dim lDate As Date
        ' Day and month order in the date text is read with German culture rules.
        Dim ci As CultureInfo = CultureInfo.CreateSpecificCulture("de-DE")

        m_DiveList.Clear()
        m_IndexList.Clear()

        ' Get list of dives
        xNodeList = xmlDoc.SelectNodes("DiveDateReader/DiveDates/date")

        ' Parse list of dives
        For Each xNode In xNodeList
            NewDive = New Dive
            NewDive.ID = CLng(xNode.Attributes("obtavansId").Value)
            NewDive.Number = i

            ' lastModified is parsed with the current culture. Text that cannot be parsed sets
            ' Updated to the current time.
            If Date.TryParse(xNode.Attributes("lastModified").Value, lDate) = False Then lDate = Now
            NewDive.Updated = lDate
            ' Date text that cannot be parsed leaves Divedate at Nothing, which is Date.MinValue.
            If Date.TryParse(xNode.InnerText, ci, DateTimeStyles.None, lDate) = False Then lDate = Nothing
            NewDive.Divedate = lDate
            m_DiveList.Add(NewDive)
            ' Dictionary.Add throws on a repeated obtavansId, which ends the parse inside the
            ' worker's Try.
            m_IndexList.Add(NewDive.ID, NewDive.Divedate)
            i = i + 1
        Next
    End Sub

    ''' <summary>
    ''' Builds the zip first, then posts it together with the credentials as a multipart form. The
    ''' XML reply must report Login "succeeded" and carry the entered, skipped and profiles counts.
    ''' Any exception here ends up as the worker's error text.
    ''' </summary>
    Private Sub SendToObtavans(ByVal DiveIDs() As Integer)
        Dim HTTP As New HTTPWorker
        Dim XMLDoc As XmlDocument = New XmlDocument
        Dim RetString As String
        Dim Entered As Integer = 0
        Dim Skipped As Integer = 0
        Dim Profiles As Integer = 0

        ' CreateZipFile throws when DiveIDs is empty, so no request is sent in that case.
        CreateZipFile(DiveIDs)

        BWorker.ReportProgress(0, "Upload Dives")

        ' Save divelist to Obtavans
        HTTP.Url = m_APIUrl
        HTTP.RequestObject.UserAgent = m_UserAgent
        HTTP.Type = HTTPRequestType.MultipartPost
        HTTP.RequestObject.KeepAlive = False
        HTTP.RequestObject.Headers.Add("Pragma", "no-cache")
        HTTP.AddValue("user", m_Username)
        HTTP.AddValue("pass", m_Password)
        HTTP.AddFile("userfile", m_TempFile)
        HTTP.SendRequest()

        XMLDoc.XmlResolver = Nothing
        ' XmlResolver is set to Nothing before loading, so the reply cannot cause external
        ' entities or DTDs to be fetched.
        XMLDoc.LoadXml(HTTP.ResponseText.ToString)

        ' Check if an error occured while transfer
        If XMLDoc.GetElementsByTagName("Login").Item(0).InnerText <> "succeeded" Then
            Throw New Exception(Common.lngDLL.LoadText(21502))
        End If

        ' Get info about the transfer
        Entered = Int32.Parse(XMLDoc.GetElementsByTagName("entered").Item(0).InnerText)
        Skipped = Int32.Parse(XMLDoc.GetElementsByTagName("skipped").Item(0).InnerText)
        Profiles = Int32.Parse(XMLDoc.GetElementsByTagName("profiles").Item(0).InnerText)

        ' Delete temp file
        File.Delete(m_TempFile)

        ' Report success infos
        RetString = Common.lngDLL.LoadText(21504, Entered.ToString)
        ' The skipped line is added only when Skipped is above 0, so a fully accepted upload
        ' reports only the entered count.
        If Skipped > 0 Then
            RetString &= vbCrLf & Common.lngDLL.LoadText(21505, Skipped.ToString)
        End If
        BWorker.ReportProgress(100, RetString)
    End Sub

    ''' <summary>
    ''' Writes one XML file per selected dive into the folder of m_TempFile, adds each file to a new
    ''' zip at m_TempFile, saves the zip and deletes the XML files.
    ''' </summary>
    Private Sub CreateZipFile(ByVal DiveIDs() As Integer)
        If DiveIDs.GetLength(0) = 0 Then Throw New Exception("No dives selected for upload")

        Dim XMLFile As String
        Dim ZipFile As ZipFile
        Dim PresW As String = ""

        ' Creating temp file for zip
        If File.Exists(m_TempFile) Then
            File.Delete(m_TempFile)
        End If
        ZipFile = New ZipFile(m_TempFile)

        ' Enumerating the DiveIDs and add ,
        For Each lID As Integer In DiveIDs
            PresW &= lID & ","
        Next
        ' Remove the last ,
        PresW = PresW.TrimEnd(",")

        Dim Divetime As Double
        Dim SQL As String
        Dim LogReader As OleDb.OleDbDataReader
        Dim XmlWriter As XmlTextWriter
        Dim VisStr As String = String.Empty
        Dim TankStr As String = String.Empty
        Dim XMLFiles As New List(Of String)
        Dim z As Integer = 0
        Dim StrTemp As String

        Dim NewProfile As New ProfileBuilder

        ' The GetValue indices used below depend on this exact column order. 0 is ID, 1 is the
        ' date as day.month.year, 3 is the surface interval in seconds, 6 is the dive time in
        ' seconds, 12, 13 and 25 are pressures times 1000, 22 and 23 are latitude and longitude,
        ' and 29 is the computer. Inserting a column shifts every later index. The surface
        ' interval expects text whose first two and last two characters are hours and minutes, so
        ' "01:30" gives 1*3600 + 30*60 = 5400.
        SQL = "SELECT [Logbook].[ID], " &
            "FORMAT([Logbook].[Divedate], 'dd.mm.yyyy'), " &
            "FORMAT([Logbook].[Entrytime], 'hh:mm:ss'), " &
            "left(logbook.surfint,2) * 3600 + right(logbook.surfint,2) * 60 AS surfintsecs, " &
            "[Logbook].[Country] & '" & m_LocSeperator & "' & [Logbook].[City] AS location, " &
            "[Logbook].[Place], " &
            "[Logbook].[Divetime]*60 AS divetime, " &
            "[Logbook].[Depth], " &
            "[Logbook].[Buddy], " &
            "[Logbook].[Comments], " &
            "[Logbook].[Tanktype], " &
            "[Logbook].[Tanksize], " &
            "[Logbook].[PresS]*1000, " &
            "[Logbook].[PresE]*1000, " &
            "[Logbook].[O2], " &
            "[Logbook].[Weather], " &
            "[Logbook].[Visibility], " &
            "[Logbook].[Airtemp], " &
            "[Logbook].[Watertemp], " &
            "[Logbook].[Weight], " &
            "[Logbook].[Profile], " &
            "Logbook.ProfileInt, " &
            "Place.Lat, " &
            "Place.Lon, " &
            "Logbook.DblTank, " &
            "[Logbook].[PresW]*1000, " &
            "Logbook.Boat, " &
            "Logbook.He, " &
            "[Logbook].[Profile2], " &
            "Logbook.Computer " &
            "FROM Logbook LEFT JOIN Place ON Logbook.PlaceID = Place.ID " &
            "WHERE [Logbook].[ID] IN (" & PresW & ");"
        LogReader = Common.LogDB.GetReaderOle(SQL)

        ' Create one zip file per dive
        While LogReader.Read
            ' Each file is named after the logbook ID, for example 42.xml, so two dives never
            ' share a file.
            XMLFile = PathOnly(m_TempFile) & "\" & LogReader.GetInt32(0) & ".xml"

            ' Zip XML: Creating XML writer
            XmlWriter = New XmlTextWriter(XMLFile, Nothing)
            XmlWriter.Formatting = Formatting.Indented
            ' Writes the XML declaration with standalone="yes".
            XmlWriter.WriteStartDocument(True)
            XmlWriter.WriteStartElement("OBTAVANSDATA")

            ' Zip XML: Setup computer
            XmlWriter.WriteElementString("COMPUTERMODEL", Nothing, LogReader.GetValue(29).ToString)

            ' Zip XML: Create time
            XmlWriter.WriteElementString("DATE", Nothing, LogReader.GetValue(1).ToString)
            XmlWriter.WriteElementString("TIME", Nothing, LogReader.GetValue(2).ToString)

            ' Zip XML: Create main data
            XmlWriter.WriteElementString("MAXDEPTH", Nothing, XML.NumberToXMLString(LogReader.GetValue(7)))
            XmlWriter.WriteElementString("SAMPLEINTERVAL", Nothing, LogReader.GetValue(21).ToString)
            XmlWriter.WriteStartElement("LOGNOTES")
            ' RTF comments are converted to plain text before they are written as CDATA.
            If RTF.IsRTF(LogReader.GetValue(9).ToString) Then
                XmlWriter.WriteCData(RTF.ToText(LogReader.GetValue(9).ToString))
            Else
                XmlWriter.WriteCData(LogReader.GetValue(9).ToString)
            End If
            XmlWriter.WriteEndElement()
            ' Zip XML: Create Lat
            StrTemp = Converter.Format.ToNormalString(LogReader.GetValue(22))
            ' LAT and LNG are written only when the stored coordinate is not empty. The zoom level
            ' goes out only together with LNG.
            If StrTemp <> "" Then
                XmlWriter.WriteElementString("LAT", Nothing, XML.NumberToXMLString(WG84ToDouble(StrTemp)))
            End If
            ' Zip XML: Create Lon 
            StrTemp = Converter.Format.ToNormalString(LogReader.GetValue(23))
            If StrTemp <> "" Then
                XmlWriter.WriteElementString("LNG", Nothing, XML.NumberToXMLString(WG84ToDouble(StrTemp)))
                XmlWriter.WriteElementString("GOOGLEMAPSZOOMLEVEL", Nothing, m_GoogleZoomLevel.ToString)
            End If

            ' Zip XML: Create location and site
            XmlWriter.WriteStartElement("LOCATION")
            XmlWriter.WriteCData(LogReader.GetValue(4).ToString)
            XmlWriter.WriteEndElement()

            XmlWriter.WriteStartElement("SITE")
            XmlWriter.WriteCData(LogReader.GetValue(5).ToString)
            XmlWriter.WriteEndElement()

            XmlWriter.WriteStartElement("WEATHER")
            XmlWriter.WriteCData(LogReader.GetValue(15).ToString)
            XmlWriter.WriteEndElement()

            XmlWriter.WriteStartElement("WATERVIZIBILITY")
            VisStr = String.Empty
            ' A visibility value that is not numeric or lies outside ArrVisibility leaves the text
            ' empty instead of failing the export.
            Try
                VisStr = ArrVisibility(Int32.Parse(LogReader.GetValue(16).ToString))
            Catch
            End Try
            XmlWriter.WriteCData(VisStr)
            XmlWriter.WriteEndElement()

            XmlWriter.WriteElementString("AIRTEMP", Nothing, XML.NumberToXMLString((LogReader.GetValue(17)), 1))
            XmlWriter.WriteElementString("WATERTEMPMAXDEPTH", Nothing, XML.NumberToXMLString((LogReader.GetValue(18)), 1))
            XmlWriter.WriteElementString("WATERTEMPATEND", Nothing, "")

            XmlWriter.WriteStartElement("PARTNER")
            XmlWriter.WriteCData(LogReader.GetValue(8).ToString)
            XmlWriter.WriteEndElement()

            XmlWriter.WriteStartElement("BOATNAME")
            XmlWriter.WriteCData(LogReader.GetValue(26).ToString)
            XmlWriter.WriteEndElement()

            XmlWriter.WriteStartElement("CYLINDERDESCRIPTION")
            TankStr = String.Empty
            ' The main tank type falls back to an empty description in the same way when the index
            ' is invalid.
            Try
                TankStr = ArrTank(Int32.Parse(LogReader.GetValue(10).ToString))
            Catch
            End Try
            XmlWriter.WriteCData(TankStr)
            XmlWriter.WriteEndElement()

            XmlWriter.WriteElementString("DBLTANK", Nothing, Converter.Format.ToBooleanInt(LogReader.GetValue(24)).ToString)
            XmlWriter.WriteElementString("CYLINDERSIZE", Nothing, XML.NumberToXMLString((LogReader.GetValue(11)), 1))
            XmlWriter.WriteElementString("CYLINDERSTARTPRESSURE", Nothing, XML.NumberToXMLString((LogReader.GetValue(12)), 1))
            XmlWriter.WriteElementString("CYLINDERENDPRESSURE", Nothing, XML.NumberToXMLString((LogReader.GetValue(13)), 1))
            XmlWriter.WriteElementString("WORKINGPRESSURE", Nothing, XML.NumberToXMLString((LogReader.GetValue(25)), 1))
            XmlWriter.WriteElementString("DIVETIMESEC", Nothing, LogReader.GetValue(6).ToString)
            XmlWriter.WriteElementString("WEIGHT", Nothing, XML.NumberToXMLString((LogReader.GetValue(19)), 1))
            XmlWriter.WriteElementString("O2PCT", Nothing, XML.NumberToXMLString((LogReader.GetValue(14)), 1))
            XmlWriter.WriteElementString("HEPCT", Nothing, XML.NumberToXMLString((LogReader.GetValue(27)), 1))

            ' Check for additional tanks
            Common.LogDB.LoadData(String.Format("SELECT * FROM Tank WHERE LogID={0} ORDER BY SortOrd", LogReader.GetInt32(0)), "Tanks")

            ' Create one tank node per additional tank
            If Common.LogDB.DBTable.Rows.Count > 0 Then
                XmlWriter.WriteStartElement("ADDITIONALTANKS")
                For Each spR As DataRow In Common.LogDB.DBTable.Rows
                    XmlWriter.WriteStartElement("TANK")
                    XmlWriter.WriteStartElement("CYLINDERDESCRIPTION")
                    TankStr = String.Empty
                    Try
                        TankStr = ArrTank(Converter.Format.ToNumericInt(spR.Item("Tanktype")))
                    Catch
                    End Try
                    XmlWriter.WriteCData(TankStr)
                    XmlWriter.WriteEndElement()
                    XmlWriter.WriteElementString("DBLTANK", Nothing, Converter.Format.ToBooleanInt(spR.Item("DblTank")))
                    XmlWriter.WriteElementString("CYLINDERSIZE", Nothing, XML.NumberToXMLString((spR.Item("Tanksize")), 1))
                    XmlWriter.WriteElementString("CYLINDERSTARTPRESSURE", XML.NumberToXMLString((spR.Item("PresS")), 1))
                    XmlWriter.WriteElementString("CYLINDERENDPRESSURE", Nothing, XML.NumberToXMLString((spR.Item("PresE")), 1))
                    XmlWriter.WriteElementString("WORKINGPRESSURE", Nothing, XML.NumberToXMLString((spR.Item("PresW")), 1))
                    XmlWriter.WriteElementString("O2PCT", Nothing, XML.NumberToXMLString((spR.Item("O2")), 1))
                    XmlWriter.WriteElementString("HEPCT", Nothing, XML.NumberToXMLString((spR.Item("He")), 1))
                    XmlWriter.WriteEndElement()
                Next
                XmlWriter.WriteEndElement()
            End If

            ' Divetime here holds the surface interval seconds from column 3. A value that cannot
            ' be converted, such as DBNull, becomes 0.
            Try
                Divetime = Convert.ToDouble(LogReader.GetValue(3))
            Catch
                Divetime = 0
            End Try

            XmlWriter.WriteElementString("SURFACETIME", Nothing, Divetime.ToString)

            ' Zip XML: Create profile
            NewProfile.Clear()
            ' Index 1 holds the depth profile and index 2 the second profile. CalcValues must run
            ' before the sample loop reads ProfilePoints, MaxTemp and AvgDepth.
            NewProfile(1) = LogReader.GetValue(20).ToString
            NewProfile(2) = LogReader.GetValue(28).ToString
            NewProfile.CalcValues()

            ' Zip XML: Create data points
            For NID As Long = 0 To NewProfile.ProfilePoints(1) - 1
                XmlWriter.WriteStartElement("SAMPLE", Nothing)
                XmlWriter.WriteElementString("DEPTH", Nothing, XML.NumberToXMLString(NewProfile.GetDepth(NID, True)))
                If NewProfile.MaxTemp(True) > 0 Then
                    XmlWriter.WriteElementString("TEMP", Nothing, XML.NumberToXMLString(NewProfile.GetTemperature(NID, True)))
                End If
                XmlWriter.WriteEndElement()
            Next

            XmlWriter.WriteElementString("MEANDEPTH", Nothing, XML.NumberToXMLString(NewProfile.AvgDepth(True)))
            XmlWriter.WriteEndElement()

            XmlWriter.Flush()
            ' Close releases the file so the zip library can read it when Save runs.
            XmlWriter.Close()

            ' Zip XML: Add file to zip
            ZipFile.AddFile(XMLFile, "")
            XMLFiles.Add(XMLFile)

            z += 1
            ' Progress counts against the number of requested IDs. With 4 IDs, the first written
            ' dive reports 25 and the fourth reports 100.
            BWorker.ReportProgress((z / DiveIDs.Length) * 100, "Export Dives")
        End While
        LogReader.Close()

        ' Entries added with AddFile are read from disk during Save, so the XML files must still
        ' exist at this point. Any save failure is reported together with the target path.
        Try
            ZipFile.Save()
        Catch
            Throw New Exception("File could not be saved to " & m_TempFile)
        End Try


        ' Zip XML: Cleanup temp files
        For Each XMLFile In XMLFiles
            File.Delete(XMLFile)
        Next
    End Sub

    ''' <summary>
    ''' Imports a downloaded zip. Each XML entry is matched to an existing Logbook row by dive date
    ''' and entry time, or becomes a new row. Its fields, extra tanks, coordinates and profile are
    ''' written, and the dataset is saved per dive. The final progress message carries the counts of
    ''' updated and created dives.
    ''' </summary>
    Private Sub ParseDives(ByVal ArrBytes() As Byte)
        Dim ZFile As ZipFile
        Dim XmlFile As String
        Dim XmlDoc As New XmlDocument
        Dim XMLRoot As XmlNode
        Dim XMLProfile As XmlNode
        Dim XMLProfiles As XmlNodeList
        Dim NewTank As XmlNode
        Dim NewTanks As XmlNodeList
        Dim LogText As String
        Dim dtDate As Date
        Dim NewRow As DataRow
        Dim Update As Boolean
        Dim Counter As Integer = 0
        Dim Updated As Integer = 0
        Dim Created As Integer = 0
        Dim NewProfile As New ProfileBuilder
        Dim ci_de As CultureInfo = CultureInfo.CreateSpecificCulture("de-DE")
        Dim Lat As String
        Dim Lon As String
        Dim profileIntervall As Double

        ' First save the zip file
        File.WriteAllBytes(m_TempFile, ArrBytes)
        ZFile = New ZipFile(m_TempFile)

        Try
        'Parse the XML file in the zip file
        For Each XmlFile In ZFile.EntryFileNames
            ' Only entries that resolve to a file inside the extraction folder are processed
            If Not IsInsideFolder(PathOnly(m_TempFile), XmlFile) Then Continue For
            ' Extract the ZIP to AppDataPath and read the XML if file can be extracted
            ZFile(XmlFile).Extract(PathOnly(m_TempFile), ExtractExistingFileAction.OverwriteSilently)
            XmlFile = PathOnly(m_TempFile) & "\" & XmlFile
            ' External entity and DTD resolution is switched off before each file is loaded.
            XmlDoc.XmlResolver = Nothing
            XmlDoc.Load(XmlFile)

            XMLRoot = XmlDoc.SelectSingleNode("OBTAVANSDATA")
            ' DATE is read as day.month.year, the format the export writes. If it cannot be
            ' parsed, the date part becomes Date.MinValue before TIME is combined into it.
            If Date.TryParse(XMLRoot.SelectSingleNode("DATE").InnerText, ci_de, DateTimeStyles.None, dtDate) = False Then
                dtDate = Nothing
            End If
            dtDate = Converter.Format.CombineDateTime(dtDate, XMLRoot.SelectSingleNode("TIME").InnerText)

            ' Load dive from database or create a new one
            Common.LogDB.LoadData(String.Format("SELECT * FROM Logbook WHERE Divedate = #{0}# AND FORMAT([Logbook].[Entrytime], 'hh:mm:ss') = #{1}#", dtDate.ToString("M\/d\/yyyy"), dtDate.ToString("HH:mm:ss")), "Logbook")
            ' The dataset and adapter from this LoadData are kept in locals and handed to
            ' UpdateData at the end of this dive.
            Dim LogSet As DataSet = Common.LogDB.DBDataSet
            With LogSet.Tables(0)
                Dim LogAdapter As OleDb.OleDbDataAdapter = Common.LogDB.DBDataAdapterOle
                ' No match creates a new row with the next ID and a fresh GUID, counted as
                ' created. A match updates the first row found, counted as updated.
                If .Rows.Count = 0 Then
                    NewRow = .NewRow
                    Update = False
                    NewRow.Item("ID") = Common.LogDB.GetNextID("Logbook")
                    NewRow.Item("UUID") = System.Guid.NewGuid
                    Created += 1
                Else
                    NewRow = .Rows.Item(0)
                    Update = True
                    Updated += 1
                End If

                ' Set Divedate
                NewRow.Item("Divedate") = dtDate.ToShortDateString
                NewRow.Item("Entrytime") = Converter.Format.ToShortTimeString(dtDate)
                NewRow.Item("Computer") = XML.GetXMLValue(XMLRoot.SelectSingleNode("COMPUTERMODEL"), XML.NodeType.TypeString)

                ' Set Divetime, Depth and Surface interval
                NewRow.Item("Divetime") = XML.GetXMLValue(XMLRoot.SelectSingleNode("DIVETIMESEC"), XML.NodeType.TypeDouble) / 60
                ' SURFACETIME is whole seconds. 5400 becomes a TimeSpan of 1:30 before it is
                ' formatted as a surface interval.
                NewRow.Item("Surfint") = Converter.Format.ToSurfaceInterval(New TimeSpan(0, 0, XML.GetXMLValue(XMLRoot.SelectSingleNode("SURFACETIME"), XML.NodeType.TypeDouble)))
                NewRow.Item("Depth") = XML.GetXMLValue(XMLRoot.SelectSingleNode("MAXDEPTH"), XML.NodeType.TypeDouble)

                ' Set Weather Airtemp, Watertemp, Buddy, Boat, Weight, Comments
                NewRow.Item("Weather") = XML.GetXMLValue(XMLRoot.SelectSingleNode("WEATHER"), XML.NodeType.TypeString)
                NewRow.Item("Airtemp") = XML.GetXMLValue(XMLRoot.SelectSingleNode("AIRTEMP"), XML.NodeType.TypeDouble)
                NewRow.Item("Watertemp") = XML.GetXMLValue(XMLRoot.SelectSingleNode("WATERTEMPMAXDEPTH"), XML.NodeType.TypeDouble)
                NewRow.Item("Buddy") = XML.GetXMLValue(XMLRoot.SelectSingleNode("PARTNER"), XML.NodeType.TypeString)
                NewRow.Item("Boat") = XML.GetXMLValue(XMLRoot.SelectSingleNode("BOATNAME"), XML.NodeType.TypeString)
                NewRow.Item("Tanksize") = XML.GetXMLValue(XMLRoot.SelectSingleNode("CYLINDERSIZE"), XML.NodeType.TypeDouble)
                NewRow.Item("DblTank") = Converter.Format.ToBoolean(XML.GetXMLValue(XMLRoot.SelectSingleNode("DBLTANK"), XML.NodeType.TypeInteger))
                NewRow.Item("PresS") = XML.GetXMLValue(XMLRoot.SelectSingleNode("CYLINDERSTARTPRESSURE"), XML.NodeType.TypeDouble)
                NewRow.Item("PresE") = XML.GetXMLValue(XMLRoot.SelectSingleNode("CYLINDERENDPRESSURE"), XML.NodeType.TypeDouble)
                NewRow.Item("PresW") = XML.GetXMLValue(XMLRoot.SelectSingleNode("WORKINGPRESSURE"), XML.NodeType.TypeDouble)


                NewRow.Item("O2") = XML.GetXMLValue(XMLRoot.SelectSingleNode("O2PCT"), XML.NodeType.TypeDouble)
                NewRow.Item("He") = XML.GetXMLValue(XMLRoot.SelectSingleNode("HEPCT"), XML.NodeType.TypeDouble)

                NewRow.Item("Weight") = XML.GetXMLValue(XMLRoot.SelectSingleNode("WEIGHT"), XML.NodeType.TypeDouble)
                NewRow.Item("Comments") = XML.GetXMLValue(XMLRoot.SelectSingleNode("LOGNOTES"), XML.NodeType.TypeString)
                LogText = XML.GetXMLValue(XMLRoot.SelectSingleNode("LOCATION"), XML.NodeType.TypeString)

                ' Set Country City Location
                If LogText.Contains(m_LocSeperator) Then
                    NewRow.Item("Country") = LogText.Substring(0, LogText.IndexOf(m_LocSeperator))
                    NewRow.Item("City") = LogText.Substring(LogText.IndexOf(m_LocSeperator) + m_LocSeperator.Length)
                Else
                    NewRow.Item("Country") = LogText
                End If
                NewRow.Item("Place") = XML.GetXMLValue(XMLRoot.SelectSingleNode("SITE"), XML.NodeType.TypeString)

                ' Set Visibility
                LogText = XML.GetXMLValue(XMLRoot.SelectSingleNode("WATERVIZIBILITY"), XML.NodeType.TypeString)
                ' Visibility text is mapped back to its index through the same array the export
                ' uses. Text that matches none of the first four entries leaves the column
                ' unchanged.
                Select Case LogText
                    Case ArrVisibility(0) 'Excellent
                        NewRow.Item("Visibility") = 0
                    Case ArrVisibility(1) 'Good
                        NewRow.Item("Visibility") = 1
                    Case ArrVisibility(2) 'Fair
                        NewRow.Item("Visibility") = 2
                    Case ArrVisibility(3) 'Poor
                        NewRow.Item("Visibility") = 3
                End Select

                ' Set Tanktyp
                LogText = XML.GetXMLValue(XMLRoot.SelectSingleNode("CYLINDERDESCRIPTION"), XML.NodeType.TypeString)
                ' The tank description is mapped back the same way. Unknown text leaves Tanktype
                ' unchanged.
                Select Case LogText
                    Case ArrTank(0)
                        NewRow.Item("Tanktype") = 0
                    Case ArrTank(1)
                        NewRow.Item("Tanktype") = 1
                    Case ArrTank(2)
                        NewRow.Item("Tanktype") = 2
                    Case ArrTank(3)
                        NewRow.Item("Tanktype") = 3
                End Select

                'Parse additional Tanks if any found
                NewTanks = XMLRoot.SelectNodes("ADDITIONALTANKS/TANK")
                ' Existing tanks are replaced only when the file lists extra tanks. Deleting them
                ' first on an update keeps a re-import from doubling them. Without
                ' ADDITIONALTANKS, an updated dive keeps its stored tanks.
                If NewTanks.Count > 0 Then
                    Dim TankIndex As Integer = 1
                    Dim NewTankObj As Tank
                    If Update Then
                        Common.LogDB.SQLQuery("DELETE FROM Tank WHERE LogID=" & NewRow.Item("ID"))
                    End If
                    For Each NewTank In NewTanks
                        ' Tanks are numbered from 1 in document order.
                        NewTankObj = New Tank(TankIndex)
                        NewTankObj.Tanksize = XML.GetXMLValue(NewTank.SelectSingleNode("CYLINDERSIZE"), XML.NodeType.TypeDouble)
                        NewTankObj.DblTank = Converter.Format.ToBoolean(XML.GetXMLValue(NewTank.SelectSingleNode("DBLTANK"), XML.NodeType.TypeInteger))
                        NewTankObj.PresS = XML.GetXMLValue(NewTank.SelectSingleNode("CYLINDERSTARTPRESSURE"), XML.NodeType.TypeDouble)
                        NewTankObj.PresE = XML.GetXMLValue(NewTank.SelectSingleNode("CYLINDERENDPRESSURE"), XML.NodeType.TypeDouble)
                        NewTankObj.PresW = XML.GetXMLValue(NewTank.SelectSingleNode("WORKINGPRESSURE"), XML.NodeType.TypeDouble)
                        NewTankObj.O2 = XML.GetXMLValue(NewTank.SelectSingleNode("O2PCT"), XML.NodeType.TypeDouble)
                        NewTankObj.He = XML.GetXMLValue(NewTank.SelectSingleNode("HEPCT"), XML.NodeType.TypeDouble)
                        LogText = XML.GetXMLValue(NewTank.SelectSingleNode("CYLINDERDESCRIPTION"), XML.NodeType.TypeString)
                        Select Case LogText
                            Case ArrTank(0)
                                NewTankObj.Tanktype = 0
                            Case ArrTank(1)
                                NewTankObj.Tanktype = 1
                            Case ArrTank(2)
                                NewTankObj.Tanktype = 2
                            Case ArrTank(3)
                                NewTankObj.Tanktype = 3
                        End Select
                        AddTankToTable(NewRow.Item("ID"), NewTankObj)
                        TankIndex += 1
                    Next
                End If

                ' Set Longitude and Lattitude
                Lat = XML.GetXMLValue(XMLRoot.SelectSingleNode("LAT"), XML.NodeType.TypeString)
                Lon = XML.GetXMLValue(XMLRoot.SelectSingleNode("LNG"), XML.NodeType.TypeString)
                ' The coordinate strings are passed as read, including empty ones when LAT or LNG
                ' is missing.
                ParseLatLon(NewRow, Lat, Lon)

                ' Parse profile
                NewProfile.Clear()
                NewProfile.Interval = XML.GetXMLValue(XMLRoot.SelectSingleNode("SAMPLEINTERVAL"), XML.NodeType.TypeDouble)
                XMLProfiles = XMLRoot.SelectNodes("SAMPLE")
                ' profileIntervall carries the last temperature seen. A SAMPLE without TEMP
                ' repeats the previous value, and samples before the first TEMP get 0, so both
                ' profiles keep the same number of points.
                profileIntervall = 0
                If XMLProfiles.Count > 0 Then
                    For Each XMLProfile In XMLProfiles
                        NewProfile.Append1(XML.GetXMLValue(XMLProfile.SelectSingleNode("DEPTH"), XML.NodeType.TypeDouble))
                        If XML.NodeExists(XMLProfile, "TEMP") Then
                            profileIntervall = XML.GetXMLValue(XMLProfile.SelectSingleNode("TEMP"), XML.NodeType.TypeDouble)
                        End If
                        NewProfile.Append2(profileIntervall)
                    Next

                    ' The interval and profiles are stored only when there are samples. A file
                    ' without any SAMPLE leaves an updated row's profile as it was.
                    NewRow.Item("ProfileInt") = NewProfile.Interval
                    NewRow.Item("Profile") = NewProfile(1)

                    ' Profile2 is written only when the temperature series is not empty, so an
                    ' empty series never overwrites a stored one.
                    If Not NewProfile.IsEmptyProfile(2) Then
                        NewRow.Item("Profile2") = NewProfile(2)
                    End If
                End If

                ' Set 'updated by obtavans', add to dataset and update the DB
                NewRow.Item("Updated") = DateTime.UtcNow
                If Not Update Then
                    ' Only new rows get a number, one past Info.LastDive. Updated rows keep their
                    ' own number.
                    NewRow.Item("Number") = Info.LastDive + 1
                    .Rows.Add(NewRow)
                End If
                ' Each dive is saved on its own, so dives already written stay in the database if
                ' a later entry throws.
                Common.LogDB.UpdateData(LogSet, "Logbook", LogAdapter)
            End With
            ' Delete the old xml file
            File.Delete(XmlFile)
            Counter += 1
            ' Progress is measured against all entries in the archive. With 5 entries, the second
            ' processed dive reports 40.
            BWorker.ReportProgress((Counter / ZFile.EntryFileNames.Count) * 100, "Import Dives")
        Next
        Finally
            ZFile.Dispose()
        End Try
        ZFile = Nothing
        File.Delete(m_TempFile)
        BWorker.ReportProgress(100, Common.lngDLL.LoadText(21127, Updated.ToString, Created.ToString))
    End Sub

    ''' <summary>
    ''' Resolves FileName against the base folder and checks that the result still lies under it.
    ''' The separator is appended first so that a base of "C:\data" cannot match "C:\data2\x.xml".
    ''' For example, "..\x.xml" under "C:\data\" resolves to "C:\x.xml" and gives False. The
    ''' comparison ignores case.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal BaseFolder As String, ByVal FileName As String) As Boolean
        If String.IsNullOrEmpty(BaseFolder) Then BaseFolder = "."
        Dim FullBase As String = Path.GetFullPath(BaseFolder)
        If Not FullBase.EndsWith(Path.DirectorySeparatorChar.ToString) Then FullBase &= Path.DirectorySeparatorChar
        Dim FullFile As String = Path.GetFullPath(Path.Combine(FullBase, FileName))
        Return FullFile.StartsWith(FullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Each marker element becomes a Place named by its tplatz attribute, with lat and lng
    ''' converted from decimal degrees into the WG84 string form that Place stores. This is the
    ''' reverse of the WG84ToDouble conversion used on export.
    ''' </summary>
    Private Sub ParseSearchResult(ByVal Result As String)
        Dim Place As Place
        Dim XmlDoc As New XmlDocument
        Dim Markers As XmlNodeList
        Dim XmlNode As XmlNode

        m_PlaceList.Clear()

        XmlDoc.XmlResolver = Nothing
        XmlDoc.LoadXml(Result)
        Markers = XmlDoc.SelectNodes("markers/marker")

        For Each XmlNode In Markers
            Place = New Place(CStr(XML.GetXMLValue(XmlNode.Attributes("tplatz"), XML.NodeType.TypeString)))
            Place.Lat = DoubleToWG84(CDbl(XML.GetXMLValue(XmlNode.Attributes("lat"), XML.NodeType.TypeDouble)), eCoordinateType.Latitude)
            Place.Lon = DoubleToWG84(CDbl(XML.GetXMLValue(XmlNode.Attributes("lng"), XML.NodeType.TypeDouble)), eCoordinateType.Longitude)
            m_PlaceList.Add(Place)
        Next
    End Sub

    ''' <summary>
    ''' Returns the localized login error text when Login is not "succeeded", and empty text
    ''' otherwise. An empty return is what DoWork treats as success.
    ''' </summary>
    Private Function ContainsError(ByVal xmlDoc As XmlDocument) As String
        If xmlDoc.GetElementsByTagName("Login").Item(0).InnerText <> "succeeded" Then
            Return Common.lngDLL.LoadText(21502)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' A new collection is built for every job, so the "ids" field added for DownloadDives never
    ''' carries over to a later request.
    ''' </summary>
    Private Function GetCredentials() As Specialized.NameValueCollection
        Dim creds As New Specialized.NameValueCollection From {
            {"user", m_Username},
            {"pass", m_Password}
        }
        Return creds
    End Function

    ''' <summary>
    ''' Reads fixed-width samples of 12 characters each, taking the first 5 as hundredths. A
    ''' 24-character string gives 2 samples, and a sample starting "01234" gives 12.34. Single.Parse
    ''' uses the current culture.
    ''' </summary>
    Private Function GetDepthSamples(ByVal profileString As String) As Single()
        Dim numberOfSamples As Integer = CInt(profileString.Length / 12)
        Dim ret(numberOfSamples - 1) As Single
        For i As Integer = 0 To numberOfSamples - 1
            ret(i) = Single.Parse(profileString.Substring(i * 12, 12).Substring(0, 5))
            ret(i) = ret(i) / 100
        Next

        Return ret
    End Function

#Region "BackgroundWorker"

    ''' <summary>
    ''' Runs on the worker thread. Each branch catches its own exceptions and puts the message into
    ''' e.Result, so RunWorkerCompleted tells success from failure by e.Result alone.
    ''' </summary>
    Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles BWorker.DoWork
        Dim xDoc As New XmlDocument
        Dim creds As Specialized.NameValueCollection = GetCredentials()
        Dim ret As String
        Dim b() As Byte

        ' WebC.Encoding governs the strings WebClient decodes itself, such as DownloadString in
        ' the search branch. The byte reply in the list branch is decoded separately with
        ' Encoding.Default.
        WebC.Encoding = Encoding.UTF8
        WebC.Headers.Add("user-agent", m_UserAgent)

        Select Case Command
            Case "DownloadList"
                BWorker.ReportProgress(0, "Download Dive List")

                Try
                    xDoc.XmlResolver = Nothing
                    xDoc.LoadXml(Encoding.Default.GetString(WebC.UploadValues(New Uri(AvailableDivesUrl), "POST", creds)))
                    ' A login failure becomes the result text and the list is left unparsed. On
                    ' success the result is empty text.
                    e.Result = ContainsError(xDoc)
                    If e.Result = "" Then
                        ParseDiveList(xDoc)
                    End If
                Catch ex As Exception
                    e.Result = ex.Message
                End Try
            Case "DownloadDives"
                BWorker.ReportProgress(0, "Download Dives")
                ' The comma-separated ID text from DownloadDives is sent as the "ids" field
                ' alongside user and pass.
                ret = e.Argument.ToString
                creds.Add("ids", ret)
                Try
                    b = WebC.UploadValues(New Uri(ExportUrl), "POST", creds)
                    ParseDives(b)
                Catch ex As Exception
                    e.Result = ex.Message
                End Try

            Case "UploadDives"
                ' The argument is the List(Of Integer) given to UploadDives.
                Dim DiveIDs As List(Of Integer) = CType(e.Argument, List(Of Integer))
                Try
                    SendToObtavans(DiveIDs.ToArray)
                Catch ex As Exception
                    e.Result = ex.Message
                End Try
            Case "SearchSpot"
                Try
                    ' The argument already holds either "search=..." or
                    ' "lat=...&lng=...&radius=...", built by the matching SearchPlace overload.
                    ret = "https://www.obtavans.de/mapsearch_divespots.php?" & e.Argument.ToString
                    ret = WebC.DownloadString(ret)
                    ParseSearchResult(ret)
                Catch ex As Exception
                    e.Result = ex.Message
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' The three start-of-job messages pass True as the last argument. Every other state, including
    ''' export and import progress and the final result text, passes False. These strings must match
    ''' the texts given to ReportProgress exactly.
    ''' </summary>
    Private Sub BWorker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        Select Case e.UserState.ToString
            Case "Download Dive List", "Upload Dives", "Download Dives"
                EventProgressChanged(e.ProgressPercentage, e.UserState.ToString, True)
            Case Else
                EventProgressChanged(e.ProgressPercentage, e.UserState.ToString, False)
        End Select
    End Sub

    Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        ' A Result that ToNormalString turns into empty text counts as success. The list branch
        ' sets it to empty text on success, and the other branches leave it unset. Success is then
        ' routed by Command, and any message is raised as an error.
        If Converter.Format.ToNormalString(e.Result) = "" Then
            Select Case Command
                Case "DownloadList"
                    EventDiveListComplete(Command)
                Case "SearchSpot"
                    RaiseEvent SearchComplete()
                Case Else
                    EventTransferComplete()
            End Select
        Else
            EventErrorOccurred(e.Result.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Raises transfer completion whatever Result holds.
    ''' </summary>
    Protected Overrides Sub AsyncComplete(Result As String)
        EventTransferComplete()
    End Sub
#End Region

End Class
End Namespace
