' Reads a list of GPS points from a file, either GPX XML or FlySight CSV, into WayPoints. A caller
' sets ImportFile and FileFormat and then calls Import, which dispatches to one reader. Each
' reader clears WayPoints first and does nothing more if the file is missing. On any exception it
' shows a message box and keeps the points added before the failure.
Imports System.Windows

Namespace Alrevo.Import
Public Class GPS
    Public Property ImportFile As String
    ''' <summary>
    ''' GPX is used when FileFormat is not set.
    ''' </summary>
    Public Property FileFormat As eFileFormat = eFileFormat.GPX
    Public Property WayPoints As New List(Of WayPoint)

    Public Enum eFileFormat
        GPX
        FlySight
    End Enum

    Public Sub Import()
        Select Case FileFormat
            Case eFileFormat.GPX
                ReadGPX()
            Case eFileFormat.FlySight
                ReadFlySight()
        End Select
    End Sub

    Private Sub ReadGPX()
        Dim ReadXML As New Xml.XmlDocument
        Dim Config As Xml.XmlNode, xmlNodes As Xml.XmlNodeList, ConfigValue As String
        Dim NamespaceStart As Integer, NamespaceEnd As Integer
        Dim TmpWayPoint As WayPoint, EleNode As Xml.XmlNode

        WayPoints.Clear()

        Try
            If IO.File.Exists(ImportFile) Then

                ConfigValue = IO.File.ReadAllText(ImportFile)

                ' Removes the first xmlns="..." attribute so that SelectSingleNode with plain
                ' names like "ele" matches child elements, which XPath would not do inside a
                ' default namespace.
                If ConfigValue.Contains("xmlns=") Then
                    NamespaceStart = ConfigValue.IndexOf("xmlns=""")  'Removing incoherent namespace
                    NamespaceEnd = ConfigValue.IndexOf("""", NamespaceStart + 7)
                    ConfigValue = ConfigValue.Remove(NamespaceStart, NamespaceEnd - NamespaceStart + 1)
                End If

                ' With no resolver, external DTDs or entities are not fetched while loading.
                ReadXML.XmlResolver = Nothing
                ReadXML.LoadXml(ConfigValue)

                xmlNodes = ReadXML.GetElementsByTagName("trkpt")

                ' Track points come first, then waypoints, then route points. Only the first kind
                ' present is read, so a file with tracks yields none of its waypoints.
                If xmlNodes.Count = 0 Then
                    xmlNodes = ReadXML.GetElementsByTagName("wpt")
                End If

                If xmlNodes.Count = 0 Then
                    xmlNodes = ReadXML.GetElementsByTagName("rtept")
                End If

                For Each Config In xmlNodes
                    TmpWayPoint = New WayPoint
                    ' Latitude and longitude come from attributes, and the other values come from
                    ' child elements.
                    TmpWayPoint.Lat = Converter.XML.GetXMLValue(Config.Attributes("lat"), Converter.XML.NodeType.TypeDouble)
                    TmpWayPoint.Lon = Converter.XML.GetXMLValue(Config.Attributes("lon"), Converter.XML.NodeType.TypeDouble)
                    EleNode = Config.SelectSingleNode("ele")

                    TmpWayPoint.Altitude = Converter.XML.GetXMLValue(EleNode, Converter.XML.NodeType.TypeDouble)
                    TmpWayPoint.Timestamp = Converter.XML.GetXMLValue(Config.SelectSingleNode("time"), Converter.XML.NodeType.TypeDate)
                    TmpWayPoint.Name = Converter.XML.GetXMLValue(Config.SelectSingleNode("name"), Converter.XML.NodeType.TypeString)
                    TmpWayPoint.Comment = Converter.XML.GetXMLValue(Config.SelectSingleNode("cmt"), Converter.XML.NodeType.TypeString)
                    TmpWayPoint.Description = Converter.XML.GetXMLValue(Config.SelectSingleNode("desc"), Converter.XML.NodeType.TypeString)
                    WayPoints.Add(TmpWayPoint)
                Next

            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ReadFlySight()
        Dim CsvFile As CSV, values(,) As String
        Dim TmpWP As WayPoint
        WayPoints.Clear()

        Try
            If IO.File.Exists(ImportFile) Then

                CsvFile = New CSV(ImportFile)
                ' The parsed table is indexed column first, row second.
                values = CsvFile.CSVQuickParse()

                ' Rows 0 and 1 are skipped, and data starts at row 2; the table needs at least
                ' twelve columns in the fixed order below.
                For i = 2 To values.GetLength(1) - 1
                    TmpWP = New WayPoint

                    ' DateTime.Parse throws on text it cannot read, which ends the import at that
                    ' row and keeps the earlier rows.
                    TmpWP.Timestamp = DateTime.Parse(values(0, i))
                    TmpWP.Lat = Converter.Format.ToComma(values(1, i))
                    TmpWP.Lon = Converter.Format.ToComma(values(2, i))
                    TmpWP.Altitude = Converter.Format.ToComma(values(3, i))
                    TmpWP.VelocityNorth = Converter.Format.ToComma(values(4, i))
                    TmpWP.VelocityEast = Converter.Format.ToComma(values(5, i))
                    TmpWP.VelocityVer = Converter.Format.ToComma(values(6, i))
                    TmpWP.AccuracyHor = Converter.Format.ToComma(values(7, i))
                    TmpWP.AccuracyVer = Converter.Format.ToComma(values(8, i))
                    TmpWP.AccuracySpeed = Converter.Format.ToComma(values(9, i))
                    TmpWP.GPSFixType = Converter.Format.ToComma(values(10, i))
                    TmpWP.Satellites = Converter.Format.ToComma(values(11, i))

                    WayPoints.Add(TmpWP)
                Next

            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Import", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Holds one point: GPX fills position, altitude, time and the text fields, while FlySight
    ''' fills position, altitude, velocities, accuracies, fix type and satellites.
    ''' </summary>
    Public Class WayPoint
        Public Property Timestamp As DateTime
        Public Property Lat As Double
        Public Property Lon As Double
        Public Property Name As String
        Public Property Comment As String
        Public Property Description As String
        Public Property Altitude As Double
        Public Property VelocityNorth As Double
        Public Property VelocityEast As Double
        Public Property VelocityHor As Double
        Public Property VelocityVer As Double
        Public Property AccuracyHor As Double
        Public Property AccuracyVer As Double
        Public Property AccuracySpeed As Double
        Public Property GPSFixType As Integer
        Public Property Satellites As Integer
    End Class
End Class
End Namespace
