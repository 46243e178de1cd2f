' Reads a Google Earth KML file and turns its Placemark elements into Place records in LogDB.
' CreatePreview and Import both first strip the default namespace declaration, so unprefixed tag
' names and XPath such as "name" match. CreatePreview fills m_PreviewList with the placemark names
' in document order. Import walks the placemarks in that same order, and the position i matches
' the indices in m_PreviewListSel.
Imports System.IO
Imports System.Xml
Imports Alrevo.Common
Imports Alrevo.Converter

Namespace Alrevo.Import
    Public Class GoogleEarth : Inherits ImportBase
#Region "Events"
        Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
#End Region

        Public Sub New()
        End Sub

        Public Overrides Sub CreatePreview()
            Dim xmlDoc As New XmlDocument
            Dim ParStr As String
            Dim NS, NE As Integer
            Dim PlaceMarkList As XmlNodeList

            ClearPreview()

            ParStr = IO.File.ReadAllText(m_ImportFile)

            ' Example: for <kml xmlns="…"> the text from "xmlns=" through the closing quote is
            ' removed. If no double-quoted form is found, a single-quoted one is tried. A
            ' declaration at position 0 is never removed because NS must be greater than 0.
            NS = ParStr.IndexOf("xmlns=""")
            NE = ParStr.IndexOf("""", NS + 7)
            If NS > 0 AndAlso NE > 0 AndAlso NE > NS Then
                ParStr = ParStr.Remove(NS, (NE - NS) + 1)
            Else
                NS = ParStr.IndexOf("xmlns='")
                NE = ParStr.IndexOf("'", NS + 7)
                If NS > 0 AndAlso NE > 0 AndAlso NE > NS Then
                    ParStr = ParStr.Remove(NS, (NE - NS) + 1)
                End If
            End If
            ' Setting the resolver to Nothing stops LoadXml from fetching external DTDs or
            ' entities.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(ParStr)

            PlaceMarkList = xmlDoc.GetElementsByTagName("Placemark")
            For Each ListNode As XmlNode In PlaceMarkList
                ParStr = XML.GetXMLValue(ListNode.SelectSingleNode("name"), XML.NodeType.TypeString)
                m_PreviewList.Add(ParStr)
            Next
        End Sub

        ''' <summary>
        ''' Appends one Place row per selected placemark, or per placemark when m_ImportAll is set,
        ''' and writes them all in one UpdateData call.
        ''' </summary>
        Public Overrides Sub Import()
            Dim XmlDoc As New XmlDocument
            Dim ParStr As String
            Dim LatLonArr() As String
            Dim NS, NE As Integer
            Dim Lat, Lon As Double
            Dim NewRow As DataRow
            Dim i As Integer
            Dim PlaceMarkList As XmlNodeList

            LogDB.LoadData("SELECT * FROM Place", "Place")

            ParStr = IO.File.ReadAllText(m_ImportFile)
            NS = ParStr.IndexOf("xmlns=""")
            NE = ParStr.IndexOf("""", NS + 7)
            If NS > 0 AndAlso NE > 0 AndAlso NE > NS Then
                ParStr = ParStr.Remove(NS, (NE - NS) + 1)
            Else
                NS = ParStr.IndexOf("xmlns='")
                NE = ParStr.IndexOf("'", NS + 7)
                If NS > 0 AndAlso NE > 0 AndAlso NE > NS Then
                    ParStr = ParStr.Remove(NS, (NE - NS) + 1)
                End If
            End If
            XmlDoc.XmlResolver = Nothing
            XmlDoc.LoadXml(ParStr)

            PlaceMarkList = XmlDoc.GetElementsByTagName("Placemark")
            i = 0
            For Each ListNode As XmlNode In PlaceMarkList
                If m_PreviewListSel.Contains(i) Or m_ImportAll Then
                    NewRow = LogDB.DBTable.NewRow
                    ' Each earlier row has already been added to LogDB.DBTable, which GetNextID
                    ' inspects here.
                    NewRow("ID") = LogDB.GetNextID(LogDB.DBTable)
                    NewRow("Place") = XML.GetXMLValue(ListNode.SelectSingleNode("name"), XML.NodeType.TypeString)
                    NewRow("Comments") = XML.GetXMLValue(ListNode.SelectSingleNode("description"), XML.NodeType.TypeString)
                    ParStr = XML.GetXMLValue(ListNode.SelectSingleNode("Point/coordinates"), XML.NodeType.TypeString)
                    ' KML coordinates are "longitude,latitude[,altitude]", so element 1 is the
                    ' latitude and element 0 the longitude. With fewer than two parts, Lat and Lon
                    ' stay unset.
                    LatLonArr = ParStr.Split(","c)
                    If LatLonArr.Length >= 2 Then
                        ' Format.ToComma converts the text before the value is stored as a Double.
                        Lat = Format.ToComma(LatLonArr(1))
                        Lon = Format.ToComma(LatLonArr(0))
                        NewRow("Lat") = Geo.DoubleToWG84(Lat, Geo.eCoordinateType.Latitude)
                        NewRow("Lon") = Geo.DoubleToWG84(Lon, Geo.eCoordinateType.Longitude)
                    End If
                    LogDB.DBTable.Rows.Add(NewRow)
                End If
                ' i advances for every placemark, selected or not, so it stays aligned with
                ' preview positions.
                i += 1

            Next
            LogDB.UpdateData(LogDB.DBTable)
        End Sub
    End Class
End Namespace
