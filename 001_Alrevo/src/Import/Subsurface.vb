' Reads dive logs from an XML file with an obtavan root, where dive elements sit directly under
' dives or, when none are found there, under dives/trip. CreatePreview lists each dive as its
' number and date so the user can pick entries. Import then walks the same node list and keeps
' only the zero-based positions held in m_PreviewListSel, unless m_ImportAll is set. For files
' whose version attribute is 3 or higher, dive sites are first gathered into a dictionary by UUID
' and looked up per dive through divesiteid; older files carry the site inline in a location
' element. Each dive's samples are fed through one reused ProfileBuilder, and finished dives go to
' the list, the table, or both, with ImportProgress raised after each.
Namespace Alrevo.Import
''' <summary>
''' Imports a obtavan XML file in which dives sit either directly under dives or inside trip
''' elements, with a preview of the dives first.
''' </summary>
Public Class Subsurface
    Inherits ImportBase

    ''' <summary>
    ''' Holds one site element's values between the site pass and the dive pass of Import; GPS stays
    ''' as raw text and is split only when a dive links to the site.
    ''' </summary>
    Private Class SubDivesite
        Public Property UUID As String
        Public Property Name As String
        Public Property GPS As String
        Public Property Notes As String
        Public Property Country As String
    End Class

    ''' <summary>
    ''' Raised once per imported dive with the number read from the file, the number the dive
    ''' received when stored, the running count of imported dives and the expected total.
    ''' </summary>
    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)

    ''' <summary>
    ''' Entries are added in document order, so each entry's index must match the position counter
    ''' Import keeps over the same node list; both methods must select nodes the same way.
    ''' </summary>
    Public Overrides Sub CreatePreview()
        Dim XmlDoc As New System.Xml.XmlDocument
        Dim Dike As System.Xml.XmlNodeList
        Dim dNumber As String
        Dim dDate As Date

        ClearPreview()

        XmlDoc.XmlResolver = Nothing ' Information external Ressourcen nicht auflösen
        XmlDoc.Load(m_ImportFile)

        ' Trip-nested dives are read only when no dive sits directly under dives, so a file mixing
        ' both layouts yields just the direct ones.
        Dike = Converter.XML.SelectNodes(XmlDoc, "/obtavan/dives/dive")

        If Dike.Count = 0 Then
            Dike = Converter.XML.SelectNodes(XmlDoc, "/obtavan/dives/trip/dive")
        End If

        For Each DiveNode As System.Xml.XmlNode In Dike
            dNumber = CStr(Converter.XML.GetXMLValue(DiveNode.Attributes("number"), Converter.XML.NodeType.TypeString))
            dDate = CDate(Converter.XML.GetXMLValue(DiveNode.Attributes("date"), Converter.XML.NodeType.TypeDate))
            ' An entry reads like the dive number, a dash, then the short date in the current
            ' culture.
            m_PreviewList.Add(dNumber & " - " & dDate.ToShortDateString)
        Next

    End Sub

    Public Overrides Sub Import()

        Dim elID As Integer
        Dim elNr As Integer
        Dim tpNr As Integer
        Dim actNr As Integer
        Dim maxNr As Integer
        Dim rdDive As Alrevo.Logbook.Dive
        Dim XmlDoc As New System.Xml.XmlDocument
        Dim DiveNodes As System.Xml.XmlNodeList
        Dim SiteNodes As System.Xml.XmlNodeList

        Dim node As System.Xml.XmlNode
        Dim nodeParent As System.Xml.XmlNode
        Dim nodeSamples As System.Xml.XmlNodeList

        Dim rdDate As DateTime
        Dim rdTimeSpan As TimeSpan
        Dim rdDepth, rdTemp, rdPressure As Double
        Dim rdCns As Single
        Dim rdNdl, rdTotaltime, rdDeco As Single
        Dim rdInDeco As Boolean

        Dim profilebuilder As New Alrevo.Logbook.ProfileBuilder
        Dim str As String
        Dim strSplit() As String
        Dim diveVersion As System.Version

        Dim lstDivesites As New Dictionary(Of String, SubDivesite)

        ' actNr counts every dive node and is compared against the selected preview indexes, while
        ' tpNr counts only dives actually imported.
        actNr = 0
        tpNr = 0
        elNr = 1

        ClearDives()
        XmlDoc.XmlResolver = Nothing ' Information external Ressourcen nicht auflösen
        XmlDoc.Load(m_ImportFile)

        DiveNodes = Converter.XML.SelectNodes(XmlDoc, "/obtavan/dives/dive")

        If DiveNodes.Count = 0 Then
            DiveNodes = Converter.XML.SelectNodes(XmlDoc, "/obtavan/dives/trip/dive")
        End If

        ' Only the integer major version is taken, so "3" becomes 3.0 and the comparisons below
        ' split files into those up to 2.0 and those from 3.0 on.
        diveVersion = New Version(CInt(XmlDoc.SelectSingleNode("obtavan").Attributes("version").Value), 0)

        ' In import-all mode the total counts every dive element anywhere in the document;
        ' otherwise it is the number of selected preview rows.
        If m_ImportAll = True Then maxNr = XmlDoc.GetElementsByTagName("dive").Count() Else maxNr = m_PreviewListSel.Count()

        If diveVersion >= New Version(3, 0) Then
            lstDivesites.Clear()
            SiteNodes = Converter.XML.SelectNodes(XmlDoc, "/obtavan/divesites/site")
            For Each ChildNode As System.Xml.XmlNode In SiteNodes

                Dim site As New SubDivesite
                site.UUID = CStr(Converter.XML.GetXMLValue(ChildNode.Attributes("uuid"), Converter.XML.NodeType.TypeString))
                site.Name = CStr(Converter.XML.GetXMLValue(ChildNode.Attributes("name"), Converter.XML.NodeType.TypeString))
                site.GPS = CStr(Converter.XML.GetXMLValue(ChildNode.Attributes("gps"), Converter.XML.NodeType.TypeString))
                site.Notes = CStr(Converter.XML.GetXMLValue(ChildNode.SelectSingleNode("notes"), Converter.XML.NodeType.TypeString))

                node = ChildNode.SelectSingleNode("geo")

                If node IsNot Nothing Then
                    site.Country = CStr(Converter.XML.GetXMLValue(node.Attributes("value"), Converter.XML.NodeType.TypeString))
                End If

                ' On a repeated UUID the first site wins and later ones are dropped.
                If Not lstDivesites.ContainsKey(site.UUID) Then
                    lstDivesites.Add(site.UUID, site)
                End If
            Next
        End If


        For Each ChildNode As System.Xml.XmlNode In DiveNodes
            If m_PreviewListSel.Contains(actNr) = True Or m_ImportAll = True Then
                rdDive = New Alrevo.Logbook.Dive()

                ' elNr keeps the file's own number for the progress event even when the stored
                ' number is replaced below.
                elNr = CInt(Converter.XML.GetXMLValue(ChildNode.Attributes("number"), Converter.XML.NodeType.TypeInteger))

                rdDate = CDate(Converter.XML.GetXMLValue(ChildNode.Attributes("date"), Converter.XML.NodeType.TypeDate))
                ' Date and time come from separate attributes and are merged here, then split
                ' again into date and entry time.
                rdDate = Converter.Format.CombineDateTime(rdDate, Converter.XML.GetXMLValue(ChildNode.Attributes("time"), Converter.XML.NodeType.TypeString))

                If m_KeepDiveNumbers Then
                    elID = elNr
                Else
                    ' Without kept numbers the dive gets one more than what GetLastDiveNumber
                    ' reports at this point.
                    elID = Me.GetLastDiveNumber + 1
                End If

                rdDive.Number = elID
                rdDive.Divedate = Converter.Format.ToDateWithoutTime(rdDate)
                rdDive.Entrytime = Converter.Format.ToEntrytime(rdDate)

                rdDive.Divemaster = CStr(Converter.XML.GetXMLValue(ChildNode.SelectSingleNode("divemaster"), Converter.XML.NodeType.TypeString))
                rdDive.Comments = CStr(Converter.XML.GetXMLValue(ChildNode.SelectSingleNode("notes"), Converter.XML.NodeType.TypeString))
                rdDive.Buddy = CStr(Converter.XML.GetXMLValue(ChildNode.SelectSingleNode("buddy"), Converter.XML.NodeType.TypeString))
                rdDive.Divesuit = CStr(Converter.XML.GetXMLValue(ChildNode.SelectSingleNode("suit"), Converter.XML.NodeType.TypeString))

                ' In version 2 and older files the site name comes from the location text and the
                ' coordinates from its gps attribute.
                If diveVersion <= New Version(2, 0) Then
                    If Converter.XML.NodeExists(ChildNode, "location") Then
                        Call AssignLocation(rdDive, CStr(Converter.XML.GetXMLValue(ChildNode.SelectSingleNode("location"), Converter.XML.NodeType.TypeString)))

                        str = CStr(Converter.XML.GetXMLValue(ChildNode.SelectSingleNode("location").Attributes("gps"), Converter.XML.NodeType.TypeString))

                        If str <> "" Then
                            ' Coordinates must be exactly two space-separated parts, for example
                            ' "47.1 8.4", which are passed in that order to ParseLatLon; any other
                            ' part count skips them.
                            strSplit = str.Split(" "c)
                            If strSplit.Length = 2 Then
                                ' The location text fills Place only when AssignLocation left it
                                ' empty.
                                If rdDive.Place = "" Then rdDive.Place = CStr(Converter.XML.GetXMLValue(ChildNode.SelectSingleNode("location"), Converter.XML.NodeType.TypeString))
                                Call ParseLatLon(rdDive, Converter.Format.ToComma(strSplit(0)), Converter.Format.ToComma(strSplit(1)), True)
                            End If
                        End If
                    End If
                Else
                    ' Newer files link a dive to a site by id; an id not in the dictionary leaves
                    ' country, place and coordinates unset.
                    str = CStr(Converter.XML.GetXMLValue(ChildNode.Attributes("divesiteid"), Converter.XML.NodeType.TypeString))
                    If lstDivesites.ContainsKey(str) Then
                        Dim linkedDivesite As SubDivesite = lstDivesites(str)

                        rdDive.Country = linkedDivesite.Country

                        Call AssignLocation(rdDive, linkedDivesite.Name)

                        If linkedDivesite.GPS <> "" Then
                            strSplit = linkedDivesite.GPS.Split(" "c)
                            If strSplit.Length = 2 Then
                                If rdDive.Place = "" Then rdDive.Place = linkedDivesite.Name
                                Call ParseLatLon(rdDive, Converter.Format.ToComma(strSplit(0)), Converter.Format.ToComma(strSplit(1)), True)
                            End If
                        End If
                    End If
                End If

                ' Durations look like "45:30 min", and the unit is stripped before parsing.
                str = Converter.XML.GetXMLValue(ChildNode.Attributes("duration"), Converter.XML.NodeType.TypeString).ToString.Replace(" min", "")

                If str <> "" Then
                    ' Prefixing "0:" reads the value as minutes:seconds, so "45:30" becomes
                    ' 0:45:30, which is 45.5 minutes and rounds to 46. A value such as "75:00"
                    ' fails here because the minutes exceed 59, fails again as hours:minutes, and
                    ' ends in the last branch, where the text before the colon gives 75.
                    If TimeSpan.TryParse("0:" & str, rdTimeSpan) Then
                        rdDive.Divetime = Math.Round(rdTimeSpan.TotalMinutes)
                    Else
                        If TimeSpan.TryParse(str, rdTimeSpan) Then
                            rdDive.Divetime = Math.Round(rdTimeSpan.TotalMinutes)
                        Else
                            str = str.Substring(0, str.IndexOf(":"))
                            If IsNumeric(str) Then rdDive.Divetime = CDbl(str)
                        End If
                    End If
                End If

                ' Only the first cylinder element is read; unit suffixes such as "%", " bar" and "
                ' l" are removed before conversion, and for oxygen 21 is passed as the extra
                ' ToComma argument.
                node = ChildNode.SelectSingleNode("cylinder")
                If node IsNot Nothing Then
                    rdDive.O2 = Converter.Format.ToComma(Converter.XML.GetXMLValue(node.Attributes("o2"), Converter.XML.NodeType.TypeString).ToString.Replace("%", ""), 21)
                    rdDive.PresS = Converter.Format.ToComma(Converter.XML.GetXMLValue(node.Attributes("start"), Converter.XML.NodeType.TypeString).ToString.Replace(" bar", ""))
                    rdDive.PresE = Converter.Format.ToComma(Converter.XML.GetXMLValue(node.Attributes("end"), Converter.XML.NodeType.TypeString).ToString.Replace(" bar", ""))
                    rdDive.PresW = Converter.Format.ToComma(Converter.XML.GetXMLValue(node.Attributes("workpressure"), Converter.XML.NodeType.TypeString).ToString.Replace(" bar", ""))
                    rdDive.Tanksize = Converter.Format.ToComma(Converter.XML.GetXMLValue(node.Attributes("size"), Converter.XML.NodeType.TypeString).ToString.Replace(" l", ""))
                End If

                ' Only the first weightsystem element is read, with " kg" stripped.
                node = ChildNode.SelectSingleNode("weightsystem")
                If node IsNot Nothing Then
                    rdDive.Weight = Converter.Format.ToComma(Converter.XML.GetXMLValue(node.Attributes("weight"), Converter.XML.NodeType.TypeString).ToString.Replace(" kg", ""))
                End If

                node = ChildNode.SelectSingleNode("divetemperature")
                If node IsNot Nothing Then
                    ' This air temperature is overwritten when the divecomputer element has its
                    ' own temperature element.
                    rdDive.Airtemp = Converter.Format.ToComma(Converter.XML.GetXMLValue(node.Attributes("air"), Converter.XML.NodeType.TypeString).ToString.Replace(" C", ""))
                End If

                ' Only the first divecomputer element supplies the model, maximum depth,
                ' temperatures and samples.
                nodeParent = ChildNode.SelectSingleNode("divecomputer")
                If nodeParent IsNot Nothing Then
                    rdDive.Computer = CStr(Converter.XML.GetXMLValue(nodeParent.Attributes("model"), Converter.XML.NodeType.TypeString))

                    node = nodeParent.SelectSingleNode("depth")
                    If node IsNot Nothing Then
                        rdDive.Depth = Converter.Format.ToComma(Converter.XML.GetXMLValue(node.Attributes("max"), Converter.XML.NodeType.TypeString).ToString.Replace(" m", ""))
                    End If

                    node = nodeParent.SelectSingleNode("temperature")
                    If node IsNot Nothing Then
                        rdDive.Watertemp = Converter.Format.ToComma(Converter.XML.GetXMLValue(node.Attributes("water"), Converter.XML.NodeType.TypeString).ToString.Replace(" C", ""))
                        rdDive.Airtemp = Converter.Format.ToComma(Converter.XML.GetXMLValue(node.Attributes("air"), Converter.XML.NodeType.TypeString).ToString.Replace(" C", ""))
                    End If

                    ' These are reset once per dive, not per sample, so a value missing from a
                    ' sample carries over from the previous sample and every appended row stays
                    ' filled.
                    rdDepth = 0
                    rdTemp = 0
                    rdPressure = 0
                    rdCns = 0
                    rdNdl = 0
                    rdDeco = 0
                    rdTotaltime = 0
                    rdInDeco = False

                    ' The builder is shared across dives and must be emptied before the next
                    ' dive's samples.
                    profilebuilder.Clear()

                    nodeSamples = nodeParent.SelectNodes("sample")
                    If nodeSamples.Count > 0 Then
                        ' The interval comes from the first sample's time, or from the second when
                        ' the first is at zero: "0:00 min" followed by "0:10 min" gives 10
                        ' seconds. A single sample at zero leaves an interval of 0.
                        rdTimeSpan = Nothing
                        TimeSpan.TryParse("0:" & Converter.XML.GetXMLValue(nodeSamples(0).Attributes("time"), Converter.XML.NodeType.TypeString).ToString.Replace(" min", ""), rdTimeSpan)
                        If rdTimeSpan.TotalSeconds = 0 AndAlso nodeSamples.Count > 1 Then
                            TimeSpan.TryParse("0:" & Converter.XML.GetXMLValue(nodeSamples(1).Attributes("time"), Converter.XML.NodeType.TypeString).ToString.Replace(" min", ""), rdTimeSpan)
                        End If

                        profilebuilder.Interval = CInt(rdTimeSpan.TotalSeconds)

                        For Each SampleNode As System.Xml.XmlNode In nodeSamples

                            If Converter.XML.AttributeExists(SampleNode, "depth") Then
                                rdDepth = Converter.Format.ToComma(Converter.XML.GetXMLValue(SampleNode.Attributes("depth"), Converter.XML.NodeType.TypeString).ToString.Replace(" m", ""))
                            End If

                            If Converter.XML.AttributeExists(SampleNode, "temp") Then
                                rdTemp = Converter.Format.ToComma(Converter.XML.GetXMLValue(SampleNode.Attributes("temp"), Converter.XML.NodeType.TypeString).ToString.Replace(" C", ""))
                            End If

                            If Converter.XML.AttributeExists(SampleNode, "pressure") Then
                                rdPressure = Converter.Format.ToComma(Converter.XML.GetXMLValue(SampleNode.Attributes("pressure"), Converter.XML.NodeType.TypeString).ToString.Replace(" bar", ""))
                            End If

                            If Converter.XML.AttributeExists(SampleNode, "in_deco") Then
                                ' in_deco is read as an integer and converted to a boolean.
                                rdInDeco = Converter.Format.ToBoolean(Converter.XML.GetXMLValue(SampleNode.Attributes("in_deco"), Converter.XML.NodeType.TypeInteger))
                            End If

                            If Converter.XML.AttributeExists(SampleNode, "ndl") Then
                                rdTimeSpan = Nothing
                                ' A failed parse keeps the previous sample's value because rdNdl
                                ' is assigned only on success; stoptime below follows the same
                                ' rule.
                                If TimeSpan.TryParse("0:" & Converter.XML.GetXMLValue(SampleNode.Attributes("ndl"), Converter.XML.NodeType.TypeString).ToString.Replace(" min", ""), rdTimeSpan) Then
                                    rdNdl = CSng(rdTimeSpan.TotalMinutes)
                                End If
                            End If

                            If Converter.XML.AttributeExists(SampleNode, "stoptime") Then
                                rdTimeSpan = Nothing
                                If TimeSpan.TryParse("0:" & Converter.XML.GetXMLValue(SampleNode.Attributes("stoptime"), Converter.XML.NodeType.TypeString).ToString.Replace(" min", ""), rdTimeSpan) Then
                                    rdDeco = CSng(rdTimeSpan.TotalMinutes)
                                End If
                            End If

                            If Converter.XML.AttributeExists(SampleNode, "stopdepth") Then
                                rdTotaltime = CSng(Converter.Format.ToComma(Converter.XML.GetXMLValue(SampleNode.Attributes("stopdepth"), Converter.XML.NodeType.TypeString).ToString.Replace(" m", "")))
                            End If

                            If Converter.XML.AttributeExists(SampleNode, "cns") Then
                                rdCns = CSng(Converter.Format.ToComma(Converter.XML.GetXMLValue(SampleNode.Attributes("cns"), Converter.XML.NodeType.TypeString).ToString.Replace("%", "")))
                            End If

                            ' Each sample appends to profiles 1, 2, 4 and 5 in the same step;
                            ' slots without a source in this format get False or 0.
                            profilebuilder.Append1(CSng(rdDepth), rdInDeco, False, False, False, False)
                            profilebuilder.Append2(CSng(rdTemp), CSng(rdPressure), 0, 0)
                            profilebuilder.Append4(CInt(rdNdl), CInt(rdDeco), CInt(rdTotaltime))
                            profilebuilder.Append5(0, 0, 0, 0, rdCns, 0)

                        Next
                        ' Both run only after all samples are appended and before the profiles are
                        ' read out.
                        profilebuilder.FixZeroValuesAtStart()

                        profilebuilder.CalcValues()
                        ' fill profiles
                        rdDive.ProfileInt = profilebuilder.Interval
                        rdDive.Profile = profilebuilder(1)
                        rdDive.Profile2 = profilebuilder(2)
                        ' Profiles 4 and 5 are stored only when they hold data, while profiles 1
                        ' and 2 are always stored.
                        If Not profilebuilder.IsEmptyProfile(4) Then rdDive.Profile4 = profilebuilder(4)
                        If Not profilebuilder.IsEmptyProfile(5) Then rdDive.Profile5 = profilebuilder(5)
                        ' matching values
                        If profilebuilder.MaxPress1(True) > 0 Then If rdDive.PresS = 0 Then rdDive.PresS = profilebuilder.MaxPress1(True)
                        ' Pressures from the cylinder element take precedence: the sample maximum
                        ' fills PresS on the line above and the minimum fills PresE here only when
                        ' the stored value is 0 and the sample value is positive.
                        If profilebuilder.MinPress1(True) > 0 Then If rdDive.PresE = 0 Then rdDive.PresE = profilebuilder.MinPress1(True)
                    End If
                End If

                ' A dive can go to the in-memory list and to the table in the same pass.
                If m_AddToList Then
                    m_DiveList.Add(rdDive)
                End If

                If m_AddToTable Then
                    ' When updating, each imported dive overwrites the next id in UpdateIDs, in
                    ' order, and consumes it; once the list runs out, further dives are added as
                    ' new rows.
                    If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then
                        elID = AddDiveToTable(rdDive, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        ' The id returned by the table replaces elID and is what the progress
                        ' event reports as the stored number.
                        elID = AddDiveToTable(rdDive, m_DiveTable)
                    End If
                End If

                tpNr += 1
                RaiseEvent ImportProgress(elNr, elID, tpNr, maxNr)
            End If
            ' Counted for every node, selected or not, so that it stays aligned with the preview
            ' indexes.
            actNr += 1
        Next

    End Sub

End Class
End Namespace
