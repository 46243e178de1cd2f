' Imports dives from a zip archive of per-dive XML files into the logbook in two passes.
' CreatePreview empties a working folder under the application data path, extracts the archive
' there, and fills m_PreviewList and m_ImportFiles together, so a preview index is also a file
' index. Import then walks m_ImportFiles and keeps the selected entries, or all of them when
' m_ImportAll is set. For each kept file it reads an optional "diveInfo-" header file beside it
' for site and equipment data, and builds a ProfileBuilder profile from the samples. CreatePreview
' must therefore run before Import.
Namespace Alrevo.Import
Public Class DiveSystem
    Inherits ImportBase

    ''' <summary>
    ''' Raised once per imported dive with the file index n, the dive number (from AddDiveToTable
    ''' when a table is written, otherwise the computed next number), the running count and the
    ''' total taken from MaxNr.
    ''' </summary>
    Public Event ImportProgress(ImportNr As Integer, AsNr As Integer, CurCount As Integer, Count As Integer)

    Public Sub New()
        m_DefaultPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "\ObtaVanger2\dives"

    End Sub
    ''' <summary>
    ''' Rebuilds the preview from m_ImportFile, replacing both the preview list and the file list
    ''' that Import later indexes into.
    ''' </summary>
    Public Overrides Sub CreatePreview()

        Dim n As Integer
        Dim str As String
        Dim xmlfile As New Xml.XmlDocument
        Dim BaseDir As String = Common.AppDataPath & "ObtaVanger"
        Dim xmlfiles() As String
        Dim lstFiles As New List(Of String)

        ' Clear old Preview information
        ClearPreview()

        ' Create the Folder to extract
        If Not IO.Directory.Exists(BaseDir) Then
            IO.Directory.CreateDirectory(BaseDir)
        End If

        ' Delete evt anbother data files
        For Each str In IO.Directory.GetFiles(BaseDir, "*.*", IO.SearchOption.AllDirectories)
            IO.File.Delete(str)
        Next

        ' Extract all zip files
        Dim aZipFile As New Ionic.Zip.ZipFile(m_ImportFile)
        Try
            ' The True argument lets extraction overwrite files of the same name.
            aZipFile.ExtractAll(BaseDir, True)
        Finally
            aZipFile.Dispose()
        End Try

        lstFiles.Clear()
        xmlfiles = IO.Directory.GetFiles(BaseDir, "*.xml", IO.SearchOption.AllDirectories)
        For n = 0 To xmlfiles.Length - 1
            str = Tools.File.FileOnly(xmlfiles(n))
            ' Header files and the other side files are skipped, so only sample files become
            ' preview rows; each header is found again later through GetHeaderFile.
            If Not (str.StartsWith("diveInfo") Or str.StartsWith("userInfo") Or str.StartsWith("danEvent")) Then
                ' Any exception, such as bad XML or a missing segmentHeader node, drops the file
                ' from both lists, so the two lists stay the same length.
                Try
                    str = xmlfiles(n)
                    If (IO.File.Exists(str)) Then
                        xmlfile.XmlResolver = Nothing
                        xmlfile.Load(str)
                        str = GetDiveDate(xmlfile.SelectSingleNode("diveSegment/segmentHeader/UTCStartingTimeS").InnerText).ToString
                    End If
                    ' Add it to the Preview-List
                    str = GetDiveNumber(xmlfiles(n)) & " - " & str
                    m_PreviewList.Add(str)
                    ' Added in the same step as the preview row, so index n in m_PreviewListSel
                    ' refers to m_ImportFiles(n).
                    lstFiles.Add(xmlfiles(n))
                Catch ex As Exception
                End Try
            End If
        Next

        ' Save the file list
        m_ImportFiles = lstFiles.ToArray

    End Sub

    ' Import all or selected Dives to the User
    Public Overrides Sub Import()

        Dim HeaderFile, ImportFile, value As String
        Dim DiveNr, AsNr As Integer
        Dim CurNr, MaxNr As Integer
        Dim Dive As Logbook.Dive
        Dim Profile As New Logbook.ProfileBuilder
        Dim xmlfile As New Xml.XmlDocument
        Dim pressure As Integer
        Dim rowdate As Date
        Dim EmptyFile As Boolean
        Dim xmldiveinfo As Xml.XmlNode
        Dim xmlsample As Xml.XmlNode
        Dim xmlnodes As Xml.XmlNodeList

        Dim Setpoint As Boolean
        Dim SampleTime, SampleTimeLast As Integer
        Dim OldDepth, NewDepth, OldTemp As Single
        Dim SampleDepth As Single
        Dim NewPress1, NewPress2 As Single
        Dim NewTTS As Integer
        Dim NewTankID As Integer
        Dim SafetyStop, SafetyStopTime As Integer
        Dim Debug As String
        Dim ppO2Graph1, ppO2Graph2, ppO2Graph3 As Single
        Dim otu, cns As Single
        Dim sampleSetPoint As Single

        ' CurNr counts dives actually imported, and MaxNr is the expected total reported with it.
        CurNr = 0

        ' Clear old Dives
        ClearDives()

        ' Determine number of Dives to be imported
        If m_ImportAll Then
            MaxNr = m_ImportFiles.Length
        Else
            MaxNr = m_PreviewListSel.Count
        End If

        ' Loop through File-List
        For n = 0 To UBound(m_ImportFiles)

            ' Save the Dive PreviewListSel-Index and ImportFile
            ImportFile = m_ImportFiles(n)

            ' Create the Header-File path
            HeaderFile = GetHeaderFile(ImportFile)

            ' We have dive header only, if file exists
            EmptyFile = Not IO.File.Exists(HeaderFile)

            ' Selection is checked by file index, which matches the preview index because
            ' CreatePreview filled both lists in parallel.
            If m_PreviewListSel.Contains(n) OrElse m_ImportAll Then

                ' Check if ImportFile exists (is enough for Dives)
                If IO.File.Exists(ImportFile) Then

                    ' Create a new Dive
                    Dive = New Logbook.Dive

                    ' Set New DiveNr = last DiveNr+1
                    DiveNr = GetLastDiveNumber() + 1
                    Dive.Number = DiveNr

                    ' Get the Ascent Number from the header file name
                    AsNr = GetDiveNumber(HeaderFile)

                    ' set Computer
                    Dive.Computer = "DiveSystem"

                    ' Load the Xml information
                    If Not EmptyFile Then

                        ' Read the Header-File
                        Debug = IO.File.ReadAllText(HeaderFile)
                        ' Every occurrence of "UTF-8" in the text is replaced, and the text is
                        ' then parsed from the string, so the file's own byte decoding is done by
                        ' ReadAllText.
                        Debug = Debug.Replace("UTF-8", "ANSI")
                        xmlfile.XmlResolver = Nothing
                        xmlfile.LoadXml(Debug)

                        ' Get the DiveInfo infos
                        xmldiveinfo = xmlfile.SelectSingleNode("diveInfo")
                        Dive.Country = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("luogoNazione"), Converter.XML.NodeType.TypeString)
                        Dive.City = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("luogoCitta"), Converter.XML.NodeType.TypeString)
                        Dive.Place = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("luogoluogoImmersione"), Converter.XML.NodeType.TypeString)
                        Dive.Altitude = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("luogoAltitudine"), Converter.XML.NodeType.TypeString)
                        Dive.Surface = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("luogoMeteoAltezza"), Converter.XML.NodeType.TypeString)
                        Dive.PresS = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("attrezzaturaPressioneIniziale"), Converter.XML.NodeType.TypeDouble)
                        Dive.PresE = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("attrezzaturaPressioneFinale"), Converter.XML.NodeType.TypeDouble)
                        Dive.Tanksize = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("attrezzaturaVolumeBombola"), Converter.XML.NodeType.TypeDouble)
                        Dive.Weight = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("attrezzaturaZavorra"), Converter.XML.NodeType.TypeDouble)

                        ' The integer "pressure" is reused throughout as a scratch value for enum
                        ' codes, sample counts and runtimes. A luogoAcqua code of 0 or 1 maps to
                        ' Water 2, and any other code maps to Water 1.
                        pressure = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("luogoAcqua"), Converter.XML.NodeType.TypeInteger)
                        If pressure <= 1 Then
                            Dive.Water = 2
                        Else
                            Dive.Water = 1
                        End If

                        pressure = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("luogoVisibilita"), Converter.XML.NodeType.TypeInteger)
                        ' Codes outside 0 to 2 leave VisHor unset; the same holds for UWCurrent
                        ' and Divesuit below.
                        Select Case pressure
                            Case 0
                                Dive.VisHor = "> 10 mt"
                            Case 1
                                Dive.VisHor = "3/10 mt"
                            Case 2
                                Dive.VisHor = "< 3 mt"
                        End Select

                        pressure = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("luogoCorrente"), Converter.XML.NodeType.TypeInteger)
                        Select Case pressure
                            Case 0
                                Dive.UWCurrent = Common.lngDLL.LoadText(18180)    ' Strong | Forte |
                            Case 1
                                Dive.UWCurrent = Common.lngDLL.LoadText(18181)     ' Light | Leggera |
                            Case 2
                                Dive.UWCurrent = Common.lngDLL.LoadText(18183)    ' None | Nessuna |
                        End Select

                        ' Get the Buddy/Buddies
                        xmlnodes = xmldiveinfo.SelectNodes("compagniRows/it.divesystem.obtavanger.model.DiveInfo_-CompagnoRow")
                        If xmlnodes.Count = 0 Then
                            xmlnodes = xmldiveinfo.SelectNodes("compagniRows/com.obtavanger.model.DiveInfo_-CompagnoRow")
                        End If
                        If (xmlnodes.Count > 0) Then
                            value = ""
                            For Each xmlsample In xmlnodes
                                value = value & Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("nome"), Converter.XML.NodeType.TypeString) & " "
                                value = value & Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("cognome"), Converter.XML.NodeType.TypeString) & ", "
                            Next
                            ' TrimEnd treats ", " as a set of characters, so "A B, C D, " becomes
                            ' "A B, C D".
                            Dive.Buddy = value.TrimEnd(", ".ToCharArray)
                        End If

                        pressure = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("attrezzaturaTipoMuta"), Converter.XML.NodeType.TypeInteger)
                        Select Case pressure
                            Case 0
                                Dive.Divesuit = Common.lngDLL.LoadText(18070) 'Muda |Full suit| 
                            Case 1
                                Dive.Divesuit = Common.lngDLL.LoadText(18072) 'Semi-dry |Shorty| 
                            Case 2
                                ' Code 2 takes the free-text suit from attrezzaturaTipoMutaAltro
                                ' instead of a language text.
                                Dive.Divesuit = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("attrezzaturaTipoMutaAltro"), Converter.XML.NodeType.TypeString)
                        End Select
                    End If

                    ' Get the date/time
                    xmlfile.XmlResolver = Nothing
                    ' The same XmlDocument is reused, so the header content is replaced here by
                    ' the sample file, whether or not a header existed.
                    xmlfile.Load(ImportFile)
                    xmldiveinfo = xmlfile.SelectSingleNode("diveSegment/segmentHeader")
                    rowdate = GetDiveDate(Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("UTCStartingTimeS"), Converter.XML.NodeType.TypeDouble))
                    Dive.Divedate = rowdate.ToShortDateString
                    Dive.Entrytime = Converter.Format.ToEntrytime(rowdate)

                    ' Profile
                    Profile.Clear()
                    ' diveSamples holds the sample count; when it is 0 no profile is built and the
                    ' dive time, depth and profile fields stay unset.
                    pressure = Converter.XML.GetXMLValue(xmldiveinfo.SelectSingleNode("diveSamples"), Converter.XML.NodeType.TypeInteger)
                    If pressure > 0 Then
                        ' Get the interval (rounded down to full numbers)
                        xmlnodes = xmlfile.SelectNodes("diveSegment/samples/sample")
                        ' The interval is the last sample's runtime divided by the count and
                        ' floored, e.g. 3605 s over 360 samples gives 10.
                        Profile.Interval = Math.Floor(Converter.XML.GetXMLValue(xmlnodes(xmlnodes.Count - 1).SelectSingleNode("runtimeS"), Converter.XML.NodeType.TypeInteger) / pressure)
                        SampleTimeLast = 0
                        SampleTime = 0
                        For Each xmlsample In xmlnodes
                            ' SampleTimeLast advances one interval per sample and marks where the
                            ' evenly spaced grid should be.
                            SampleTimeLast += Profile.Interval
                            pressure = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("runtimeS"), Converter.XML.NodeType.TypeInteger)
                            ' Gap filling is skipped on the first sample (SampleTime still 0). It
                            ' runs only when the real runtime is more than one interval ahead of
                            ' the grid. E.g. with interval 10, a previous sample at 20 and this
                            ' one at 60, the grid is at 30 and rows are added for 30, 40 and 50.
                            If SampleTimeLast > 0 AndAlso SampleTime > 0 AndAlso SampleTimeLast + Profile.Interval < pressure Then
                                NewDepth = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("depthDm"), Converter.XML.NodeType.TypeDouble) / 10
                                Do While SampleTimeLast < pressure
                                    ' Depth for the filler rows comes from the previous sample's
                                    ' time and depth and this sample's time and depth at grid time
                                    ' SampleTimeLast. Every other column repeats the previous
                                    ' sample's values.
                                    SampleDepth = Calculations.Interpolate.SixValues(SampleTime, SampleTimeLast, pressure, OldDepth, NewDepth)

                                    Profile.Append1(SampleDepth)
                                    Profile.Append2(OldTemp, NewPress1, NewTankID, 0)
                                    Profile.Append4(NewTTS, SafetyStopTime, SafetyStop)
                                    Profile.Append5(ppO2Graph1, ppO2Graph2, ppO2Graph3, otu, cns, sampleSetPoint)
                                    SampleTimeLast += Profile.Interval
                                Loop
                            End If

                            ' Calculate the sample
                            SampleTime = pressure

                            Dim result As Object
                            result = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("modeOCSCRCCRGauge"), Converter.XML.NodeType.TypeInteger)
                            ' Modes 1 and 2 mark a setpoint, read from maxPPO2OrSetpoint divided
                            ' by 1000. Mode 0 and any other value give no setpoint.
                            If result = 0 Then
                                Setpoint = False
                                sampleSetPoint = 0
                            ElseIf result = 1 OrElse result = 2 Then
                                Setpoint = True
                                sampleSetPoint = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("maxPPO2OrSetpoint"), Converter.XML.NodeType.TypeDouble) / 1000
                            Else
                                Setpoint = False
                                sampleSetPoint = 0
                            End If

                            ' Depth and temperature are stored divided by 10, and they become the
                            ' "old" values for the next sample's filler rows.
                            OldDepth = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("depthDm"), Converter.XML.NodeType.TypeDouble) / 10
                            OldTemp = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("temperatureDc"), Converter.XML.NodeType.TypeDouble) / 10

                            NewPress2 = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("activeMixO2Percent"), Converter.XML.NodeType.TypeDouble)
                            NewPress1 = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("activeMixHePercent"), Converter.XML.NodeType.TypeDouble)
                            otu = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("OTU"), Converter.XML.NodeType.TypeDouble)
                            cns = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("CNS"), Converter.XML.NodeType.TypeDouble)
                            ppO2Graph1 = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("ppO2Sensor1"), Converter.XML.NodeType.TypeDouble)
                            ppO2Graph2 = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("ppO2Sensor2"), Converter.XML.NodeType.TypeDouble)
                            ppO2Graph3 = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("ppO2Sensor3"), Converter.XML.NodeType.TypeDouble)

                            ' Integer assignment rounds to even, so a stop depth of 35 gives 4 and
                            ' a stop time of 150 s gives 2.
                            SafetyStop = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("firstStopDepth"), Converter.XML.NodeType.TypeInteger) / 10
                            SafetyStopTime = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("firstStopTime"), Converter.XML.NodeType.TypeInteger) / 60
                            ' NDLOrTTS in seconds becomes whole minutes with banker's rounding,
                            ' e.g. 150 gives 2.
                            NewTTS = Math.Round(Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("NDLOrTTS"), Converter.XML.NodeType.TypeInteger) / 60)
                            ' This fallback reads the stop time before the next lines cap the
                            ' value at 199 and clear the stop time when there is no stop depth.
                            If NewTTS = 0 AndAlso SafetyStop = 0 AndAlso SafetyStopTime > 0 Then NewTTS = SafetyStopTime
                            If NewTTS > 199 Then NewTTS = 199
                            If SafetyStop = 0 Then SafetyStopTime = 0

                            ' At this point NewPress2 holds the O2 percent and NewPress1 holds the
                            ' He percent. GetTankID must run before NewPress1 is overwritten with
                            ' the tank pressure below.
                            NewTankID = GetTankID(Dive, NewPress2, NewPress1, Setpoint)

                            NewPress1 = Converter.XML.GetXMLValue(xmlsample.SelectSingleNode("tankPressure"), Converter.XML.NodeType.TypeDouble)

                            ' Add more Values
                            Profile.Append1(OldDepth)
                            Profile.Append2(OldTemp, NewPress1, NewTankID, 0)
                            Profile.Append4(NewTTS, SafetyStopTime, SafetyStop)
                            Profile.Append5(ppO2Graph1, ppO2Graph2, ppO2Graph3, otu, cns, sampleSetPoint)

                        Next

                        Profile.EnsureZeroDepthEnd()

                        ' Calculate Values
                        Profile.CalcValues()

                        ' Save the Profile data
                        Dive.Divetime = Profile.DiveTime
                        Dive.Depth = Profile.MaxDepth(True)
                        Dive.Watertemp = Profile.MinTemp(True)
                        Dive.CNS = Profile.MaxCNS
                        Dive.ProfileInt = Profile.Interval
                        Dive.Profile = Profile(1)
                        Dive.Profile2 = Profile(2)
                        Dive.Profile4 = Profile(4)
                        Dive.Profile5 = Profile(5)

                        ' Save the Pressure(s)
                        If Profile.MaxPress1(True) > 0 Then Dive.PresS = Profile.MaxPress1(True)
                        If Profile.MinPress1(True) > 0 Then Dive.PresE = Profile.MinPress1(True)

                    End If

                    ' Save the dive to the List
                    If m_AddToList Then m_DiveList.Add(Dive)

                    ' Save the Dive to the Logbook-Table
                    If m_AddToTable Then
                        ' In update mode each dive rewrites the row with the first remaining ID
                        ' and then consumes it, so successive dives take the IDs in order. When no
                        ' IDs remain, the dives are added as new rows.
                        If UpdateDives AndAlso UpdateIDs.Count > 0 Then
                            ' Profil update: rewrite Dive to selected ID
                            DiveNr = AddDiveToTable(Dive, m_DiveTable, UpdateIDs(0))
                            UpdateIDs.RemoveAt(0)
                        Else
                            DiveNr = AddDiveToTable(Dive, m_DiveTable)
                        End If
                    End If

                    CurNr += 1
                    ' Reports the file index rather than the selection position, so the first
                    ' argument can skip values when only some files are selected.
                    RaiseEvent ImportProgress(n, DiveNr, CurNr, MaxNr)

                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Drops the first 9 characters of the file name and rejoins the folder, so
    ''' "dir\diveInfo-12.xml" gives "dir\12.xml".
    ''' </summary>
    Private Function GetFooterFile(Filename As String) As String

        GetFooterFile = Tools.File.FileOnly(Filename).Substring(9)
        GetFooterFile = Tools.File.PathOnly(Filename) + "\" + GetFooterFile

    End Function
    ''' <summary>
    ''' Builds the header path beside the sample file, so "dir\12.xml" gives "dir\diveInfo-12.xml".
    ''' </summary>
    Private Function GetHeaderFile(Filename As String) As String

        GetHeaderFile = "diveInfo-" + Tools.File.FileOnly(Filename)
        GetHeaderFile = Tools.File.PathOnly(Filename) + "\" + GetHeaderFile

    End Function

    ''' <summary>
    ''' The "diveInfo" test looks at the whole path. A matching name loses its 9-character
    ''' "diveInfo-" prefix, then the last 4 characters are cut. So "diveInfo-12.xml" gives 12, and a
    ''' non-numeric remainder gives 0.
    ''' </summary>
    Private Function GetDiveNumber(Filename As String) As Integer

        Dim s As String

        If Not Filename.Contains("diveInfo") Then
            s = Tools.File.FileOnly(Filename)
        Else
            s = Tools.File.FileOnly(Filename).Substring(9)
        End If
        s = s.Substring(0, s.Length - 4)
        If IsNumeric(s) Then
            GetDiveNumber = s
        Else
            GetDiveNumber = 0
        End If
    End Function

    ''' <summary>
    ''' Timestamps count seconds from midnight of 1 January 2008 UTC, and the result is converted to
    ''' local time. E.g. 86400 gives midnight of 2 January 2008 UTC, shown in the machine's zone.
    ''' </summary>
    Private Function GetDiveDate(Timestamp As Double) As Date

        GetDiveDate = New Date(2008, 1, 1, 0, 0, 0, DateTimeKind.Utc)
        GetDiveDate = GetDiveDate.AddSeconds(Timestamp)
        GetDiveDate = GetDiveDate.ToLocalTime
    End Function

End Class
End Namespace
