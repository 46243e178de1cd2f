' Reads dive-log XML files whose root is PROFILE, lists their dives for a preview and turns all or
' the selected dives into Logbook.Dive records. CreatePreview and Import walk the same
' REPGROUP/DIVE elements in the same order over the same file array, each with a 1-based counter
' that runs across files, so a preview entry's 0-based index in m_PreviewListSel matches the
' Import counter minus one. Import reads units and device data for each file before its dives and
' passes each chosen dive to the shared ParseDiveNode, which fills the record and builds its
' profiles through ProfileBuilder. ImportProgress fires once per imported dive.
Imports System.Xml

Namespace Alrevo.Import
    Public Class UDCF
        Inherits ImportBase

        Public Enum UnitTypes
            Unknown
            Metric
            Imperial
        End Enum

        ''' <summary>
        ''' ImportNr is the running dive position across all files, AsNr the dive number assigned or
        ''' returned by the table insert, CurCount the dives imported so far and Count the expected
        ''' total.
        ''' </summary>
        Public Event ImportProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
        ''' <summary>
        ''' Set for each file in Import from the UNITS element; the Units property hands it out as a
        ''' String.
        ''' </summary>
        Private m_Units As UnitTypes = UnitTypes.Metric
        ''' <summary>
        ''' The device fields are overwritten for every file, so after Import they hold the values
        ''' of the last file read.
        ''' </summary>
        Private m_DeviceVendor As String = ""
        Private m_DeviceModel As String = ""
        Private m_DeviceVersion As String = ""

        Public ReadOnly Property Units As String
            Get
                Return m_Units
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

        ''' <summary>
        ''' Each entry has the form "number - short date". The number keeps counting across files,
        ''' so two files with 3 and 2 dives give entries 1 to 5.
        ''' </summary>
        Public Overrides Sub CreatePreview()
            Dim xml As New XmlDocument
            Dim node As XmlNode
            Dim nodelist As XmlNodeList, nodelistProfile As XmlNodeList
            Dim DNr As Integer = 1
            Dim k As Integer
            Dim DD As Date

            ClearPreview()

            For k = 0 To UBound(m_ImportFiles)
                m_ImportFile = m_ImportFiles(k)

                ' With no resolver, Load does not fetch external DTDs or entities referenced by
                ' the file.
                xml.XmlResolver = Nothing      'disable external resolution

                xml.Load(m_ImportFile)

                'Dive information
                nodelist = Converter.XML.SelectNodes(xml, "/PROFILE/REPGROUP")
                For Each nodeGroup As XmlNode In nodelist
                    nodelistProfile = Converter.XML.SelectNodes(nodeGroup, "DIVE")

                    For Each node In nodelistProfile
                        Try
                            DD = New Date(Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(node, "DATE/YEAR"), Converter.XML.NodeType.TypeInteger),
                                      Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(node, "DATE/MONTH"), Converter.XML.NodeType.TypeInteger),
                                      Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(node, "DATE/DAY"), Converter.XML.NodeType.TypeInteger),
                                      Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(node, "TIME/HOUR"), Converter.XML.NodeType.TypeInteger),
                                      Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(node, "TIME/MINUTE"), Converter.XML.NodeType.TypeInteger), 0)
                        Catch ex As Exception
                            ' A missing or out-of-range date part makes the Date constructor
                            ' throw, and DD falls back to the default Date. The entry is still
                            ' added, so numbering stays aligned with Import.
                            DD = Nothing
                        End Try
                        m_PreviewList.Add(DNr.ToString & " - " & DD.ToShortDateString)

                        DNr += 1
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' DNr is set once before the file loop and is never reset, so it matches the preview
        ''' numbering. Count resets per file only in import-all mode.
        ''' </summary>
        Public Overrides Sub Import()
            Dim DNr As Integer
            Dim DiveID As Integer
            Dim k As Integer
            Dim TempDive As Logbook.Dive
            Dim xml As New XmlDocument
            Dim node As XmlNode, nodeProfile As XmlNode, nodeDevice As XmlNode
            Dim nodelist As XmlNodeList, nodelistProfile As XmlNodeList
            Dim Count As Integer
            Dim ItemCount As Integer

            Count = 0
            DNr = 1
            For k = 0 To UBound(m_ImportFiles)
                m_ImportFile = m_ImportFiles(k)

                xml.XmlResolver = Nothing      'disable external resolution

                xml.Load(m_ImportFile)

                ' Called at the start of every file, before any of that file's dives are parsed.
                ClearDives()
                m_DeviceVendor = ""

                ' In import-all mode the total is the number of DIVE elements anywhere in this
                ' file, since GetElementsByTagName searches all descendants. Otherwise it is the
                ' number of selected preview entries, and Count keeps running across files.
                If m_ImportAll Then
                    Count = 0
                    ItemCount = xml.GetElementsByTagName("DIVE").Count
                Else
                    ItemCount = m_PreviewListSel.Count
                End If

                'Time & Unit
                nodeProfile = Converter.XML.SelectSingleNode(xml, "/PROFILE/UNITS")
                ' The comparison ignores case. Any other text gives Unknown, which ParseDiveNode
                ' treats like Imperial because it only receives whether the units equal Metric.
                If nodeProfile.InnerText.ToLower = "metric" Then
                    m_Units = UnitTypes.Metric
                ElseIf nodeProfile.InnerText.ToLower = "imperial" Then
                    m_Units = UnitTypes.Imperial
                Else
                    m_Units = UnitTypes.Unknown
                End If

                'Dive computer information
                nodeDevice = Converter.XML.SelectSingleNode(xml, "/PROFILE/DEVICE")
                m_DeviceVendor = Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(nodeDevice, "VENDOR"), Converter.XML.NodeType.TypeString)
                m_DeviceModel = Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(nodeDevice, "MODEL"), Converter.XML.NodeType.TypeString)
                m_DeviceVersion = Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(nodeDevice, "VERSION"), Converter.XML.NodeType.TypeString)

                'Dive information
                nodelist = Converter.XML.SelectNodes(xml, "/PROFILE/REPGROUP")
                For Each nodeGroup As XmlNode In nodelist
                    nodelistProfile = Converter.XML.SelectNodes(nodeGroup, "DIVE")

                    For Each node In nodelistProfile
                        ' DNr is 1-based and the preview selection holds 0-based indices, so the
                        ' third dive overall (DNr 3) is imported when the selection contains 2.
                        If (m_PreviewListSel.Contains(DNr - 1) Or m_ImportAll) Then
                            TempDive = New Logbook.Dive()
                            ' The new number is one past the last dive number, assigned before the
                            ' dive is parsed or stored.
                            DiveID = GetLastDiveNumber() + 1
                            TempDive.Number = DiveID
                            TempDive.Computer = m_DeviceModel

                            ParseDiveNode(node, TempDive, m_Units = UnitTypes.Metric)

                            If m_AddToList Then m_DiveList.Add(TempDive)

                            If m_AddToTable Then
                                ' When updating, each imported dive takes the first remaining id
                                ' from UpdateIDs in order, so the nth imported dive replaces the
                                ' nth id. Once the list is empty, the remaining dives are added as
                                ' new.
                                If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                                    DiveID = AddDiveToTable(TempDive, m_DiveTable, UpdateIDs.Item(0))
                                    UpdateIDs.RemoveAt(0)
                                Else
                                    DiveID = AddDiveToTable(TempDive, m_DiveTable)
                                End If
                            End If

                            Count += 1
                            ' DiveID is the value returned by AddDiveToTable in table mode,
                            ' otherwise the computed number.
                            RaiseEvent ImportProgress(DNr, DiveID, Count, ItemCount)
                        End If
                        DNr += 1
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' Shared, so it needs only a DIVE node and a target record. It fills place, date, surface
        ''' interval, water temperature, altitude and gas first, then builds the sample profiles and
        ''' copies the derived totals.
        ''' </summary>
        Public Shared Sub ParseDiveNode(ByVal NodeDive As XmlNode, ByRef TempDive As Logbook.Dive, ByVal Metric As Boolean)
            Dim ProfileBuilder As New Alrevo.Logbook.ProfileBuilder
            Dim s As String
            Dim value As Double, val1, val2, val3 As Double
            Dim DD As Date
            Dim Alarm_Deco, DeltaProfile, Interval As Boolean
            Dim DataDepth As Single
            Dim NodeProfile As XmlNode

            'Dive information
            TempDive.Place = Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeDive, "PLACE"), Converter.XML.NodeType.TypeString)
            Try
                DD = New Date(Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeDive, "DATE/YEAR"), Converter.XML.NodeType.TypeInteger),
                          Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeDive, "DATE/MONTH"), Converter.XML.NodeType.TypeInteger),
                          Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeDive, "DATE/DAY"), Converter.XML.NodeType.TypeInteger),
                          Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeDive, "TIME/HOUR"), Converter.XML.NodeType.TypeInteger),
                          Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeDive, "TIME/MINUTE"), Converter.XML.NodeType.TypeInteger), 0)
            Catch ex As Exception
                DD = Nothing
            End Try
            ' After a failed date parse, Divedate and Entrytime are built from the default Date.
            TempDive.Divedate = DD.ToShortDateString
            TempDive.Entrytime = Converter.Format.ToEntrytime(DD)
            s = Converter.XML.SelectSingleNode(NodeDive, "SURFACEINTERVAL").InnerText
            ' "infinity" in any case leaves Surfint untouched; any other text is stored as
            ' written.
            If s.ToLower <> "infinity" Then TempDive.Surfint = s
            TempDive.Watertemp = Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeDive, "TEMPERATURE"), Converter.XML.NodeType.TypeDouble)
            value = Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeDive, "DENSITY"), Converter.XML.NodeType.TypeDouble)
            TempDive.Altitude = Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeDive, "ALTITUDE"), Converter.XML.NodeType.TypeString)
            ' Exact equality against 0.21 and 0.79 marks air. Any other mix becomes two lines, for
            ' example O2 0.5 and N2 0.5 give "O2 = 50%" and "N2 = 50%".
            If Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeDive, "GASES/MIX/O2"), Converter.XML.NodeType.TypeDouble) = 0.21 And Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeDive, "GASES/MIX/N2"), Converter.XML.NodeType.TypeDouble) = 0.79 Then
                TempDive.Gas = "AIR"
            Else
                s = "O2 = " & Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeDive, "GASES/MIX/O2"), Converter.XML.NodeType.TypeDouble) * 100 & "%" & vbCrLf
                s = s & "N2 = " & Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeDive, "GASES/MIX/N2"), Converter.XML.NodeType.TypeDouble) * 100 & "%"

                TempDive.Gas = s
            End If

            'Profile
            NodeProfile = Converter.XML.SelectSingleNode(NodeDive, "SAMPLES")
            ' Alarm flags collect from ALARM elements and are attached to the next depth sample,
            ' then cleared.
            ProfileBuilder.Clear()
            Alarm_Deco = False
            Dim Alarm_RBT As Boolean = False
            Dim Alarm_Ascent As Boolean = False
            Dim Alarm_Error As Boolean = False
            Dim Alarm_Breath As Boolean = False

            'Profile
            If Converter.XML.NodeExists(NodeProfile, "DELTA") Then
                ProfileBuilder.Interval = Converter.XML.GetXMLValue(Converter.XML.SelectSingleNode(NodeProfile, "DELTA"), Converter.XML.NodeType.TypeInteger)
                DeltaProfile = True
            Else
                DeltaProfile = False
                Interval = False
            End If

            ' Samples are handled in document order. That order decides which depth gets which
            ' alarms and when PPO2 groups are flushed.
            For Each node As XmlNode In NodeProfile.ChildNodes
                If node.Name.ToUpper = "D" Then
                    'Depth 
                    DataDepth = Converter.XML.GetXMLValue(node, Converter.XML.NodeType.TypeDouble)
                    ' Depths not marked metric are converted with ToMeter, and negative readings
                    ' are clamped to zero before they are appended.
                    If Metric = False Then DataDepth = Alrevo.Calculations.Units.ToMeter(DataDepth)
                    If DataDepth < 0.0! Then DataDepth = 0.0!

                    'Append profile
                    ProfileBuilder.Append1(DataDepth, Alarm_Deco, Alarm_RBT, Alarm_Ascent, Alarm_Error, Alarm_Breath)
                    ' Clearing here ties each alarm to exactly one depth sample, the first D
                    ' element that follows it.
                    Alarm_Deco = False
                    Alarm_RBT = False
                    Alarm_Ascent = False
                    Alarm_Error = False
                    Alarm_Breath = False
                ElseIf node.Name.ToUpper = "T" Then
                    'Time interval
                    value = Converter.XML.GetXMLValue(node, Converter.XML.NodeType.TypeDouble)
                    If DeltaProfile = False AndAlso Interval = False Then
                        If value > 0 Then
                            ProfileBuilder.Interval = value * 60
                            Interval = True
                        End If
                    End If
                ElseIf node.Name.ToUpper = "ALARM" Then
                    s = Converter.XML.GetXMLValue(node, Converter.XML.NodeType.TypeString)

                    ' Names are matched case-sensitively; unrecognised alarm text is ignored.
                    Select Case s
                        Case "DECO"
                            Alarm_Deco = True
                        Case "RBT"
                            Alarm_RBT = True
                        Case "ASCENT"
                            Alarm_Ascent = True
                        Case "ERROR"
                            Alarm_Error = True
                        Case "BREATH"
                            Alarm_Breath = True
                    End Select


                ElseIf node.Name.ToUpper = "TEMPERATURE" Then
                    'Temperature
                    value = Alrevo.Calculations.Units.KelvinToCelsius(Converter.XML.GetXMLValue(node, Converter.XML.NodeType.TypeDouble))
                    ' The converted temperature goes to profile 2 as its own series, separate from
                    ' the depth samples.
                    ProfileBuilder.Append2(value)
                ElseIf node.Name.ToUpper = "PPO2" Then
                    'PPO2
                    Select Case Converter.XML.GetXMLValue(node.Attributes("sensor"), Converter.XML.NodeType.TypeString)
                        Case "1"
                            val1 = Converter.XML.GetXMLValue(node, Converter.XML.NodeType.TypeDouble)
                        Case "2"
                            val2 = Converter.XML.GetXMLValue(node, Converter.XML.NodeType.TypeDouble)
                        Case "3"
                            val3 = Converter.XML.GetXMLValue(node, Converter.XML.NodeType.TypeDouble)
                    End Select
                    ' A group is written once, when the next sibling is not PPO2. Three
                    ' consecutive PPO2 elements for sensors 1, 2 and 3 therefore produce one
                    ' Append5 call.
                    If node.NextSibling Is Nothing OrElse node.NextSibling.Name.ToUpper <> "PPO2" Then ProfileBuilder.Append5(val1, val2, val3)
                End If
            Next

            ' CalcValues must run before MaxDepth, DiveTime and the profile strings are read.
            ProfileBuilder.CalcValues()
            TempDive.Depth = ProfileBuilder.MaxDepth
            TempDive.Divetime = ProfileBuilder.DiveTime
            TempDive.ProfileInt = ProfileBuilder.Interval
            TempDive.Profile = ProfileBuilder.Profile(1)
            ' Profile2 and Profile5 are only assigned when non-empty, so otherwise they keep
            ' whatever the record already held.
            If ProfileBuilder.Profile(2) <> "" Then TempDive.Profile2 = ProfileBuilder.Profile(2)
            If ProfileBuilder.Profile(5) <> "" Then
                TempDive.Profile5 = ProfileBuilder.Profile(5)
                ' Any PPO2 data marks the dive as a CCR dive.
                TempDive.SupplyType = Logbook.eSupplyType.CCR
            End If
        End Sub

    End Class

End Namespace
