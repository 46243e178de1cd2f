' Imports DivePAL dive logs into the logbook. CreatePreview loads the log XML into the shared
' XmlDoc, first decrypting .dvnl files with Rijndael and the keys from GenKeys, and lists one
' preview line per log node. Import relies on that loaded document and walks the same nodes in the
' same order, so a preview index selects the matching log. It also reads sites.xml into SiteList,
' then turns each selected log into a Dive with site, tank and profile data, adds it to the list
' and/or table, and raises ImportProgress once per imported dive.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Xml
Imports Alrevo.Logbook
Imports Alrevo.Converter
Namespace Alrevo.Import
Public Class DivePal
    Inherits ImportBase

    ''' <summary>
    ''' Reports the dive's number in the source file, the number it was stored under, how many dives
    ''' are done so far, and the total expected.
    ''' </summary>
    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
    Public Event ImportError(ErrorMessage As String)
    ''' <summary>
    ''' Filled by GenKeys; CreateDecryptor takes Key1 as the key and Key2 as the IV, and both hold
    ''' 16 bytes.
    ''' </summary>
    Private Key1 As Byte()
    Private Key2 As Byte()
    ''' <summary>
    ''' Loaded by CreatePreview and read again by Import without reloading, so CreatePreview has to
    ''' run before Import.
    ''' </summary>
    Private XmlDoc As New XmlDocument
    ''' <summary>
    ''' Rebuilt by ReadDiveSites at the start of each Import and searched by ID for each log.
    ''' </summary>
    Private SiteList As New List(Of DivePalSite)

    ''' <summary>
    ''' One site element of sites.xml; Import copies only some of these fields into the Dive.
    ''' </summary>
    Private Class DivePalSite
        Public ID As Integer
        Public Country As String
        Public City As String
        Public Place As String
        Public Lat As Double
        Public Lon As Double
        Public Elevation As Integer
        Public MaxDepth As Double
        Public Description As String

    End Class
    Public Sub New()
        MyBase.New
        m_DefaultPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\DivePAL"
    End Sub

    ''' <summary>
    ''' Loads the log document into XmlDoc and fills PreviewList, whose positions become the indices
    ''' that m_PreviewListSel refers to in Import.
    ''' </summary>
    Public Overrides Sub CreatePreview()
        ClearPreview


        If m_ImportFile.ToLower.EndsWith("dvnl") Then
            Using fr As Stream = File.OpenRead(ImportFile)
            Using rm As New RijndaelManaged()
            GenKeys()
            ' The padding mode has to match the encrypted file; if it does not, removing the
            ' padding from the last block fails and Load throws.
            rm.Padding = PaddingMode.ISO10126
            Using dec As ICryptoTransform = rm.CreateDecryptor(Key1, Key2)
            Using fs As CryptoStream = New CryptoStream(fr, dec, System.Security.Cryptography.CryptoStreamMode.Read)
            ' With no resolver, the loader does not fetch external DTDs or entities referenced by
            ' the file.
            XmlDoc.XmlResolver = Nothing
            XmlDoc.Load(fs)
            End Using
            End Using
            End Using
            End Using
        Else
            XmlDoc.XmlResolver = Nothing
            XmlDoc.Load(m_ImportFile)
        End If
        ' The order of these nodes sets the preview indices, and Import uses the same XPath so the
        ' indices line up.
        Dim nodelist As XmlNodeList = XmlDoc.SelectNodes("local_logs/log")
        For Each Node As XmlNode In nodelist
            ' A log with no diveDateIOS or diveNumber child makes this line throw, and the preview
            ' stops there; the date text is parsed with the current culture.
            Dim dt As DateTime = DateTime.Parse(Node.SelectSingleNode("diveDateIOS").InnerText)
            ' Produces lines of the form "12 - <short date> <short time>".
            PreviewList.Add(Node.SelectSingleNode("diveNumber").InnerText + " - " + dt.ToShortDateString + " " + dt.ToShortTimeString)
        Next

    End Sub

    Public Overrides Sub Import()
        Dim numold As Integer
        Dim num As Integer
        Dim Dive As Dive
        Dim ProfileBuilder As New ProfileBuilder
        Dim aDate As DateTime
        Dim addNode As XmlNode
        Dim node As XmlNode
        Dim ProfileNode As XmlNode
        Dim pointlist As XmlNodeList
        Dim CurrentCount As Integer = 0
        Dim tanklist As XmlNodeList
        Dim Count As Integer
        ' Zero-based position of the current log node, compared with the selected preview indices.
        Dim x As Integer = 0

        ClearDives()
        ' Sites have to be loaded before the loop so each log's divePalSiteId can be matched.
        ReadDiveSites()

        If m_ImportAll = True Then
            ' Counts every log element anywhere in the document, while the loop below only visits
            ' local_logs/log; the two agree when logs appear only there.
            Count = XmlDoc.GetElementsByTagName("log").Count
        Else
            Count = m_PreviewListSel.Count
        End If

        Dim entrylist As XmlNodeList = XmlDoc.SelectNodes("local_logs/log")
        For Each node In entrylist
            If m_PreviewListSel.Contains(x) Or m_ImportAll Then
                Dive = New Dive
                ' The source number is kept only for the progress event; the dive is renumbered so
                ' it follows the last number already stored.
                numold = XML.GetXMLValue(node.SelectSingleNode("diveNumber"), XML.NodeType.TypeInteger)
                num = GetLastDiveNumber() + 1
                aDate = XML.GetXMLValue(node.SelectSingleNode("diveDateIOS"), XML.NodeType.TypeDate)
                Dive.Number = num
                Dive.Divedate = aDate.ToShortDateString
                Dive.Entrytime = Format.ToEntrytime(aDate)
                Dive.Buddy = XML.GetXMLValue(node.SelectSingleNode("diveBuddy"), XML.NodeType.TypeString)
                Dive.Watertemp = XML.GetXMLValue(node.SelectSingleNode("waterTemp"), XML.NodeType.TypeDouble)
                Dive.Airtemp = XML.GetXMLValue(node.SelectSingleNode("airTemp"), XML.NodeType.TypeDouble)
                Dive.Weight = XML.GetXMLValue(node.SelectSingleNode("gearWeights"), XML.NodeType.TypeDouble)
                Dive.VisHor = XML.GetXMLValue(node.SelectSingleNode("waterVisibility"), XML.NodeType.TypeDouble)
                Dive.Comments = XML.GetXMLValue(node.SelectSingleNode("report"), XML.NodeType.TypeString)

                Dim id As Integer = XML.GetXMLValue(node.SelectSingleNode("divePalSiteId"), XML.NodeType.TypeInteger)
                ' An ID of 0, or a missing ID read as 0, means no site is looked up; otherwise the
                ' first site with that ID supplies the location.
                If (id > 0) Then
                    If (Me.SiteList.Count > 0) Then
                        For Each site As DivePalSite In Me.SiteList

                            If (site.ID = id) Then
                                Dive.Country = site.Country
                                Dive.City = site.City
                                Dive.Place = site.Place
                                Dive.Altitude = site.Elevation.ToString
                                ParseLatLon(Dive, site.Lat, site.Lon, True)
                                Exit For
                            End If
                        Next
                    End If
                End If

                ProfileNode = node.SelectSingleNode("profile")

                If ProfileNode IsNot Nothing Then
                    ' time and depth are copied straight from the profile's attributes.
                    Dive.Divetime = XML.GetXMLValue(ProfileNode.Attributes("time"), XML.NodeType.TypeDouble)
                    Dive.Depth = XML.GetXMLValue(ProfileNode.Attributes("depth"), XML.NodeType.TypeDouble)
                    ' surf_int is read as minutes, so 90 becomes a TimeSpan of 1:30 before it is
                    ' formatted.
                    Dim ts As TimeSpan = TimeSpan.FromMinutes(XML.GetXMLValue(ProfileNode.Attributes("surf_int"), XML.NodeType.TypeDouble))
                    Dive.Surfint = Format.ToSurfaceInterval(ts)

                    tanklist = ProfileNode.SelectNodes("tank")
                    ' The first tank fills the Dive's own gas fields, and every later tank becomes
                    ' a Tank whose ID is its position (1, 2, ...). air_mix and helium_mix are
                    ' fractions scaled to percent, so 0.32 becomes 32.
                    For i As Integer = 0 To tanklist.Count - 1
                        addNode = tanklist(i)
                        If i = 0 Then
                            Dive.PresS = XML.GetXMLValue(addNode.Attributes("max_pressure"), XML.NodeType.TypeDouble)
                            Dive.PresE = XML.GetXMLValue(addNode.Attributes("final_pressure"), XML.NodeType.TypeDouble)
                            Dive.O2 = XML.GetXMLValue(addNode.Attributes("air_mix"), XML.NodeType.TypeDouble) * 100
                            Dive.He = XML.GetXMLValue(addNode.Attributes("helium_mix"), XML.NodeType.TypeDouble) * 100
                            Dive.MaxPPO2 = XML.GetXMLValue(addNode.Attributes("max_ppo2"), XML.NodeType.TypeDouble)
                        Else
                            Dim Tank As New Tank

                            Tank.ID = i
                            Tank.PresS = XML.GetXMLValue(addNode.Attributes("max_pressure"), XML.NodeType.TypeDouble)
                            Tank.PresE = XML.GetXMLValue(addNode.Attributes("final_pressure"), XML.NodeType.TypeDouble)
                            Tank.O2 = XML.GetXMLValue(addNode.Attributes("air_mix"), XML.NodeType.TypeDouble) * 100
                            Tank.He = XML.GetXMLValue(addNode.Attributes("helium_mix"), XML.NodeType.TypeDouble) * 100
                            Tank.MaxPPO2 = XML.GetXMLValue(addNode.Attributes("max_ppo2"), XML.NodeType.TypeDouble)

                            Dive.TankList.Add(Tank)
                        End If
                    Next
                    pointlist = ProfileNode.SelectNodes("point")

                    ' One builder is reused for every dive, so it must be cleared or the previous
                    ' dive's samples would carry over.
                    ProfileBuilder.Clear()

                    Dim depth As Single
                    Dim wt As Single
                    Dim airp As Single

                    If pointlist.Count > 0 Then
                        ' The sample spacing comes from the first point's time, read as minutes
                        ' and turned into seconds, so 0.5 gives an interval of 30.
                        ProfileBuilder.Interval = XML.GetXMLValue(pointlist(0).Attributes("time"), XML.NodeType.TypeDouble) * 60
                    End If

                    For Each addNode In pointlist

                        depth = XML.GetXMLValue(addNode.Attributes("depth"), XML.NodeType.TypeDouble)
                        wt = XML.GetXMLValue(addNode.Attributes("water_temperature"), XML.NodeType.TypeDouble)
                        airp = XML.GetXMLValue(addNode.Attributes("air_pressure"), XML.NodeType.TypeDouble)
                        ' Depth goes to channel 1; water temperature and tank pressure go to
                        ' channel 2, with the two remaining values set to zero.
                        ProfileBuilder.Append1(depth)
                        ProfileBuilder.Append2(wt, airp, 0, 0)

                    Next

                    Dive.ProfileInt = ProfileBuilder.Interval
                    ' Channels 1 and 2 are read through the builder's default indexer after all
                    ' points are appended.
                    Dive.Profile = ProfileBuilder(1)
                    Dive.Profile2 = ProfileBuilder(2)


                End If


                If m_AddToList Then m_DiveList.Add(Dive)

                If m_AddToTable Then
                    ' When updating, each imported dive replaces the next queued ID, taking them
                    ' from the front. Once the queue is empty, new rows are added, and num takes
                    ' the number returned for the row.
                    If (UpdateDives AndAlso UpdateIDs.Count > 0) Then
                        num = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        num = AddDiveToTable(Dive, m_DiveTable)
                    End If

                End If
                CurrentCount += 1
                RaiseEvent ImportProgress(numold, num, CurrentCount, Count)
            End If
            ' Advanced for every node, selected or not, so x stays equal to the node's preview
            ' index.
            x += 1
        Next
    End Sub

    ''' <summary>
    ''' Fills both 16-byte arrays from a constant table. Each table byte is XORed with a fixed mask
    ''' (240 for Key1, 15 for Key2) and stored at index i Xor 8, which swaps the two halves: entry 0
    ''' lands at 8, and entry 8 lands at 0.
    ''' </summary>
    Private Sub GenKeys()
        Key1 = New Byte(15) {}
        Key2 = New Byte(15) {}
        For i = 0 To 15
            Dim keyPart1 As Byte
            Dim keyPart2 As Byte
            Select Case (i)
                Case 0
                    keyPart1 = CType(176, Byte)
                    keyPart2 = CType(210, Byte)
                    Exit Select
                Case 1
                    keyPart1 = CType(205, Byte)
                    keyPart2 = CType(27, Byte)
                    Exit Select
                Case 2
                    keyPart1 = CType(125, Byte)
                    keyPart2 = CType(106, Byte)
                    Exit Select
                Case 3
                    keyPart1 = CType(54, Byte)
                    keyPart2 = CType(51, Byte)
                    Exit Select
                Case 4
                    keyPart1 = CType(23, Byte)
                    keyPart2 = CType(70, Byte)
                    Exit Select
                Case 5
                    keyPart1 = CType(212, Byte)
                    keyPart2 = CType(22, Byte)
                    Exit Select
                Case 6
                    keyPart1 = CType(142, Byte)
                    keyPart2 = CType(73, Byte)
                    Exit Select
                Case 7
                    keyPart1 = CType(244, Byte)
                    keyPart2 = CType(174, Byte)
                    Exit Select
                Case 8
                    keyPart1 = CType(169, Byte)
                    keyPart2 = CType(152, Byte)
                    Exit Select
                Case 9
                    keyPart1 = CType(237, Byte)
                    keyPart2 = CType(207, Byte)
                    Exit Select
                Case 10
                    keyPart1 = CType(92, Byte)
                    keyPart2 = CType(246, Byte)
                    Exit Select
                Case 11
                    keyPart1 = CType(217, Byte)
                    keyPart2 = CType(170, Byte)
                    Exit Select
                Case 12
                    keyPart1 = CType(222, Byte)
                    keyPart2 = CType(6, Byte)
                    Exit Select
                Case 13
                    keyPart1 = CType(185, Byte)
                    keyPart2 = CType(14, Byte)
                    Exit Select
                Case 14
                    keyPart1 = CType(43, Byte)
                    keyPart2 = CType(74, Byte)
                    Exit Select
                Case 15
                    keyPart1 = CType(174, Byte)
                    keyPart2 = CType(51, Byte)
                    Exit Select
                Case Else
                    Throw New Exception("Initialization failed.")
            End Select
            Key1(i Xor 8) = CType((keyPart1 Xor 240), [Byte])
            Key2(i Xor 8) = CType((keyPart2 Xor 15), [Byte])

        Next
    End Sub

    ''' <summary>
    ''' Reads sites.xml from the folder of the import file; when no such file exists, SiteList stays
    ''' empty and no dive gets site fields.
    ''' </summary>
    Private Sub ReadDiveSites()
        Dim doc As New XmlDocument
        Dim nodelist As XmlNodeList
        Dim node As XmlNode
        Dim path As String = Tools.File.PathOnly(m_ImportFile) + "\sites.xml"
        Dim Site As DivePalSite

        SiteList.Clear()

        If (IO.File.Exists(path)) Then

            doc.XmlResolver = Nothing
            doc.Load(path)
            nodelist = doc.SelectNodes("sites/site")
            For Each node In nodelist
                Site = New DivePalSite()
                Site.ID = XML.GetXMLValue(node.Attributes("id"), XML.NodeType.TypeInteger)
                Site.Place = XML.GetXMLValue(node.SelectSingleNode("name"), XML.NodeType.TypeString)
                Site.Country = XML.GetXMLValue(node.SelectSingleNode("country"), XML.NodeType.TypeString)
                Site.City = XML.GetXMLValue(node.SelectSingleNode("city"), XML.NodeType.TypeString)
                Site.Lat = XML.GetXMLValue(node.SelectSingleNode("latitude"), XML.NodeType.TypeDouble)
                Site.Lon = XML.GetXMLValue(node.SelectSingleNode("longitude"), XML.NodeType.TypeDouble)
                ' Elevation is an Integer, so the value read as a double is rounded on assignment
                ' to even, and 12.5 becomes 12.
                Site.Elevation = XML.GetXMLValue(node.SelectSingleNode("elevation"), XML.NodeType.TypeDouble)
                Site.MaxDepth = XML.GetXMLValue(node.SelectSingleNode("maxDepth"), XML.NodeType.TypeDouble)
                Site.Description = XML.GetXMLValue(node.SelectSingleNode("description"), XML.NodeType.TypeString)

                SiteList.Add(Site)

            Next

        End If

    End Sub
End Class
End Namespace
