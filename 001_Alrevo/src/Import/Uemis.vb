' Converts a dive computer's XML exports into logbook dives. CreatePreview loads each file in
' m_ImportFiles and adds a "number - date" line per readable file so the user can choose which to
' import. Import then walks the same file array and takes each file whose index is in
' m_PreviewListSel, or every file when m_ImportAll is set. It fills a Dive from the dive file and,
' when a companion profile file exists, adds temperatures, tanks and a five-channel profile built
' with ProfileBuilder. Each finished dive goes to the list and/or the table, and ImportProgress
' fires after each one.
Imports System.Xml
Imports Alrevo.Converter
Imports Alrevo.Logbook
Imports Alrevo.Tools

Namespace Alrevo.Import
''' <summary>
''' Relies on ImportBase for the file array, preview list, selection, import flags and the helpers
''' ClearPreview, ClearDives, GetLastDiveNumber and AddDiveToTable.
''' </summary>
Public Class Uemis
    Inherits ImportBase

    ''' <summary>
    ''' Raised once per imported dive. It carries the number read from the file, the number given in
    ''' the logbook, how many dives are done so far, and the total fixed before the loop started.
    ''' </summary>
    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)

    ''' <summary>
    ''' Raised only by CreatePreview, at most once per call, with the count of files that could not
    ''' be read.
    ''' </summary>
    Public Event ImportError(ErrorMessage As String)

    ''' <summary>
    ''' Rebuilds the preview with one entry per readable file, in file order. Any exception while
    ''' handling a file counts that file as skipped, and the loop moves on to the next file. This
    ''' covers malformed XML, a missing "dive" root or an unconvertible value.
    ''' </summary>
    Public Overrides Sub CreatePreview()
        Dim AsNr As Integer
        Dim Dte As Date
        Dim xmlDoc As New XmlDocument()
        Dim nErrorCount As Integer = 0
        ' Clearing first keeps repeated preview calls from piling up old entries.
        ClearPreview()
        For iFile = 0 To UBound(m_ImportFiles)
            m_ImportFile = m_ImportFiles(iFile)
            Dim xmlNodeLst As XmlNodeList
            Dim xmlNode As XmlNode
            ' Setting the resolver to Nothing stops Load from fetching external resources, such as
            ' DTDs, that the file refers to.
            xmlDoc.XmlResolver = Nothing
            Try
                xmlDoc.Load(m_ImportFile)
                ' Matches only a root element named "dive". For any other root the result is
                ' Nothing, the next line throws, and the Catch counts the file.
                xmlNode = xmlDoc.SelectSingleNode("dive")
                AsNr = XML.GetXMLValue(xmlNode.SelectSingleNode("dive_no"), XML.NodeType.TypeInteger)
                Dte = XML.GetXMLValue(xmlNode.SelectSingleNode("date"), XML.NodeType.TypeDate)
                ' With dive_no 42 the entry reads "42 - " followed by the date and time in the
                ' current culture's format.
                m_PreviewList.Add(AsNr & " - " & Dte.ToString)
            Catch ex As Exception
                nErrorCount += 1
            End Try
        Next
        ' One summary message covers all failures instead of one event per file.
        If nErrorCount > 0 Then
            RaiseEvent ImportError(nErrorCount & " invalid dive.xml files skipped.")
        End If
    End Sub

    ''' <summary>
    ''' Builds one Dive per selected file. This method has no Try block, so an unreadable file or a
    ''' missing required node raises out of the loop. Dives already added before that point stay in
    ''' the list or table.
    ''' </summary>
    Public Overrides Sub Import()
        Dim DiveNr As Integer
        Dim AsNr As Integer
        Dim newDive As Dive
        Dim nCountTotal As Integer
        Dim nCountCur As Integer
        Dim PBuilder As New ProfileBuilder
        Dim sWater As String
        Dim DiveTime As Date
        Dim Depth As Integer
        Dim iTemplate As Integer
        Dim newSample As Single
        Dim newST As Single
        Dim sCurValue As String
        Dim bWarning As Boolean
        Dim xmlDoc As New XmlDocument()
        Dim xmlNode As XmlNode
        Dim xmlNodeLst As XmlNodeList
        Dim xmlReading As XmlNode
        Dim xmlSettings As XmlNode
        Dim dctTank As New Dictionary(Of Integer, Tank)
        Dim dctTankU As New Dictionary(Of Integer, Tank)
        Dim newTank As Tank
        Dim newTankPres As Double
        Dim newTemp As Double
        Dim newWaterPressure As Double
        Dim nCNS As Integer
        Dim nDecoTime As Integer
        Dim nDepth As Integer
        Dim nDepth_Max As Integer
        Dim nRGT As Integer
        Dim nStopTime As Integer
        Dim nTankID As Integer
        Dim newPres_1 As Double
        Dim newPres_2 As Double
        Dim newPres_3 As Double
        ' Depths and water pressures in the files are hundredths. For example, 2345 becomes 23.45.
        Dim DepthDivider As Double = 100
        ' The progress total is either every file or just the number of selected indices, matching
        ' how many times the loop reports.
        If m_ImportAll Then
            nCountTotal = m_ImportFiles.Length
        Else
            nCountTotal = m_PreviewListSel.Count
        End If
        nCountCur = 0
        AsNr = 1
        ' Drops the dives collected by an earlier run before new ones are added.
        ClearDives()
        For iFile = 0 To UBound(m_ImportFiles)
            ' The selection holds indices into m_ImportFiles, and m_ImportAll bypasses it
            ' entirely.
            If m_PreviewListSel.Contains(iFile) Or m_ImportAll Then
                newDive = New Dive
                m_ImportFile = m_ImportFiles(iFile)
                Dim iTankType_bottom As eTankType
                Dim iTankType_travel As eTankType
                Dim iTankType_deco As eTankType
                xmlDoc.XmlResolver = Nothing
                xmlDoc.Load(m_ImportFile)
                xmlSettings = xmlDoc.SelectSingleNode("dive")
                AsNr = XML.GetXMLValue(xmlSettings.SelectSingleNode("dive_no"), XML.NodeType.TypeInteger)
                ' Either keeps the file's own dive number or asks GetLastDiveNumber for the next
                ' number, once for each dive.
                If m_KeepDiveNumbers Then
                    DiveNr = AsNr
                Else
                    DiveNr = GetLastDiveNumber() + 1
                End If
                newDive.Number = DiveNr
                newDive.Computer = "Uemis SDA"
                ' The date node holds both date and time. It is split into a short date string and
                ' an entry time.
                DiveTime = XML.GetXMLValue(xmlSettings.SelectSingleNode("date"), XML.NodeType.TypeDate)
                newDive.Divedate = DiveTime.ToShortDateString
                newDive.Entrytime = Format.ToEntrytime(DiveTime)
                newDive.Divetime = XML.GetXMLValue(xmlSettings.SelectSingleNode("duration"), XML.NodeType.TypeDouble)
                ' A depth node of 2345 gives a dive depth of 23.45.
                newDive.Depth = XML.GetXMLValue(xmlSettings.SelectSingleNode("depth"), XML.NodeType.TypeInteger) / DepthDivider
                newDive.Comments = XML.GetXMLValue(xmlSettings.SelectSingleNode("notes"), XML.NodeType.TypeString)
                sWater = XML.GetXMLValue(xmlSettings.SelectSingleNode("water"), XML.NodeType.TypeString)
                ' Only the exact text "Seawater" gives salt water. Anything else, including an
                ' empty value, is stored as fresh water.
                If sWater = "Seawater" Then
                    newDive.Water = eWaterType.Salt
                Else
                    newDive.Water = eWaterType.Fresh
                End If
                ' The divespot element must exist. If it is missing, xmlNode is Nothing and the
                ' following lookups throw.
                xmlNode = xmlSettings.SelectSingleNode("divespot")
                newDive.Place = XML.GetXMLValue(xmlNode.SelectSingleNode("name"), XML.NodeType.TypeString)
                newDive.City = XML.GetXMLValue(xmlNode.SelectSingleNode("town"), XML.NodeType.TypeString)
                newDive.Country = XML.GetXMLValue(xmlNode.SelectSingleNode("country"), XML.NodeType.TypeString)
                newDive.Altitude = XML.GetXMLValue(xmlNode.SelectSingleNode("altitude"), XML.NodeType.TypeString)
                ' Only the first gear item is read. The suit is three values joined with ", ", so
                ' empty parts still leave their separators behind, as in ", , ".
                xmlNode = xmlSettings.SelectSingleNode("gear/item")
                sCurValue = XML.GetXMLValue(xmlNode.SelectSingleNode("u8DiveSuit"), XML.NodeType.TypeString)
                sCurValue &= ", " & XML.GetXMLValue(xmlNode.SelectSingleNode("u8DiveSuitType"), XML.NodeType.TypeString)
                sCurValue &= ", " & XML.GetXMLValue(xmlNode.SelectSingleNode("u8SuitThickness"), XML.NodeType.TypeString)
                newDive.Divesuit = sCurValue
                newDive.Weight = XML.GetXMLValue(xmlNode.SelectSingleNode("f32Weight"), XML.NodeType.TypeDouble)
                ' Tank material texts map to Alu, Steel or Unknown. The three results are applied
                ' later to the bottom (ID 0), travel (ID 2) and deco (ID 1) tanks.
                Select Case XML.GetXMLValue(xmlNode.SelectSingleNode("u8BottomTankType"), XML.NodeType.TypeString)
                    Case "Aluminium"
                        iTankType_bottom = eTankType.Alu
                    Case "Steel"
                        iTankType_bottom = eTankType.Steel
                    Case Else
                        iTankType_bottom = eTankType.Unknown
                End Select
                Select Case XML.GetXMLValue(xmlNode.SelectSingleNode("u8TravelTankType"), XML.NodeType.TypeString)
                    Case "Aluminium"
                        iTankType_travel = eTankType.Alu
                    Case "Steel"
                        iTankType_travel = eTankType.Steel
                    Case Else
                        iTankType_travel = eTankType.Unknown
                End Select
                Select Case XML.GetXMLValue(xmlNode.SelectSingleNode("u8DecoTankType"), XML.NodeType.TypeString)
                    Case "Aluminium"
                        iTankType_deco = eTankType.Alu
                    Case "Steel"
                        iTankType_deco = eTankType.Steel
                    Case Else
                        iTankType_deco = eTankType.Unknown
                End Select
                ' Each buddy is formatted by Buddy.BuddyToString and followed by ", ". TrimEnd
                ' then removes every trailing comma and space, so no buddies gives an empty
                ' string.
                xmlNodeLst = xmlSettings.SelectNodes("buddies/item")
                sCurValue = ""
                For Each xmlNode In xmlNodeLst
                    sCurValue &= Buddy.BuddyToString(XML.GetXMLValue(xmlNode.SelectSingleNode("contact/first_name"), XML.NodeType.TypeString), XML.GetXMLValue(xmlNode.SelectSingleNode("contact/last_name"), XML.NodeType.TypeString)) & ", "
                Next
                newDive.Buddy = sCurValue.TrimEnd(", ".ToCharArray)

                ' The profile file sits next to the dive file, with "dive" replaced by "obtavan"
                ' in the file name only, so "dive42.xml" gives "obtavan42.xml". Replace hits every
                ' occurrence in the name. If that file is missing, the dive is still added, but
                ' without temperatures, CNS, tanks or profile.
                sCurValue = File.PathOnly(m_ImportFile) & "\" & File.FileOnly(m_ImportFile).Replace("dive", "obtavan")
                If IO.File.Exists(sCurValue) Then
                    ' One ProfileBuilder serves all dives, so it is cleared for each file. Its
                    ' interval of 5 is stored later as the dive's ProfileInt.
                    PBuilder.Clear()
                    PBuilder.Interval = 5
                    ' Loading the profile file replaces the dive document held in the same
                    ' XmlDocument, and xmlSettings now points at the profile root.
                    xmlDoc.XmlResolver = Nothing
                    xmlDoc.Load(sCurValue)
                    xmlSettings = xmlDoc.SelectSingleNode("obtavan")
                    ' Temperatures are stored in tenths, so 235 becomes 23.5.
                    newDive.Airtemp = XML.GetXMLValue(xmlSettings.SelectSingleNode("pre_dive/ambient/temperature"), XML.NodeType.TypeInteger) / 10
                    newDive.Watertemp = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/water_temp_min"), XML.NodeType.TypeInteger) / 10
                    newDive.CNS = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/physio/cns"), XML.NodeType.TypeInteger)

                    ' Tanks are keyed by ID, where 0 is bottom, 1 is deco and 2 is travel. The
                    ' dictionary is emptied per dive so tanks from the previous file do not carry
                    ' over.
                    dctTank.Clear()
                    iTemplate = XML.GetXMLValue(xmlSettings.SelectSingleNode("pre_dive/gas/template"), XML.NodeType.TypeInteger)
                    ' The gas template picks the tank set. Template 0 is air with one bottom tank,
                    ' and templates 1, 2 and 3 are nitrox sets with one, two and three tanks. Any
                    ' other value adds no tanks.
                    Select Case iTemplate
                        Case = 0
                            xmlNode = xmlSettings.SelectSingleNode("pre_dive/gas/air/bottom_tank")
                            newTank = New Tank(0, "air_bottom_tank", XML.GetXMLValue(xmlNode.SelectSingleNode("oxygen"), XML.NodeType.TypeDouble))
                            newTank.Tanksize = XML.GetXMLValue(xmlNode.SelectSingleNode("size"), XML.NodeType.TypeDouble)
                            newTank.MaxPPO2 = XML.GetXMLValue(xmlNode.SelectSingleNode("max_po2"), XML.NodeType.TypeDouble)
                            ' Tank pressures are hundredths, so 20000 becomes 200.
                            newTank.PresS = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/bottom_tank/pressure_start"), XML.NodeType.TypeDouble) / 100
                            newTank.PresE = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/bottom_tank/pressure_end"), XML.NodeType.TypeDouble) / 100
                            newTank.Tanktype = iTankType_bottom
                            dctTank.Add(newTank.ID, newTank)
                        ' Same layout as template 0, reading gas settings from the nitrox_1
                        ' branch.
                        Case = 1
                            xmlNode = xmlSettings.SelectSingleNode("pre_dive/gas/nitrox_1/bottom_tank")
                            newTank = New Tank(0, "nitrox_1_bottom_tank", XML.GetXMLValue(xmlNode.SelectSingleNode("oxygen"), XML.NodeType.TypeDouble))
                            newTank.Tanksize = XML.GetXMLValue(xmlNode.SelectSingleNode("size"), XML.NodeType.TypeDouble)
                            newTank.MaxPPO2 = XML.GetXMLValue(xmlNode.SelectSingleNode("max_po2"), XML.NodeType.TypeDouble)
                            newTank.PresS = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/bottom_tank/pressure_start"), XML.NodeType.TypeDouble) / 100
                            newTank.PresE = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/bottom_tank/pressure_end"), XML.NodeType.TypeDouble) / 100
                            newTank.Tanktype = iTankType_bottom
                            dctTank.Add(newTank.ID, newTank)
                        ' Template 2 adds a deco tank with ID 1 after the bottom tank. It takes
                        ' its pressures from the deco_tank branch of the dive data and uses the
                        ' deco tank material.
                        Case = 2
                            xmlNode = xmlSettings.SelectSingleNode("pre_dive/gas/nitrox_2/bottom_tank")
                            newTank = New Tank(0, "nitrox_2_bottom_tank", XML.GetXMLValue(xmlNode.SelectSingleNode("oxygen"), XML.NodeType.TypeDouble))
                            newTank.Tanksize = XML.GetXMLValue(xmlNode.SelectSingleNode("size"), XML.NodeType.TypeDouble)
                            newTank.MaxPPO2 = XML.GetXMLValue(xmlNode.SelectSingleNode("max_po2"), XML.NodeType.TypeDouble)
                            newTank.PresS = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/bottom_tank/pressure_start"), XML.NodeType.TypeDouble) / 100
                            newTank.PresE = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/bottom_tank/pressure_end"), XML.NodeType.TypeDouble) / 100
                            newTank.Tanktype = iTankType_bottom
                            dctTank.Add(newTank.ID, newTank)
                            xmlNode = xmlSettings.SelectSingleNode("pre_dive/gas/nitrox_2/deco_tank")
                            newTank = New Tank(1, "nitrox_2_deco_tank", XML.GetXMLValue(xmlNode.SelectSingleNode("oxygen"), XML.NodeType.TypeDouble))
                            newTank.Tanksize = XML.GetXMLValue(xmlNode.SelectSingleNode("size"), XML.NodeType.TypeDouble)
                            newTank.MaxPPO2 = XML.GetXMLValue(xmlNode.SelectSingleNode("max_po2"), XML.NodeType.TypeDouble)
                            newTank.PresS = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/deco_tank/pressure_start"), XML.NodeType.TypeDouble) / 100
                            newTank.PresE = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/deco_tank/pressure_end"), XML.NodeType.TypeDouble) / 100
                            newTank.Tanktype = iTankType_deco
                            dctTank.Add(newTank.ID, newTank)
                        ' Template 3 adds bottom, deco and travel tanks with IDs 0, 1 and 2.
                        Case = 3
                            xmlNode = xmlSettings.SelectSingleNode("pre_dive/gas/nitrox_3/bottom_tank")
                            newTank = New Tank(0, "nitrox_3_bottom_tank", XML.GetXMLValue(xmlNode.SelectSingleNode("oxygen"), XML.NodeType.TypeDouble))
                            newTank.Tanksize = XML.GetXMLValue(xmlNode.SelectSingleNode("size"), XML.NodeType.TypeDouble)
                            newTank.MaxPPO2 = XML.GetXMLValue(xmlNode.SelectSingleNode("max_po2"), XML.NodeType.TypeDouble)
                            newTank.PresS = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/bottom_tank/pressure_start"), XML.NodeType.TypeDouble) / 100
                            newTank.PresE = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/bottom_tank/pressure_end"), XML.NodeType.TypeDouble) / 100
                            newTank.Tanktype = iTankType_bottom
                            dctTank.Add(newTank.ID, newTank)
                            xmlNode = xmlSettings.SelectSingleNode("pre_dive/gas/nitrox_3/deco_tank")
                            newTank = New Tank(1, "nitrox_3_deco_tank", XML.GetXMLValue(xmlNode.SelectSingleNode("oxygen"), XML.NodeType.TypeDouble))
                            newTank.Tanksize = XML.GetXMLValue(xmlNode.SelectSingleNode("size"), XML.NodeType.TypeDouble)
                            newTank.MaxPPO2 = XML.GetXMLValue(xmlNode.SelectSingleNode("max_po2"), XML.NodeType.TypeDouble)
                            newTank.PresS = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/deco_tank/pressure_start"), XML.NodeType.TypeDouble) / 100
                            newTank.PresE = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/deco_tank/pressure_end"), XML.NodeType.TypeDouble) / 100
                            newTank.Tanktype = iTankType_deco
                            dctTank.Add(newTank.ID, newTank)
                            ' The travel tank gets ID 2 and the travel tank material read from the
                            ' gear item.
                            xmlNode = xmlSettings.SelectSingleNode("pre_dive/gas/nitrox_3/travel_tank")
                            newTank = New Tank(2, "nitrox_3_travel_tank", XML.GetXMLValue(xmlNode.SelectSingleNode("oxygen"), XML.NodeType.TypeDouble))
                            newTank.Tanksize = XML.GetXMLValue(xmlNode.SelectSingleNode("size"), XML.NodeType.TypeDouble)
                            newTank.MaxPPO2 = XML.GetXMLValue(xmlNode.SelectSingleNode("max_po2"), XML.NodeType.TypeDouble)
                            newTank.PresS = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/travel_tank/pressure_start"), XML.NodeType.TypeDouble) / 100
                            newTank.PresE = XML.GetXMLValue(xmlSettings.SelectSingleNode("post_dive/dive_data/travel_tank/pressure_end"), XML.NodeType.TypeDouble) / 100
                            newTank.Tanktype = iTankType_travel
                            dctTank.Add(newTank.ID, newTank)
                    End Select

                    ' Collects only the tanks named as active_tank in at least one reading, in the
                    ' order they are first used. Tanks that were configured but never breathed are
                    ' left out.
                    dctTankU.Clear()
                    xmlNodeLst = xmlSettings.SelectNodes("dive/reading")
                    ' The first reading's hold_depth becomes the reference depth. Because the
                    ' target is an Integer, the scaled value is rounded, so 300 gives 3.
                    nDepth_Max = XML.GetXMLValue(xmlSettings.SelectSingleNode("dive/reading/hold_depth"), XML.NodeType.TypeInteger) / DepthDivider
                    ' The last known pressure of each tank is carried forward. A reading with zero
                    ' or no pressure for the active tank repeats the previous value, and a tank
                    ' not used yet stays at 0.
                    newPres_1 = 0
                    newPres_2 = 0
                    newPres_3 = 0
                    For Each xmlReading In xmlNodeLst
                        ' Each sample's water pressure is scaled by the same divider as depth and
                        ' becomes the profile's depth channel.
                        newWaterPressure = XML.GetXMLValue(xmlReading.SelectSingleNode("water_pressure"), XML.NodeType.TypeDouble) / DepthDivider
                        newTemp = XML.GetXMLValue(xmlReading.SelectSingleNode("dive_temperature"), XML.NodeType.TypeDouble) / 10
                        nCNS = XML.GetXMLValue(xmlReading.SelectSingleNode("cns"), XML.NodeType.TypeInteger)
                        nRGT = XML.GetXMLValue(xmlReading.SelectSingleNode("rgt"), XML.NodeType.TypeInteger)
                        nStopTime = XML.GetXMLValue(xmlReading.SelectSingleNode("hold_time"), XML.NodeType.TypeInteger)
                        nDepth = XML.GetXMLValue(xmlReading.SelectSingleNode("hold_depth"), XML.NodeType.TypeInteger) / DepthDivider
                        ' A hold depth equal to the reference is taken as a no-decompression stop:
                        ' hold_time is kept as stop time, and deco time and depth are zeroed. Any
                        ' other depth is a deco stop. For example, with a reference of 3, a
                        ' reading of 600 with hold_time 2 gives a deco time of 2 at depth 6 and a
                        ' stop time of 0.
                        If nDepth = nDepth_Max Then
                            nDecoTime = 0
                            nDepth = 0
                        Else
                            nDecoTime = nStopTime
                            nStopTime = 0
                        End If
                        nTankID = XML.GetXMLValue(xmlReading.SelectSingleNode("active_tank"), XML.NodeType.TypeInteger)
                        ' Tank IDs not defined by the template are still recorded in the profile,
                        ' but they never enter the tank list.
                        If dctTank.ContainsKey(nTankID) AndAlso Not dctTankU.ContainsKey(nTankID) Then
                            dctTankU.Add(nTankID, dctTank(nTankID))
                        End If
                        newTankPres = XML.GetXMLValue(xmlReading.SelectSingleNode("tank_pressure"), XML.NodeType.TypeDouble) / 100
                        ' Only IDs 0, 1 and 2 update a pressure channel. Pressures reported for
                        ' any other ID are ignored.
                        If newTankPres > 0 Then
                            Select Case nTankID
                                Case = 0
                                    newPres_1 = newTankPres
                                Case = 1
                                    newPres_2 = newTankPres
                                Case = 2
                                    newPres_3 = newTankPres
                            End Select
                        End If
                        ' Two specific warning_1 values set the warning flag. Every other value
                        ' clears it for this sample.
                        Select Case XML.GetXMLValue(xmlReading.SelectSingleNode("warning_1"), XML.NodeType.TypeString)
                            Case "1845494785"
                                bWarning = True
                            Case "3724544001"
                                bWarning = True
                            Case Else
                                bWarning = False
                        End Select
                        ' Each reading appends exactly one sample to each of the five channels, so
                        ' all channels stay the same length. Values this format does not provide
                        ' are filled with zeros or False.
                        PBuilder.Append1(newWaterPressure, False, False, bWarning, False, False)
                        PBuilder.Append2(newTemp, newPres_1, nTankID, nRGT)
                        PBuilder.Append3(newPres_2, newPres_3, 0, 0)
                        PBuilder.Append4(nStopTime, nDecoTime, nDepth)
                        PBuilder.Append5(0, 0, 0, 0, nCNS, 0)
                    Next

                    ' The tank with ID 0 fills the dive's main tank fields, and every other used
                    ' tank goes to TankList. If no reading named a defined tank, both the main
                    ' fields and TankList are left as they were.
                    If dctTankU.Count > 0 Then
                        newDive.TankList.Clear()
                        For Each kvp In dctTankU
                            If kvp.Value.ID = 0 Then
                                newDive.Tanksize = kvp.Value.Tanksize
                                newDive.O2 = kvp.Value.O2
                                newDive.MaxPPO2 = kvp.Value.MaxPPO2
                                newDive.PresS = kvp.Value.PresS
                                newDive.PresE = kvp.Value.PresE
                                newDive.Tanktype = kvp.Value.Tanktype
                            Else
                                newDive.TankList.Add(kvp.Value)
                            End If
                        Next
                    End If
                    ' Run after all samples are in and before the channels are read out, so the
                    ' stored profile gets the corrected start values.
                    PBuilder.FixZeroValuesAtStart()
                    newDive.ProfileInt = PBuilder.Interval
                    ' The builder's default indexer returns channels 1 to 5, which map onto the
                    ' Profile to Profile5 fields.
                    newDive.Profile = PBuilder(1)
                    newDive.Profile2 = PBuilder(2)
                    newDive.Profile3 = PBuilder(3)
                    newDive.Profile4 = PBuilder(4)
                    newDive.Profile5 = PBuilder(5)
                End If

                ' The list and the table are independent targets. A dive can go to one, both or
                ' neither.
                If m_AddToList Then
                    m_DiveList.Add(newDive)
                End If
                If m_AddToTable Then
                    ' When updating, existing IDs are used in order, and each one is removed once
                    ' used. After they run out, the remaining dives are added as new rows.
                    If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                        DiveNr = AddDiveToTable(newDive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        DiveNr = AddDiveToTable(newDive, m_DiveTable)
                    End If
                End If
                nCountCur += 1
                ' AsNr is the number from the file. DiveNr is the number returned by
                ' AddDiveToTable when the table is filled, otherwise the number assigned above.
                RaiseEvent ImportProgress(AsNr, DiveNr, nCountCur, nCountTotal)
            End If
        Next
    End Sub

End Class
End Namespace
