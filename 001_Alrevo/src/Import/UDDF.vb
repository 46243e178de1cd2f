' Reads UDDF dive-log XML files and turns their dives into logbook entries. CreatePreview loads
' each file in m_ImportFiles and lists one display name per dive. Import walks the same files,
' repetition groups and dives in the same order, so a running dive index can be matched against
' the preview positions the user selected in m_PreviewListSel. For each chosen dive, Import
' collects header data, resolves gas mixes against the file's gas definitions, and feeds the
' waypoint samples into a ProfileBuilder. It then adds the finished Dive to the list and/or table
' and raises ImportProgress.
Imports System.IO
Imports System.Windows
Imports System.Xml

Namespace Alrevo.Import
''' <summary>
''' UDDF importer built on ImportBase. It relies on the base class for the file list, the preview
''' selection, the AddToList and AddToTable switches, dive numbering and table insertion.
''' </summary>
Public Class UDDF
    Inherits ImportBase

    ''' <summary>
    ''' Raised once per imported dive. ImportNr is the running dive index across all files, AsNr is
    ''' the value returned by AddDiveToTable, and CurCount and Count give progress against the
    ''' file's total.
    ''' </summary>
    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
    ''' <summary>
    ''' Step in seconds for resampling waypoints onto a fixed grid. The constructor sets it to 10.
    ''' </summary>
    Private m_InterpolInterval As Integer

    Public Enum UnitTypes
        Unknown
        Metric
        Imperial
    End Enum

    ''' <summary>
    ''' Import resets this to Metric for every file and never changes it afterwards.
    ''' </summary>
    Private m_Units As UnitTypes = UnitTypes.Metric

    ''' <summary>
    ''' Filled per file from the generator block and then overwritten by the diver's dive-computer
    ''' entry when one exists. Import compares the model against fixed strings to pick sample timing
    ''' and setpoint scaling.
    ''' </summary>
    Private m_DeviceVendor As String = ""
    Private m_DeviceModel As String = ""
    Private m_DeviceVersion As String = ""

