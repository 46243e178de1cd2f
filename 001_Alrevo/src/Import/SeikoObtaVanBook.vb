' Imports dives from a folder of XML log files listed in the index file DC_log_man.xml.
' CreatePreview reads the index and keeps only entries whose log file exists. It stores each file
' path and dive number in two parallel arrays whose positions match the preview lines. Import
' loads each selected file, copies header, gas, site and depth-sample data into a Dive, marks
' likely stops from the samples, and raises ImportProgress for each dive.
Imports Alrevo.Converter.DateAndTime
Imports Alrevo.Converter
Imports Alrevo.Logbook
Imports Alrevo.Calculations.Units
Imports System.IO
Imports System.Xml

Namespace Alrevo.Import
    Public Class SeikoObtaVanBook
        Inherits ImportBase

#Region "Events"

        Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)

#End Region

#Region "Variables"

        ''' <summary>
        ''' Holds dive numbers as text from the index, in the same order as m_ImportFiles, so entry
        ''' j belongs to the file at m_ImportFiles(j).
        ''' </summary>
        Private ImportNoArr() As String

#End Region

        Public Sub New()
            m_DefaultPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\DC\DATA"
        End Sub

#Region "Methods"

        Public Overrides Sub CreatePreview()
            Dim loginfile As String
            Dim xmlDoc As New XmlDocument
            Dim node As XmlNode
            Dim xnodelist As XmlNodeList
            Dim curdate As DateTime
            Dim fileName As String
            Dim Count As Integer = 0

            ClearPreview()
            ' m_ImportFile is treated as a folder here: the index file and every log file are
            ' resolved inside it.
            loginfile = m_ImportFile & "\DC_log_man.xml"
            If File.Exists(loginfile) Then
                xmlDoc.XmlResolver = Nothing
                xmlDoc.Load(loginfile)
                xnodelist = xmlDoc.SelectSingleNode("LogList").SelectNodes("LogFile")
                ' Both arrays start at the full node count and are shrunk to the number of files
                ' found. For example, 5 index entries with 3 existing files leave positions 0 to
                ' 2, matching the 3 preview lines. With none found, ReDim to -1 leaves them empty.
                ReDim m_ImportFiles(xnodelist.Count - 1)
                ReDim ImportNoArr(xnodelist.Count - 1)
                For Each node In xnodelist
                    fileName = m_ImportFile & "\" & node.InnerText
                    If File.Exists(fileName) Then
                        curdate = New DateTime(node.Attributes("Year").Value, node.Attributes("Month").Value, node.Attributes("Day").Value)
                        m_PreviewList.Add(node.Attributes("DiveNO").Value & " - " & curdate.ToShortDateString)
                        m_ImportFiles(Count) = fileName
                        ImportNoArr(Count) = node.Attributes("DiveNO").Value
                        Count += 1
                    End If
                Next
                ReDim Preserve m_ImportFiles(Count - 1)
                ReDim Preserve ImportNoArr(Count - 1)
            End If
        End Sub

        Public Overrides Sub Import()
            Dim m_ImportNr As Integer
            Dim m_DiveNr As Integer
            Dim m_Count As Integer
            Dim m_CountAll As Integer
            Dim m_curdepth As Double
            Dim m_prevdepth As Double
            Dim m_showstop As Boolean
            Dim m_Dive As Dive
            Dim m_ProfileB As New ProfileBuilder
            Dim m_CurDate As DateTime
            Dim m_SurfInt As TimeSpan
            Dim xlist As XmlNodeList
            Dim xNode As XmlNode
            Dim xlogdata As XmlNode
            Dim xdoc As New XmlDocument

            ClearDives()
            m_Count = 0
            If m_ImportAll = True Then
                m_CountAll = m_ImportFiles.Length
            Else
                m_CountAll = m_PreviewListSel.Count
            End If
            ' j is the same position used in CreatePreview, so a selected preview index maps
            ' directly to its file and dive number.
            For j = 0 To UBound(m_ImportFiles)
                If m_PreviewListSel.Contains(j) Or m_ImportAll Then
                    m_Dive = New Dive
                    m_ProfileB.Clear()
                    m_DiveNr = GetLastDiveNumber() + 1
                    m_Dive.Number = m_DiveNr
                    m_ImportNr = ImportNoArr(j)
                    xdoc.XmlResolver = Nothing
                    xdoc.Load(m_ImportFiles(j))
                    xNode = xdoc.SelectSingleNode("LogFile")
                    m_Dive.Computer = xNode.Attributes("Model").Value
                    xlogdata = xNode.SelectSingleNode("LogData")
                    m_CurDate = New DateTime(xlogdata.Attributes("Year").Value, xlogdata.Attributes("Month").Value, xlogdata.Attributes("Day").Value, xlogdata.Attributes("EntryTimeHour").Value, xlogdata.Attributes("EntryTimeMin").Value, 0)
                    m_Dive.Divedate = m_CurDate.ToShortDateString
                    m_Dive.Entrytime = Format.ToEntrytime(m_CurDate)
                    m_Dive.Divetime = GetXMLValue(xlogdata.Attributes("DiveTime"), XML.NodeType.TypeInteger)
                    m_Dive.Depth = GetXMLValue(xlogdata.Attributes("MaxDepth"), XML.NodeType.TypeDouble)
                    m_Dive.Watertemp = GetXMLValue(xlogdata.Attributes("WaterTemp"), XML.NodeType.TypeDouble)
                    m_Dive.Altitude = xlogdata.Attributes("AltitudeRank").Value
                    m_ProfileB.Interval = GetXMLValue(xlogdata.Attributes("Sampling"), XML.NodeType.TypeInteger)
                    ' The FreshWater flag becomes the Water code: "1" gives 2, and any other value
                    ' gives 1.
                    If xlogdata.Attributes("FreshWater").Value = "1" Then
                        m_Dive.Water = 2
                    Else
                        m_Dive.Water = 1
                    End If
                    m_SurfInt = New TimeSpan(GetXMLValue(xlogdata.Attributes("SurfTimeHour"), XML.NodeType.TypeInteger), GetXMLValue(xlogdata.Attributes("SurfTimeMin"), XML.NodeType.TypeInteger), 0)
                    m_Dive.Surfint = ToSurfaceInterval(m_SurfInt)
                    ' Only the first FO2Data entry is used. TankSize, StartP and EndP are stored
                    ' scaled by 100, and / yields a Double, so 20000 becomes 200 and 1550 becomes
                    ' 15.5. O2 is set only when the element text is numeric.
                    xlogdata = xNode.SelectSingleNode("FO2List")
                    xlist = xlogdata.SelectNodes("FO2Data")
                    If xlist.Count >= 1 Then
                        xlogdata = xlist.Item(0)
                        m_Dive.Tanksize = GetXMLValue(xlogdata.Attributes("TankSize"), XML.NodeType.TypeInteger) / 100
                        m_Dive.PresS = GetXMLValue(xlogdata.Attributes("StartP"), XML.NodeType.TypeInteger) / 100
                        m_Dive.PresE = GetXMLValue(xlogdata.Attributes("EndP"), XML.NodeType.TypeInteger) / 100
                        If IsNumeric(xlogdata.InnerText) Then
                            m_Dive.O2 = CDbl(xlogdata.InnerText)
                        End If
                    End If
                    xlogdata = xNode.SelectSingleNode("DiveData")
                    m_Dive.City = xlogdata.Attributes("Place").Value
                    m_Dive.Place = xlogdata.Attributes("Site").Value
                    m_Dive.Buddy = xlogdata.Attributes("BuddyName").Value
                    m_Dive.Weather = xlogdata.Attributes("Weather").Value
                    m_Dive.Weight = CDbl(xlogdata.Attributes("Weight").Value)
                    m_Dive.Divesuit = xlogdata.Attributes("Suits").Value
                    m_Dive.Comments = xlogdata.Attributes("Comment").Value
                    xlogdata = xNode.SelectSingleNode("ProfileList")
                    xlist = xlogdata.SelectNodes("Profile")
                    ' Resetting to 0 means the first sample is never marked, since it cannot be an
                    ' ascent from 0.
                    m_prevdepth = 0
                    If xlist.Count > 0 Then
                        ' This loop reuses xNode and overwrites the LogFile node, so every read
                        ' from that node must come before it.
                        For Each xNode In xlist
                            xlogdata = xNode
                            m_curdepth = GetXMLValue(xlogdata, XML.NodeType.TypeDouble)
                            ' A stop is flagged when the rise since the previous sample reaches a
                            ' threshold that depends on the current depth: 4 at 10 or less, 6
                            ' above 10 up to 20, and 8 above 20. For example, 14 then 8 rises 6 at
                            ' depth 8, so it is flagged; 18 then 14 rises 4 at depth 14, below the
                            ' 6 needed.
                            If m_curdepth <= 10 And m_prevdepth - m_curdepth >= 4 Then
                                m_showstop = True
                            ElseIf m_curdepth > 10 And m_curdepth <= 20 And m_prevdepth - m_curdepth >= 6 Then
                                m_showstop = True
                            ElseIf m_curdepth > 20 And m_prevdepth - m_curdepth >= 8 Then
                                m_showstop = True
                            Else
                                m_showstop = False
                            End If
                            m_ProfileB.Append1(m_curdepth, False, False, m_showstop, False, False)
                            m_prevdepth = m_curdepth
                        Next
                        ' Interval was set from Sampling before any sample was appended. After the
                        ' final parameterless Append1, the builder's interval and profile are
                        ' copied to the dive, and dives without samples get no profile.
                        m_ProfileB.Append1()
                        m_Dive.ProfileInt = m_ProfileB.Interval
                        m_Dive.Profile = m_ProfileB(1)
                    End If
                    If m_AddToList = True Then
                        m_DiveList.Add(m_Dive)
                    End If
                    If m_AddToTable = True Then
                        ' Each updated dive takes the front ID of UpdateIDs, which is then
                        ' removed. Once the list is used up, the remaining dives are added as new
                        ' records.
                        If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then
                            m_DiveNr = AddDiveToTable(m_Dive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            m_DiveNr = AddDiveToTable(m_Dive, m_DiveTable)
                        End If
                    End If
                    m_Count = m_Count + 1
                    RaiseEvent ImportProgress(m_ImportNr, m_DiveNr, m_Count, m_CountAll)
                End If
            Next
        End Sub

#End Region

    End Class
End Namespace
