Imports System.IO
Imports System.Windows
Imports System.Xml

Namespace Alrevo.Import
''' <summary>
''' Reads dive-log XML exports with a JObtaVan root and JDive elements. Preview entries and import
''' both walk JObtaVan/JDive in document order, so a preview index is also a dive's position there.
''' </summary>
Public Class JObtaVan
    Inherits ImportBase
    ''' <summary>
    ''' Location text for one entry of JObtaVan/Masterdata/DiveSites, stored by Import under the
    ''' site's privateId so that each JDive's diveSiteId can be resolved to country, city and place.
    ''' </summary>
    Private Structure JDivesite
        Public Country As String
        Public City As String
        Public Place As String
        Public Altitude As String
    End Structure
    Public Enum UnitTypes
        Metric
        Imperial
    End Enum
    ''' <summary>
    ''' Raised once for each imported dive with the DiveNum read from the file, the number returned
    ''' by AddDiveToTable, how many dives are done so far, and the expected total.
    ''' </summary>
    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)
    ''' <summary>
    ''' Fills m_PreviewList with one "DiveNum - date" line per JDive, in document order, so that a
    ''' selection index means the same dive in Import.
    ''' </summary>
    Public Overrides Sub CreatePreview()
        'lets open file
        Dim xmlFile As StreamReader
        Dim xmlDoc As New XmlDocument
        Dim n_Profilelist As XmlNode
        Dim n_ProfilelistIE As XmlNodeList
        Dim s_DiveNumber As String
        Dim dt_Entrytime As DateTime
        Dim i_DateYear As Integer
        ' The preview is cleared before loading, so any failed load leaves an empty preview and
        ' not stale entries.
        ClearPreview()
        Try
            ' With no resolver, the XmlDocument does not fetch external DTDs or entities while
            ' loading the export.
            xmlDoc.XmlResolver = Nothing
            ' The first load can fail when the declared encoding is one the XML reader does not
            ' accept; the Catch then rewrites the file and retries once.
            xmlDoc.Load(m_ImportFile)
        Catch ex As Exception
            'try without encoding declaration
            xmlFile = New StreamReader(m_ImportFile, System.Text.Encoding.Default)
            Dim xmlWriter As StreamWriter = Nothing
            Try

            ' m_ImportFile is changed to point at the .tmp copy next to the source, and later
            ' calls to Import load that copy rather than the original file.
            m_ImportFile = Tools.File.PathOnly(m_ImportFile) + "\" + Tools.File.FileOnly(m_ImportFile, True) + ".tmp"
            xmlWriter = New StreamWriter(m_ImportFile, False, System.Text.Encoding.UTF8)
            Dim xmlData = xmlFile.ReadToEnd
            ' Each declaration is only removed when it matches exactly, including the trailing
            ' space. Any other spelling of the encoding stays in the text and the retry may fail
            ' again.
            xmlData = xmlData.Replace("encoding=""UTF8"" ", "")
            xmlData = xmlData.Replace("encoding=""Cp1252"" ", "")
            xmlWriter.Write(xmlData)
            Finally
                xmlFile.Close()
                If xmlWriter IsNot Nothing Then xmlWriter.Close()
            End Try
            Try
                xmlDoc.XmlResolver = Nothing
                xmlDoc.Load(m_ImportFile)
            Catch ex2 As Exception
                ' When the second load also fails, the user is told and the method returns with an
                ' empty preview.
                MessageBox.Show("Error loading JObtaVan file!" + vbCrLf + ex2.Message, "JObtaVan Import", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End Try
        End Try

        ' The path is relative to the document, so only JDive elements that are direct children of
        ' a JObtaVan root are listed.
        n_ProfilelistIE = xmlDoc.SelectNodes("JObtaVan/JDive")
        For Each n_Profilelist In n_ProfilelistIE
            Try
                ' Years below 1000 are taken as short years, so a stored 15 becomes 2015.
                i_DateYear = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("DATE/YEAR"), Converter.XML.NodeType.TypeInteger)
                If i_DateYear < 1000 Then i_DateYear += 2000
                dt_Entrytime = New Date(i_DateYear, Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("DATE/MONTH"), Converter.XML.NodeType.TypeInteger), Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("DATE/DAY"), Converter.XML.NodeType.TypeInteger), Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("TIME/HOUR"), Converter.XML.NodeType.TypeInteger), Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("TIME/MINUTE"), Converter.XML.NodeType.TypeInteger), 0)
            Catch ex As Exception
                ' Any missing or invalid date part (for example month 13) makes the preview show
                ' today's date, so one bad entry does not abort the list.
                dt_Entrytime = Date.Now
            End Try
            s_DiveNumber = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("DiveNum"), Converter.XML.NodeType.TypeString)
            m_PreviewList.Add(s_DiveNumber & " - " & dt_Entrytime.ToShortDateString)
        Next
    End Sub
    ''' <summary>
    ''' Builds Dive objects for the selected or all JDive entries and adds them to m_DiveList and/or
    ''' m_DiveTable, depending on m_AddToList and m_AddToTable.
    ''' </summary>
    Public Overrides Sub Import()
        Dim ProfileBuilder As New Alrevo.Logbook.ProfileBuilder
        Dim DiveTemp As Alrevo.Logbook.Dive
        Dim i_DiveNumber As Integer
        Dim i_NextDiveIndex As Integer
        Dim i_NextNumber As Integer
        Dim xmlDoc As New XmlDocument
        Dim n_Fss As XmlNodeList
        Dim n_Fs As XmlNode
        Dim n_ProfilelistIE As XmlNodeList
        Dim n_Profilelist As XmlNode
        Dim n_TankIE As XmlNodeList
        Dim n_Tank As XmlNode
        Dim dt_Entrytime As DateTime
        Dim i_Profilename As Integer
        Dim i_Tank As Integer
        Dim i_SumImports As Integer
        Dim UnitType As UnitTypes
        Dim TankTemp As Alrevo.Logbook.Tank
        Dim JDiveSites As New Dictionary(Of Integer, JDivesite)
        Dim SiteTemp As JDivesite

        i_SumImports = 0
        Dim i_ProgressCount As Integer = 0
        'lets open file
        xmlDoc.XmlResolver = Nothing
        ' Unlike CreatePreview, this has no fallback, so it relies on m_ImportFile already
        ' pointing at a loadable file, such as the .tmp copy written during preview.
        xmlDoc.Load(m_ImportFile)
        ClearDives()
        If m_ImportAll Then
            ' This is only the progress total. GetElementsByTagName counts JDive elements at any
            ' depth, while the loop below walks only JObtaVan/JDive.
            i_SumImports = xmlDoc.GetElementsByTagName("JDive").Count
        Else
            i_SumImports = m_PreviewListSel.Count
        End If
        'fill list of Divesites
        JDiveSites.Clear()
        ' Used only to invent a replacement key when two dive sites share a privateId.
        Dim KeyRandom As New Random
        n_Fss = xmlDoc.SelectNodes("JObtaVan/Masterdata/DiveSites/DiveSite")
        For Each n_Fs In n_Fss
            SiteTemp = New JDivesite
            i_Profilename = Converter.XML.GetXMLValue(n_Fs.SelectSingleNode("privateId"), Converter.XML.NodeType.TypeInteger)
            SiteTemp.Country = Converter.XML.GetXMLValue(n_Fs.SelectSingleNode("country"), Converter.XML.NodeType.TypeString)
            SiteTemp.City = Converter.XML.GetXMLValue(n_Fs.SelectSingleNode("city"), Converter.XML.NodeType.TypeString)
            SiteTemp.Place = Converter.XML.GetXMLValue(n_Fs.SelectSingleNode("spot"), Converter.XML.NodeType.TypeString)
            If JDiveSites.ContainsKey(i_Profilename) Then
                ' The later duplicate is stored under a random key, so Add does not throw for it.
                ' A diveSiteId will almost never hit that key, so dives resolve to the first site
                ' with that id.
                i_Profilename = KeyRandom.Next
            End If
            JDiveSites.Add(i_Profilename, SiteTemp)
        Next

        ' The index counts every JDive in document order, selected or not, which matches the
        ' position used in the preview list.
        i_NextDiveIndex = 0
        n_ProfilelistIE = xmlDoc.SelectNodes("JObtaVan/JDive")
        For Each n_Profilelist In n_ProfilelistIE
            ' m_PreviewListSel holds preview indices. For example, selecting preview rows 0 and 2
            ' imports the first and third JDive and skips the second.
            If m_PreviewListSel.Contains(i_NextDiveIndex) Or m_ImportAll Then
                DiveTemp = New Alrevo.Logbook.Dive
                '## ProfileList-Import Header

                'set number & profilenumber
                i_DiveNumber = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("DiveNum"), Converter.XML.NodeType.TypeInteger)
                ' The logbook number continues from the highest existing number, not from DiveNum.
                ' DiveNum is only passed on through the progress event.
                i_NextNumber = GetLastDiveNumber() + 1
                DiveTemp.Number = i_NextNumber

                'Units
                If Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("UNITS"), Converter.XML.NodeType.TypeString) = "si" Then
                    UnitType = UnitTypes.Imperial
                Else
                    UnitType = UnitTypes.Metric
                End If
                'Parse with UDCF-import routine (same struct)
                If Converter.XML.NodeExists(n_Profilelist, "DIVE") Then
                    ' A DIVE child shares its layout with UDCF data, so the UDCF parser fills the
                    ' dive first. The fields read below overwrite what it set whenever their
                    ' elements are present.
                    UDCF.ParseDiveNode(n_Profilelist.SelectSingleNode("DIVE"), DiveTemp, True)
                End If
                Try
                    i_Profilename = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("DATE/YEAR"), Converter.XML.NodeType.TypeInteger)
                    If i_Profilename < 1000 Then i_Profilename += 2000
                    dt_Entrytime = New Date(i_Profilename, Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("DATE/MONTH"), Converter.XML.NodeType.TypeInteger), Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("DATE/DAY"), Converter.XML.NodeType.TypeInteger), Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("TIME/HOUR"), Converter.XML.NodeType.TypeInteger), Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("TIME/MINUTE"), Converter.XML.NodeType.TypeInteger), 0)
                Catch ex As Exception
                    dt_Entrytime = Date.Now
                End Try
                ' The header date is applied when a DATE element exists, or when there is no DIVE
                ' node to take a date from. If DIVE exists but DATE does not, the parsed date is
                ' kept instead of Date.Now.
                If n_Profilelist.SelectSingleNode("DATE") IsNot Nothing OrElse Not Converter.XML.NodeExists(n_Profilelist, "DIVE") Then
                    DiveTemp.Divedate = dt_Entrytime.ToShortDateString
                    DiveTemp.Entrytime = Converter.Format.ToEntrytime(dt_Entrytime)
                End If
                If n_Profilelist.SelectSingleNode("Buddy") IsNot Nothing Then DiveTemp.Buddy = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("Buddy"), Converter.XML.NodeType.TypeString)
                If n_Profilelist.SelectSingleNode("Comment") IsNot Nothing Then DiveTemp.Comments = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("Comment"), Converter.XML.NodeType.TypeString)
                '## DIVE-Database
                If n_Profilelist.SelectSingleNode("Depth") IsNot Nothing Then DiveTemp.Depth = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("Depth"), Converter.XML.NodeType.TypeDouble)
                If n_Profilelist.SelectSingleNode("Average_Depth") IsNot Nothing Then DiveTemp.DepthAvg = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("Average_Depth"), Converter.XML.NodeType.TypeDouble)
                If n_Profilelist.SelectSingleNode("Visibility") IsNot Nothing Then DiveTemp.VisHor = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("Visibility"), Converter.XML.NodeType.TypeString)
                If n_Profilelist.SelectSingleNode("Equipment/Weight") IsNot Nothing Then DiveTemp.Weight = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("Equipment/Weight"), Converter.XML.NodeType.TypeDouble)
                If n_Profilelist.SelectSingleNode("Equipment/Suit") IsNot Nothing Then DiveTemp.Divesuit = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("Equipment/Suit"), Converter.XML.NodeType.TypeString)
                'Location/divesite
                If IsNumeric(Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("diveSiteId"), Converter.XML.NodeType.TypeString)) Then
                    i_Profilename = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("diveSiteId"), Converter.XML.NodeType.TypeInteger)
                    If JDiveSites.ContainsKey(i_Profilename) Then
                        SiteTemp = JDiveSites(i_Profilename)
                        DiveTemp.Country = SiteTemp.Country
                        DiveTemp.City = SiteTemp.City
                        DiveTemp.Place = SiteTemp.Place
                    End If
                End If
                If UnitType = UnitTypes.Imperial Then
                    ' Under this branch, Duration is divided by 60 (2700 becomes 45), and the
                    ' temperatures below are passed through KelvinToCelsius.
                    If n_Profilelist.SelectSingleNode("Duration") IsNot Nothing Then DiveTemp.Divetime = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("Duration"), Converter.XML.NodeType.TypeDouble) / 60
                    ' The string check keeps an absent TEMPERATURE element from overwriting any
                    ' water temperature the DIVE parse may have set.
                    If Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("TEMPERATURE"), Converter.XML.NodeType.TypeString) <> "" Then
                        DiveTemp.Watertemp = Calculations.Units.KelvinToCelsius(Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("TEMPERATURE"), Converter.XML.NodeType.TypeDouble))
                    End If
                    If Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("surfaceTemperature"), Converter.XML.NodeType.TypeString) <> "" Then
                        DiveTemp.Airtemp = Calculations.Units.KelvinToCelsius(Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("surfaceTemperature"), Converter.XML.NodeType.TypeDouble))
                    End If
                Else
                    ' Under this branch, Duration and both temperatures are copied without
                    ' conversion.
                    If n_Profilelist.SelectSingleNode("Duration") IsNot Nothing Then DiveTemp.Divetime = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("Duration"), Converter.XML.NodeType.TypeDouble)
                    If Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("TEMPERATURE"), Converter.XML.NodeType.TypeString) <> "" Then
                        DiveTemp.Watertemp = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("TEMPERATURE"), Converter.XML.NodeType.TypeDouble)
                    End If
                    If Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("surfaceTemperature"), Converter.XML.NodeType.TypeString) <> "" Then
                        DiveTemp.Airtemp = Converter.XML.GetXMLValue(n_Profilelist.SelectSingleNode("surfaceTemperature"), Converter.XML.NodeType.TypeDouble)
                    End If
                End If

                '## Tank-Database
                n_TankIE = n_Profilelist.SelectNodes("Equipment/Tanks/Tank")
                If Not (n_TankIE Is Nothing) AndAlso n_TankIE.Count > 0 Then
                    ' The first Tank element fills the dive's own tank fields. Every further tank
                    ' becomes a separate Tank in TankList, in document order.
                    For i_Tank = 0 To n_TankIE.Count - 1
                        n_Tank = n_TankIE(i_Tank)
                        If i_Tank = 0 Then
                            DiveTemp.Tanksize = Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("Volume"), Converter.XML.NodeType.TypeDouble)
                            DiveTemp.PresS = Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("MIX/TANK/PSTART"), Converter.XML.NodeType.TypeDouble)
                            DiveTemp.PresE = Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("MIX/TANK/PEND"), Converter.XML.NodeType.TypeDouble)
                            DiveTemp.PresW = Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("WorkingPressure"), Converter.XML.NodeType.TypeDouble)
                            ' Gas fractions are scaled to percent, so an O2 of 0.32 is stored as
                            ' 32.
                            DiveTemp.O2 = Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("MIX/O2"), Converter.XML.NodeType.TypeDouble) * 100
                            DiveTemp.He = Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("MIX/HE"), Converter.XML.NodeType.TypeDouble) * 100
                            ' Only "Stahl" (2) and "Aluminium" (1) are recognised. Any other Type
                            ' text leaves Tanktype at whatever value the dive already had.
                            Select Case Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("Type"), Converter.XML.NodeType.TypeString)
                                Case "Stahl"
                                    DiveTemp.Tanktype = 2
                                Case "Aluminium"
                                    DiveTemp.Tanktype = 1
                            End Select
                        Else
                            TankTemp = New Alrevo.Logbook.Tank
                            TankTemp.Tanksize = Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("Volume"), Converter.XML.NodeType.TypeDouble)
                            TankTemp.PresS = Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("MIX/TANK/PSTART"), Converter.XML.NodeType.TypeDouble)
                            TankTemp.PresE = Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("MIX/TANK/PEND"), Converter.XML.NodeType.TypeDouble)
                            TankTemp.PresW = Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("WorkingPressure"), Converter.XML.NodeType.TypeDouble)
                            TankTemp.O2 = Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("MIX/O2"), Converter.XML.NodeType.TypeDouble) * 100
                            TankTemp.He = Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("MIX/HE"), Converter.XML.NodeType.TypeDouble) * 100
                            ' The same material mapping as for the first tank, applied to a fresh
                            ' Tank, so unknown types keep that new object's initial Tanktype.
                            Select Case Converter.XML.GetXMLValue(n_Tank.SelectSingleNode("Type"), Converter.XML.NodeType.TypeString)
                                Case "Stahl"
                                    TankTemp.Tanktype = 2
                                Case "Aluminium"
                                    TankTemp.Tanktype = 1
                            End Select
                            DiveTemp.TankList.Add(TankTemp)
                        End If
                    Next
                End If

                'Finally
                If m_AddToList Then m_DiveList.Add(DiveTemp)
                If m_AddToTable Then
                    ' When updating, the pending ids are used front-first, one per imported dive.
                    ' Once they run out, the remaining dives are added as new rows.
                    If UpdateDives = True AndAlso UpdateIDs.Count > 0 Then
                        i_NextNumber = AddDiveToTable(DiveTemp, m_DiveTable, UpdateIDs(0))
                        UpdateIDs.RemoveAt(0)
                    Else
                        i_NextNumber = AddDiveToTable(DiveTemp, m_DiveTable)
                    End If
                End If
                'Update Progressbar
                i_ProgressCount += 1
                ' i_NextNumber is AddDiveToTable's result only when the table is filled. Otherwise
                ' it still holds GetLastDiveNumber() + 1 from the start of this dive.
                RaiseEvent ImportProgress(i_DiveNumber, i_NextNumber, i_ProgressCount, i_SumImports)
            End If
            ' The index advances for skipped dives too, keeping it aligned with the preview
            ' positions.
            i_NextDiveIndex += 1
        Next
    End Sub
End Class
End Namespace