#Region "Properties"

    Public Property InterpolInterval As Integer
        Get
            Return m_InterpolInterval
        End Get
        Set(value As Integer)
            m_InterpolInterval = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the unit enum as its numeric value: Unknown 0, Metric 1, Imperial 2.
    ''' </summary>
    Public ReadOnly Property Units As String
        Get
            Return CInt(m_Units)
        End Get
    End Property

    Public ReadOnly Property DeviceVendor As String
        Get
            Return m_DeviceVendor
        End Get
    End Property

    Public ReadOnly Property DeviceModel As String
        Get
            Return m_DeviceModel
        End Get
    End Property

    Public ReadOnly Property DeviceVersion As String
        Get
            Return m_DeviceVersion
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Pre-selects the default folder by probing the drives and starts with a 10-second
    ''' interpolation step.
    ''' </summary>
    Public Sub New()
        m_DefaultPath = GetDR5Path()
        m_InterpolInterval = 10
    End Sub

    ''' <summary>
    ''' Returns the first logical drive that has a "logbook" folder at its root, or an empty string
    ''' if none does. Drive strings such as "C:\" already end in a separator, so plain concatenation
    ''' gives "C:\logbook".
    ''' </summary>
    Function GetDR5Path() As String
        Dim strpath As String
        For Each strDrive In Directory.GetLogicalDrives()
            If Directory.Exists(strDrive & "logbook") Then
                strpath = strDrive & "logbook"
                Return strpath
            End If
        Next
        strpath = ""
        Return strpath
    End Function

    ''' <summary>
    ''' Builds m_PreviewList with one entry per dive element, in file order, then repetition-group
    ''' order, then dive order. Import counts dives in the same order, so the preview positions stay
    ''' aligned with what it imports.
    ''' </summary>
    Public Overrides Sub CreatePreview()
        Dim xmlDoc As New XmlDocument

        ClearPreview()
        Dim uddfversion As System.Version

        For i = 0 To UBound(m_ImportFiles)
            m_ImportFile = m_ImportFiles(i)

            ' The default namespace declaration is cut out of the raw text before parsing, so that
            ' unprefixed XPath such as "/uddf" and "uddf/profiledata" matches the elements. A
            ' namespaced document would otherwise need a namespace manager for every query.
            Try
                ' Zur Sicherheit versuche ich den Exeption Handler zu umgehen
                Dim t As String = IO.File.ReadAllText(m_ImportFile)
                If t.Contains("xmlns=") Then
                    Dim n As Integer = t.IndexOf("xmlns=""")
                    Dim m As Integer = t.IndexOf("""", n + 7)
                    ' n points at the x of xmlns=", and the search for the closing quote starts 7
                    ' characters later, just past the opening quote. For xmlns="abc" at index 0,
                    ' the closing quote is at 10, so 11 characters are removed, exactly the whole
                    ' attribute.
                    t = t.Remove(n, m - n + 1)
                    ' With XmlResolver set to Nothing, no external DTDs or entities are fetched
                    ' while parsing.
                    xmlDoc.XmlResolver = Nothing
                    xmlDoc.LoadXml(t)

                Else
                    xmlDoc.XmlResolver = Nothing
                    xmlDoc.Load(m_ImportFile)
                End If
            Catch ex As Exception

                ' ---------- Error: Die XML-Datei ist beschädigt ------------
                Dim fsread As New StreamReader(m_ImportFile, System.Text.Encoding.Default)
                Dim fswrite As StreamWriter = Nothing
                Try
                m_ImportFile = Tools.File.PathOnly(m_ImportFile) & "\" & Tools.File.FileOnly(m_ImportFile, True) & ".tmp"
                fswrite = New StreamWriter(m_ImportFile, False, System.Text.Encoding.UTF8)
                fswrite.Write(fsread.ReadToEnd)
                Finally
                    ' Both streams are closed even if the copy fails, so the .tmp file is not left
                    ' locked for the retry below.
                    fsread.Close()
                    If fswrite IsNot Nothing Then fswrite.Close()
                End Try

                Try
                    ' Zur Sicherheit versuche ich den Exeption Handler zu umgehen
                    Dim t As String = IO.File.ReadAllText(m_ImportFile)
                    If t.Contains("xmlns=") Then
                        Dim n As Integer = t.IndexOf("xmlns=""")
                        Dim m As Integer = t.IndexOf("""", n + 7)
                        t = t.Remove(n, m - n + 1)
                        xmlDoc.XmlResolver = Nothing
                        xmlDoc.LoadXml(t)

                    Else
                        xmlDoc.XmlResolver = Nothing
                        xmlDoc.Load(m_ImportFile)
                    End If
                Catch ex2 As Exception
                    ' ---------- Error: Die XML-Datei ist beschädigt ------------
                    MessageBox.Show("Error loading UDDF file!" & vbNewLine & ex2.Message, "UDDF Import", MessageBoxButton.OK, MessageBoxImage.Error)
                    ' If the re-encoded copy also fails to parse, the error is shown once and
                    ' every remaining file is skipped.
                    Exit For
                End Try
            End Try

            ' The version comes from the root's version attribute and decides between the 3.x
            ' layout (informationbeforedive, datetime) and the older date/time layout.
            uddfversion = New System.Version(Converter.XML.GetXMLValue(xmlDoc.SelectSingleNode("/uddf").Attributes("version"), Converter.XML.NodeType.TypeString))

            Dim xmlRepetitions As XmlNodeList = xmlDoc.SelectNodes("uddf/profiledata/repetitiongroup")
            For Each Repetitiongroup As XmlNode In xmlRepetitions
                Dim xmlDives As XmlNodeList = Repetitiongroup.SelectNodes("dive")
                For Each xmlDive As XmlNode In xmlDives
                    Dim previewName As String
                    ' For 3.0 and later, a dive with a parseable datetime is shown by its local
                    ' date and time, prefixed with its dive number when one exists, for example
                    ' "12 - 01.06.2020 10:30:00". In every other case the dive's id attribute is
                    ' used.
                    If uddfversion >= New System.Version(3, 0, 0) Then
                        If Converter.XML.NodeExists(xmlDive, "informationbeforedive") Then
                            Dim diveDateTime As DateTimeOffset
                            If DateTimeOffset.TryParse(Converter.XML.GetXMLValue(xmlDive.SelectSingleNode("informationbeforedive/datetime"), Converter.XML.NodeType.TypeString), diveDateTime) Then

                                ' DateTime drops the offset and keeps the clock time as written in
                                ' the file.
                                previewName = diveDateTime.DateTime.ToString

                                If Converter.XML.NodeExists(xmlDive, "informationbeforedive/divenumber") Then
                                    previewName = Converter.XML.GetXMLValue(xmlDive.SelectSingleNode("informationbeforedive/divenumber"), Converter.XML.NodeType.TypeString) & " - " & previewName
                                End If
                            Else
                                previewName = Converter.XML.GetXMLValue(xmlDive.Attributes("id"), Converter.XML.NodeType.TypeString)
                            End If
                        Else
                            previewName = Converter.XML.GetXMLValue(xmlDive.Attributes("id"), Converter.XML.NodeType.TypeString)
                        End If
                    Else
                        previewName = Converter.XML.GetXMLValue(xmlDive.Attributes("id"), Converter.XML.NodeType.TypeString)
                    End If
                    '' ------------------------------------------------------------------------------------------

                    m_PreviewList.Add(previewName)
                Next
            Next

            ' ------------------------------------------------------------------------------------------

        Next

    End Sub

    ''' <summary>
    ''' Imports every dive, or only the selected ones, from all files. For each file it loads the
    ''' XML, reads the device information, builds the gas-mix dictionary, then converts each dive's
    ''' header and samples into a Logbook.Dive. The dive is added to m_DiveList and/or the dive
    ''' table according to the base-class switches.
    ''' </summary>
    Public Overrides Sub Import()

        Dim iCount As Integer
        Dim i As Integer
        Dim ii As Integer

        Dim xmlAttrNode As XmlNode
        Dim xmlRepetitions As XmlNodeList
        Dim xmlDives As XmlNodeList
        Dim xmlDiveNode As XmlNode
        Dim xmlDiveTmp As XmlNodeList
        Dim uddfversion As System.Version
        Dim TmpDate As Date

        Dim dive As Logbook.Dive
        Dim profilebuilder As New Logbook.ProfileBuilder

        Dim uddfKey As String

        Dim xmlDoc As New XmlDocument
        Dim tmp As String
        Dim n As Integer
        Dim max As Integer
        Dim divetime1 As Double
        Dim depth1 As Double
        Dim depth2 As Double
        Dim depth As Single
        Dim t As Double
        Dim tstart As Integer
        Dim tslm As Integer
        Dim tlm As Integer
        Dim pressTank As Single
        Dim tempWater As Single
        Dim ndlTime As Single
        Dim decoTime As Single
        Dim decoDepth As Single
        Dim cns As Single
        Dim otu As Single
        Dim setpo2 As Single
        Dim heading As Single
        Dim tanknr As Integer
        Dim isrebreather As Boolean

        ' DictTanksGlobal maps the mix ids from gasdefinitions for one file. DictTanksLocal holds
        ' only the mixes that the current dive's samples switch to, numbered in the order they
        ' first appear.
        Dim DictTanksGlobal As New Dictionary(Of String, Logbook.Tank)
        Dim DictTanksLocal As New Dictionary(Of String, Logbook.Tank)

        iCount = 0
        ' i starts at 1 and counts every dive element across all files, selected or not, so i - 1
        ' is the dive's position in the preview list.
        i = 1
        ClearDives()

        For ii = 0 To UBound(m_ImportFiles)

            m_ImportFile = m_ImportFiles(ii)

            ' XML-Datei laden
            tmp = File.ReadAllText(m_ImportFile)
            ' Same namespace stripping as in CreatePreview, so the unprefixed XPath queries below
            ' match. Unlike CreatePreview, there is no re-encoding fallback here.
            If tmp.Contains("xmlns=") Then
                Dim nsStart As Integer = tmp.IndexOf("xmlns=""")
                Dim nsEnd As Integer = tmp.IndexOf("""", nsStart + 7)
                tmp = tmp.Remove(nsStart, nsEnd - nsStart + 1)
                xmlDoc.XmlResolver = Nothing
                xmlDoc.LoadXml(tmp)

            Else
                xmlDoc.XmlResolver = Nothing
                xmlDoc.Load(m_ImportFile)
            End If

            m_DeviceVendor = ""

            uddfversion = New System.Version(Converter.XML.GetXMLValue(xmlDoc.SelectSingleNode("/uddf").Attributes("version"), Converter.XML.NodeType.TypeString))

            ' Total used for progress reporting. With ImportAll it is the number of dive elements
            ' in this file; otherwise it is the size of the selection across all files.
            If m_ImportAll Then
                max = xmlDoc.GetElementsByTagName("dive").Count
            Else
                max = m_PreviewListSel.Count
            End If

            ' Einheiten auslesen
            m_Units = UnitTypes.Metric

            ' Tauchcomputer auslesen
            xmlAttrNode = xmlDoc.SelectSingleNode("/uddf/generator")
            If xmlAttrNode IsNot Nothing Then
                m_DeviceVendor = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("manufacturer/name"), Converter.XML.NodeType.TypeString)
                m_DeviceModel = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("name"), Converter.XML.NodeType.TypeString)
                m_DeviceVersion = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("version"), Converter.XML.NodeType.TypeString)
                ' Version 3 files carry one datetime string. Older files split the date into year,
                ' month and day elements.
                If uddfversion >= New System.Version(3, 0, 0) Then
                    ' uddf 3.0 format
                    Date.TryParse(Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("datetime"), Converter.XML.NodeType.TypeString), TmpDate)
                Else
                    ' uddf 2.2 format
                    TmpDate = New Date(Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("date/year"), Converter.XML.NodeType.TypeInteger), Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("date/month"), Converter.XML.NodeType.TypeInteger), Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("date/day"), Converter.XML.NodeType.TypeInteger))
                End If
            End If

            ' When the diver's equipment lists a dive computer, its name and model replace the
            ' values taken from the generator block.
            xmlAttrNode = xmlDoc.SelectSingleNode("/uddf/diver/owner/equipment/divecomputer")
            If xmlAttrNode IsNot Nothing Then
                m_DeviceVendor = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("name"), Converter.XML.NodeType.TypeString)
                m_DeviceModel = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("model"), Converter.XML.NodeType.TypeString)
            End If

            ' Global: GaseList
            DictTanksGlobal.Clear()
            xmlDiveTmp = xmlDoc.SelectNodes("uddf/gasdefinitions/mix")

            For Each xmlAttrNode In xmlDiveTmp
                uddfKey = Converter.XML.GetXMLValue(xmlAttrNode.Attributes("id"), Converter.XML.NodeType.TypeString)
                ' When an id appears twice, only the first definition is kept. Each mix gets its
                ' insertion index as its initial ID, and the o2 and he fractions are scaled to
                ' percent, so 0.32 becomes 32.
                If Not DictTanksGlobal.ContainsKey(uddfKey) Then

                    DictTanksGlobal.Add(uddfKey, New Logbook.Tank(DictTanksGlobal.Count, Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("name"), Converter.XML.NodeType.TypeString), Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("o2"), Converter.XML.NodeType.TypeDouble) * 100, Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("he"), Converter.XML.NodeType.TypeDouble) * 100))
                End If
            Next

            xmlRepetitions = xmlDoc.SelectNodes("uddf/profiledata/repetitiongroup")

            For Each Repetitiongroup As XmlNode In xmlRepetitions

                xmlDives = Repetitiongroup.SelectNodes("dive")

                For Each xmlDiveNode In xmlDives

                    ' nur ausgewählte Tauchgänge übernehmen
                    If (m_PreviewListSel.Contains(i - 1)) Or m_ImportAll Then

                        ' Add new Dive
                        dive = New Logbook.Dive
                        ' Numbers continue from the highest existing dive number, so each imported
                        ' dive gets the next consecutive number.
                        n = GetLastDiveNumber() + 1
                        dive.Number = n
                        dive.Computer = m_DeviceModel

                        ' Einzelner Tauchgang ---------------------------------------------------------------------------

                        ' --- Time, Date ---
                        If uddfversion >= New Version(3, 0, 0) Then
                            Dim diveDateTime As DateTimeOffset
                            ' If parsing fails, TryParse leaves diveDateTime at its default value,
                            ' and that value flows into Entrytime and Divedate.
                            DateTimeOffset.TryParse(Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("informationbeforedive/datetime"), Converter.XML.NodeType.TypeString), diveDateTime)
                            TmpDate = diveDateTime.DateTime
                            dive.Entrytime = Converter.Format.ToEntrytime(TmpDate)
                        Else
                            If (xmlDiveNode.SelectSingleNode("date/year") IsNot Nothing) Then
                                TmpDate = New Date(Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("date/year"), Converter.XML.NodeType.TypeInteger), Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("date/month"), Converter.XML.NodeType.TypeInteger), Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("date/day"), Converter.XML.NodeType.TypeInteger), Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("time/hour"), Converter.XML.NodeType.TypeInteger), Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("time/minute"), Converter.XML.NodeType.TypeInteger), 0)
                                dive.Entrytime = Converter.Format.ToEntrytime(TmpDate)
                            End If
                        End If

                        dive.Divedate = TmpDate.ToShortDateString

                        If uddfversion >= New Version(3, 0, 0) Then

                            ' --- Notes ---
                            If Converter.XML.NodeExists(xmlDiveNode, "informationafterdive/notes") Then

                                Dim xmlNotes As XmlNodeList

                                dive.Comments = ""
                                ' Each child of notes becomes one paragraph, separated by a blank
                                ' line. The TrimEnd below removes the trailing CR and LF
                                ' characters left by the last separator.
                                xmlNotes = xmlDiveNode.SelectSingleNode("informationafterdive/notes").ChildNodes
                                For Each xmlAttrNode In xmlNotes
                                    dive.Comments &= xmlAttrNode.InnerText & vbNewLine & vbNewLine
                                Next
                                dive.Comments = dive.Comments.TrimEnd(vbNewLine.ToCharArray)
                            End If

                            ' --- Altitude ---
                            If Converter.XML.NodeExists(xmlDiveNode, "informationbeforedive/altitude") Then
                                dive.Altitude = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("informationbeforedive/altitude"), Converter.XML.NodeType.TypeDouble)
                            End If

                            ' --- Air temp ---
                            If Converter.XML.NodeExists(xmlDiveNode, "informationbeforedive/airtemperature") Then
                                dive.Airtemp = Calculations.Units.KelvinToCelsius(Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("informationbeforedive/airtemperature"), Converter.XML.NodeType.TypeDouble))
                            End If

                            ' surfaceinterval
                            If Converter.XML.NodeExists(xmlDiveNode, "informationbeforedive/surfaceintervalbeforedive/passedtime") Then
                                ' passedtime is given in seconds and is turned into a TimeSpan
                                ' before formatting.
                                dive.Surfint = Converter.Format.ToSurfaceInterval(TimeSpan.FromSeconds(Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("informationbeforedive/surfaceintervalbeforedive/passedtime"), Converter.XML.NodeType.TypeDouble)))
                            End If

                            ' tank
                            If Converter.XML.NodeExists(xmlDiveNode, "tankdata") Then

                                ' Global: GasList
                                If Converter.XML.NodeExists(xmlDiveNode, "tankdata/link") Then
                                    ' When tankdata links to a gas mix, its volume and pressures
                                    ' are written onto that mix's entry, with pressures divided by
                                    ' 100000 (pascal to bar). They reach the dive only if the
                                    ' samples later switch to that mix, through DictTanksLocal.
                                    uddfKey = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("tankdata/link").Attributes("ref"), Converter.XML.NodeType.TypeString)
                                    If DictTanksGlobal.ContainsKey(uddfKey) Then
                                        DictTanksGlobal(uddfKey).Tanksize = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("tankdata/tankvolume"), Converter.XML.NodeType.TypeDouble)
                                        DictTanksGlobal(uddfKey).PresS = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("tankdata/tankpressurebegin"), Converter.XML.NodeType.TypeDouble) / 100000
                                        DictTanksGlobal(uddfKey).PresE = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("tankdata/tankpressureend"), Converter.XML.NodeType.TypeDouble) / 100000
                                    End If
                                Else
                                    If Converter.XML.NodeExists(xmlDiveNode, "tankdata/tankvolume") Then
                                        dive.Tanksize = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("tankdata/tankvolume"), Converter.XML.NodeType.TypeDouble)
                                    End If
                                    If Converter.XML.NodeExists(xmlDiveNode, "tankdata/tankpressurebegin") Then
                                        dive.PresS = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("tankdata/tankpressurebegin"), Converter.XML.NodeType.TypeDouble)
                                    End If
                                    If Converter.XML.NodeExists(xmlDiveNode, "tankdata/tankpressureend") Then
                                        dive.PresE = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("tankdata/tankpressureend"), Converter.XML.NodeType.TypeDouble)
                                    End If
                                End If
                            End If

                            If Converter.XML.NodeExists(xmlDiveNode, "applicationdata/oceanic") Then
                                Dim tmplat As Double = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("applicationdata/oceanic/exitlatitude"), Converter.XML.NodeType.TypeDouble)
                                Dim tmplon As Double = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("applicationdata/oceanic/exitlongitude"), Converter.XML.NodeType.TypeDouble)

                                ' Place is set to a fixed label plus the dive's date and time, and
                                ' the exit coordinates are handed to ParseLatLon together with
                                ' AddToTable.
                                dive.Place = "Oceanic " & TmpDate.ToString
                                ParseLatLon(dive, tmplat, tmplon, AddToTable)
                            End If
                        Else

                            dive.Comments = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("notes/text"), Converter.XML.NodeType.TypeString)
                        End If

                        ' These running values carry over from one waypoint to the next, so they
                        ' are reset here to keep the previous dive's readings out of this profile.
                        DictTanksLocal.Clear()
                        tempWater = 0.0F
                        tanknr = 0
                        tstart = 0
                        tslm = 0
                        ndlTime = 0.0F
                        decoTime = 0.0F
                        decoDepth = 0.0F
                        setpo2 = 0.0F
                        cns = 0.0F
                        otu = 0.0F
                        heading = 0.0F
                        pressTank = 0.0F

                        xmlDiveTmp = xmlDiveNode.SelectNodes("samples/waypoint")

                        If xmlDiveTmp.Count > 0 Then

                            ' Create list
                            profilebuilder.Clear()

                            ' tstart is the gap between the first two waypoints and tslm the gap
                            ' between the second and third. Equal gaps are taken to mean a fixed
                            ' sample rate.
                            If xmlDiveTmp.Count > 1 Then
                                tstart = Converter.XML.GetXMLValue(xmlDiveTmp.Item(1).SelectSingleNode("divetime"), Converter.XML.NodeType.TypeInteger) - Converter.XML.GetXMLValue(xmlDiveTmp.Item(0).SelectSingleNode("divetime"), Converter.XML.NodeType.TypeInteger)
                            End If

                            If xmlDiveTmp.Count > 2 Then
                                tslm = Converter.XML.GetXMLValue(xmlDiveTmp.Item(2).SelectSingleNode("divetime"), Converter.XML.NodeType.TypeInteger) - Converter.XML.GetXMLValue(xmlDiveTmp.Item(1).SelectSingleNode("divetime"), Converter.XML.NodeType.TypeInteger)
                            End If

                            ' If both gaps are zero, for example when a dive has a single
                            ' waypoint, the first waypoint's own divetime becomes tstart.
                            If tstart = 0 AndAlso tslm = 0 Then
                                tstart = Converter.XML.GetXMLValue(xmlDiveTmp.Item(0).SelectSingleNode("divetime"), Converter.XML.NodeType.TypeInteger)
                            End If

                            ' For models starting with this prefix, the spacing is forced to 10
                            ' seconds regardless of the measured gaps.
                            If m_DeviceModel.StartsWith("xDEEP") Then
                                tstart = 10
                                tslm = 10
                            End If

                            ' When the two gaps differ, the interval is estimated as the last
                            ' divetime divided by the number of waypoints. For example, 3000 s
                            ' over 300 waypoints gives 10, and both variables then hold that
                            ' value.
                            If tstart <> tslm Then
                                tstart = Math.Round(Converter.XML.GetXMLValue(xmlDiveTmp.Item(xmlDiveTmp.Count - 1).SelectSingleNode("divetime"), Converter.XML.NodeType.TypeDouble) / xmlDiveTmp.Count)
                                tslm = tstart
                            End If

                            ' The dive counts as a rebreather dive if the second waypoint carries
                            ' setpo2 or if the model matches one specific string. Tanks added
                            ' later inherit this flag.
                            isrebreather = Converter.XML.NodeExists(xmlDiveTmp.Item(1), "setpo2") Or (m_DeviceModel = "SPX42")

                            If isrebreather Then
                                dive.SupplyType = Logbook.eSupplyType.CCR
                            End If

                            If tstart = tslm Then
                                ' äquidistante Zeitintervalle 
                                profilebuilder.Interval = tstart
                                ' tlm is the next grid time that is due to be written, starting at
                                ' the first waypoint's divetime.
                                tlm = Converter.XML.GetXMLValue(xmlDiveTmp.Item(0).SelectSingleNode("divetime"), Converter.XML.NodeType.TypeInteger)

                                For Each xmlAttrNode In xmlDiveTmp

                                    ' Tiefe
                                    depth = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("depth"), Converter.XML.NodeType.TypeDouble)
                                    If depth < 0 Then
                                        depth = 0
                                    End If

                                    ' Mix
                                    If Converter.XML.NodeExists(xmlAttrNode, "switchmix") Then
                                        ' A mix seen for the first time in this dive gets the next
                                        ' local number, so the first gas used becomes tank 0.
                                        ' Later switches back to it reuse that number.
                                        uddfKey = xmlAttrNode.SelectSingleNode("switchmix").Attributes("ref").Value

                                        If DictTanksGlobal.ContainsKey(uddfKey) Then

                                            If Not DictTanksLocal.ContainsKey(uddfKey) Then
                                                DictTanksLocal.Add(uddfKey, DictTanksGlobal.Item(uddfKey))
                                                tanknr = DictTanksLocal.Count - 1 ' Array is 0 based
                                                DictTanksLocal(uddfKey).ID = tanknr ' Einheitliche Benennung
                                            Else
                                                tanknr = DictTanksLocal(uddfKey).ID
                                            End If
                                        End If
                                    End If

                                    ' tank pressure
                                    If (Converter.XML.NodeExists(xmlAttrNode, "tankpressure")) Then
                                        ' Sample pressure is divided by 100000 (pascal to bar).
                                        ' Like the other optional readings, it keeps its last
                                        ' value on waypoints that omit it.
                                        pressTank = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("tankpressure"), Converter.XML.NodeType.TypeDouble) / 100000
                                    End If

                                    ' heading
                                    If (Converter.XML.NodeExists(xmlAttrNode, "heading")) Then
                                        heading = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("heading"), Converter.XML.NodeType.TypeDouble)
                                    End If

                                    ' Temp
                                    t = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("temperature"), Converter.XML.NodeType.TypeDouble)
                                    ' Only positive readings update the water temperature, so
                                    ' waypoints without a temperature keep the previous value.
                                    If t > 0 Then
                                        tempWater = Calculations.Units.KelvinToCelsius(t)
                                    End If

                                    ' Deco Info
                                    If (Converter.XML.NodeExists(xmlAttrNode, "nodecotime")) Then
                                        ' nodecotime and the decostop duration are in seconds and
                                        ' are stored as minutes, so 600 becomes 10.
                                        ndlTime = (Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("nodecotime"), Converter.XML.NodeType.TypeDouble)) / 60
                                    End If
                                    If (Converter.XML.NodeExists(xmlAttrNode, "decostop")) Then
                                        decoTime = (Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("decostop").Attributes("duration"), Converter.XML.NodeType.TypeDouble)) / 60
                                        decoDepth = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("decostop").Attributes("decodepth"), Converter.XML.NodeType.TypeDouble)
                                    End If

                                    ' OTU
                                    If (Converter.XML.NodeExists(xmlAttrNode, "otu")) Then
                                        otu = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("otu"), Converter.XML.NodeType.TypeDouble)
                                    End If

                                    ' CNS oder GF99
                                    If (Converter.XML.NodeExists(xmlAttrNode, "cns")) Then
                                        cns = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("cns"), Converter.XML.NodeType.TypeDouble)
                                    End If

                                    ' SPO2
                                    If (Converter.XML.NodeExists(xmlAttrNode, "setpo2")) Then
                                        ' The setpoint scale depends on the computer: one model
                                        ' divides by 10, all others by 100000 (pascal to bar).
                                        If dive.Computer = "SPX42" Then
                                            setpo2 = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("setpo2"), Converter.XML.NodeType.TypeDouble) / 10
                                        Else
                                            setpo2 = Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("setpo2"), Converter.XML.NodeType.TypeDouble) / 100000
                                        End If
                                    End If

                                    ' A row is written only when the waypoint's divetime has
                                    ' reached the next grid time, and the grid then advances by
                                    ' one interval. With interval 10 and waypoints at 0, 5, 10, 15
                                    ' and 20, rows are written at 0, 10 and 20. Readings from
                                    ' skipped waypoints still carry forward into the next written
                                    ' row.
                                    If tlm <= Converter.XML.GetXMLValue(xmlAttrNode.SelectSingleNode("divetime"), Converter.XML.NodeType.TypeInteger) Then
                                        profilebuilder.Append1(depth)
                                        ' All five channels get one entry per written row, so
                                        ' their lengths stay aligned. Unused slots are filled with
                                        ' 0.
                                        profilebuilder.Append2(tempWater, pressTank, tanknr, 0)
                                        profilebuilder.Append3(0, 0, 0, heading)
                                        profilebuilder.Append4(ndlTime, decoTime, decoDepth)
                                        profilebuilder.Append5(setpo2, 0, 0, otu, cns, 0)
                                        tlm = tlm + profilebuilder.Interval
                                    End If
                                Next
                            Else
                                profilebuilder.Interval = m_InterpolInterval
                                'bishoch unbekanntes Gerät, deshalb ueber das Diveprofile in factor1er Schritten gehen
                                For ix = 0 To xmlDiveTmp.Count - 2
                                    divetime1 = Converter.XML.GetXMLValue(xmlDiveTmp.Item(ix + 1).SelectSingleNode("divetime"), Converter.XML.NodeType.TypeDouble)
                                    depth1 = Converter.XML.GetXMLValue(xmlDiveTmp.Item(ix).SelectSingleNode("depth"), Converter.XML.NodeType.TypeDouble)
                                    depth2 = Converter.XML.GetXMLValue(xmlDiveTmp.Item(ix + 1).SelectSingleNode("depth"), Converter.XML.NodeType.TypeDouble) - Converter.XML.GetXMLValue(xmlDiveTmp.Item(ix).SelectSingleNode("depth"), Converter.XML.NodeType.TypeDouble)

                                    ' Zeit
                                    t = Converter.XML.GetXMLValue(xmlDiveTmp.Item(ix).SelectSingleNode("divetime"), Converter.XML.NodeType.TypeDouble)

                                    ' Writes one depth every m_InterpolInterval seconds, from this
                                    ' waypoint's time until the next waypoint's time is reached.
                                    ' For waypoints at 0 s and 25 s with a 10-second step, depths
                                    ' are written at 0, 10 and 20.
                                    Do Until t >= Converter.XML.GetXMLValue(xmlDiveTmp.Item(ix + 1).SelectSingleNode("divetime"), Converter.XML.NodeType.TypeDouble)
                                        ' depth
                                        depth = (t / divetime1) * depth2 + depth1
                                        If (depth < 0) Then
                                            depth = 0
                                        End If

                                        ' Add to List
                                        profilebuilder.Append1(depth)
                                        t = t + m_InterpolInterval
                                    Loop

                                    ' Mix
                                    If Converter.XML.NodeExists(xmlDiveTmp.Item(ix), "switchmix") Then
                                        uddfKey = xmlDiveTmp.Item(ix).SelectSingleNode("switchmix").Attributes("ref").Value

                                        If DictTanksGlobal.ContainsKey(uddfKey) Then
                                            tanknr = DictTanksGlobal(uddfKey).ID
                                            If Not DictTanksLocal.ContainsKey(uddfKey) Then
                                                DictTanksLocal.Add(uddfKey, DictTanksGlobal(uddfKey))
                                            End If
                                        End If
                                    End If
                                Next

                                ' The loop above stops before the final waypoint's time, so the
                                ' last depth is appended separately.
                                depth = Converter.XML.GetXMLValue(xmlDiveTmp.Item(xmlDiveTmp.Count - 1).SelectSingleNode("depth"), Converter.XML.NodeType.TypeDouble)
                                If depth < 0 Then
                                    depth = 0
                                End If
                                profilebuilder.Append1(depth)
                            End If

                            ' --- Tank ---
                            If DictTanksLocal.Count > 0 Then
                                dive.TankList.Clear()
                                For Each element As KeyValuePair(Of String, Logbook.Tank) In DictTanksLocal
                                    If element.Value.ID = 0 Then
                                        dive.O2 = element.Value.O2
                                        dive.He = element.Value.He
                                        ' Tank values fill the dive's main fields only when
                                        ' positive, so an absent tankdata link does not wipe
                                        ' values already set from unlinked tankdata.
                                        If element.Value.Tanksize > 0 Then dive.Tanksize = element.Value.Tanksize
                                        If element.Value.PresS > 0 Then dive.PresS = element.Value.PresS
                                        If element.Value.PresE > 0 Then dive.PresE = element.Value.PresE
                                    Else
                                        If isrebreather Then element.Value.Rebreather = True
                                        dive.TankList.Add(element.Value)
                                    End If
                                Next
                            End If

                            ' The depth, time, temperature and pressure summaries read below are
                            ' taken only after these three calls have run on the collected
                            ' samples.
                            profilebuilder.FixZeroValuesAtStart()
                            profilebuilder.EnsureZeroDepthEnd()
                            profilebuilder.CalcValues()

                            dive.Depth = profilebuilder.MaxDepth(True)
                            dive.Divetime = Math.Round(profilebuilder.DiveTime)
                            dive.ProfileInt = profilebuilder.Interval
                            ' Channel 1 (depth) is always stored. Channels 2 to 5 are stored only
                            ' when the builder does not report them as empty.
                            dive.Profile = profilebuilder(1)

                            If Not profilebuilder.IsEmptyProfile(2) Then
                                dive.Profile2 = profilebuilder(2)
                            End If
                            If Not profilebuilder.IsEmptyProfile(3) Then
                                dive.Profile3 = profilebuilder(3)
                            End If
                            If Not profilebuilder.IsEmptyProfile(4) Then
                                dive.Profile4 = profilebuilder(4)
                            End If
                            If Not profilebuilder.IsEmptyProfile(5) Then
                                dive.Profile5 = profilebuilder(5)
                            End If

                            ' The water temperature falls back to the profile minimum only when
                            ' channel 2 was stored. A lowesttemperature in informationafterdive
                            ' overrides it further down.
                            If dive.Profile2 IsNot Nothing AndAlso dive.Profile2.Length > 0 Then
                                dive.Watertemp = profilebuilder.MinTemp(True)
                            End If

                            ' Positive maximum and minimum sample pressures replace the start and
                            ' end pressures taken from the header or the tank.
                            If profilebuilder.MaxPress1(True) > 0 Then dive.PresS = profilebuilder.MaxPress1(True)
                            If profilebuilder.MinPress1(True) > 0 Then dive.PresE = profilebuilder.MinPress1(True)
                        End If

                        ' ---------------------------------------------------------------------------------------
                        ' Immer bei uddf 3.0 format verwende ich die Daten aus dem Tieftauchgang
                        If Converter.XML.NodeExists(xmlDiveNode, "informationafterdive/diveduration") Then dive.Divetime = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("informationafterdive/diveduration"), Converter.XML.NodeType.TypeDouble) / 60
                        If Converter.XML.NodeExists(xmlDiveNode, "informationafterdive/lowesttemperature") Then dive.Watertemp = Calculations.Units.KelvinToCelsius(Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("informationafterdive/lowesttemperature"), Converter.XML.NodeType.TypeDouble))
                        If Converter.XML.NodeExists(xmlDiveNode, "informationafterdive/greatestdepth") Then dive.Depth = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("informationafterdive/greatestdepth"), Converter.XML.NodeType.TypeDouble)

                        If Converter.XML.NodeExists(xmlDiveNode, "informationafterdive/current") Then dive.UWCurrent = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("informationafterdive/current"), Converter.XML.NodeType.TypeString)
                        If Converter.XML.NodeExists(xmlDiveNode, "informationafterdive/rating/ratingvalue") Then dive.Rating = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("informationafterdive/rating/ratingvalue"), Converter.XML.NodeType.TypeInteger)
                        If Converter.XML.NodeExists(xmlDiveNode, "informationafterdive/visibility") Then dive.VisHor = Converter.XML.GetXMLValue(xmlDiveNode.SelectSingleNode("informationafterdive/visibility"), Converter.XML.NodeType.TypeString)

                        ' --- Add to List ---
                        If m_AddToList Then m_DiveList.Add(dive)

                        ' --- Add to Table ---
                        If m_AddToTable Then
                            ' In update mode, each imported dive takes the next queued table ID,
                            ' and that ID is removed from the front of UpdateIDs. Once the queue
                            ' runs out, dives are added as new rows.
                            If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                                n = AddDiveToTable(dive, m_DiveTable, UpdateIDs(0))
                                UpdateIDs.RemoveAt(0)

                            Else
                                n = AddDiveToTable(dive, m_DiveTable)
                            End If

                        End If

                        iCount += 1
                        ' n holds the table result only when the dive was added to the table in
                        ' this pass. Otherwise it still holds the dive number assigned above.
                        RaiseEvent ImportProgress(i, n, iCount, max)
                    End If
                    ' Advanced for every dive element, imported or not, to keep the index aligned
                    ' with the preview list.
                    i += 1
                Next
            Next

        Next

    End Sub

End Class
End Namespace
