' Exports the dives in the inherited dive table to UDDF, either as a hand-built version 2.2.0 XML
' document or as a version 3.2.2 object graph that is serialized with XmlSerializer. Export starts
' a BackgroundWorker whose DoWork picks Export22 or Export32 from UDDFVersion. Each export walks
' the table row by row and reports progress after every row. The worker's completion handler turns
' a thrown exception into ExportError, or else raises ExportComplete and opens the result. The
' option properties are only read inside the worker, so changing them while an export runs affects
' the dives that remain.
Imports System.Xml.Serialization
Imports System.IO

Namespace Alrevo.Export

''' <summary>
''' The export runs off the calling thread through BWorker. Callers learn its outcome only through
''' the three events below, never through a return value from Export.
''' </summary>
Public Class UDDF
        Inherits ExportBase

    ''' <summary>
    ''' Raised from the worker's ProgressChanged handler with a percentage of 0 to 100 and a
    ''' localized "n/total" message.
    ''' </summary>
    Event ExportProgress(ByVal Progress As Integer, ByVal Message As String)
    Event ExportComplete()
    ''' <summary>
    ''' Carries only the exception message. The export that failed may have already written or
    ''' partly written files.
    ''' </summary>
    Event ExportError(ByVal Message As String)
    ''' <summary>
    ''' The numeric values are only used to pick a branch in BWorker_DoWork. Version32, the default,
    ''' maps to Export32.
    ''' </summary>
    Public Enum eUDDFVersion
        Version22 = 0
        Version32 = 1
    End Enum
    ''' <summary>
    ''' A single worker per exporter instance, so at most one export of this instance runs at a
    ''' time. WithEvents lets the Handles clauses below bind DoWork, ProgressChanged and
    ''' RunWorkerCompleted.
    ''' </summary>
    Private WithEvents BWorker As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' A file-dialog filter string with two pairs of description and pattern, for callers that let
    ''' the user pick the target file.
    ''' </summary>
    Public Const SaveFileFilter = "UDDF (*.uddf)|*.uddf|XML File (*.xml)|*.xml"
    ''' <summary>
    ''' When True, Export22 treats m_ExportFile as a folder and writes one file per dive, each with
    ''' extra plot data. Export32 never reads this flag.
    ''' </summary>
    Private m_DR5Compatibility As Boolean = False
    Private m_RTF2Plaintext As Boolean = True
    Private m_ExportComments As Boolean = True
    ''' <summary>
    ''' Checked only by Export32. Export22 writes no diver data at all.
    ''' </summary>
    Private _ExportPersonalData As Boolean = False
    Private _UDDFVersion As eUDDFVersion = eUDDFVersion.Version32

    ''' <summary>
    ''' Has effect only together with UDDFVersion set to Version22, because only Export22 reads it.
    ''' </summary>
    <ComponentModel.Description("Select True and version 2.2, if you want you export the dives to a HeinrichsWeikamp DR5 dive computer.")>
    Public Property DR5Compatibility() As Boolean
        Get
            Return m_DR5Compatibility
        End Get
        Set(ByVal value As Boolean)
            m_DR5Compatibility = value
        End Set
    End Property

    <ComponentModel.Description("Convert RichText Format comments to plain text")>
    Public Property RTF2Plaintext() As Boolean
        Get
            Return m_RTF2Plaintext
        End Get
        Set(ByVal value As Boolean)
            m_RTF2Plaintext = value
        End Set
    End Property

    <ComponentModel.Description("Export dive comments")>
    Public Property ExportComments() As Boolean
        Get
            Return m_ExportComments
        End Get
        Set(ByVal value As Boolean)
            m_ExportComments = value
        End Set
    End Property

    <ComponentModel.Description("Export your name, address and contact information")>
    Public Property ExportPersonalData As Boolean
        Get
            Return _ExportPersonalData
        End Get
        Set(ByVal value As Boolean)
            _ExportPersonalData = value
        End Set
    End Property

    ''' <summary>
    ''' Chooses between Export22 and Export32 when the worker starts.
    ''' </summary>
    <ComponentModel.Description("Select UDDF Version 3.2.2 (recommended) or 2.2.0 (legacy)")>
    Public Property UDDFVersion As eUDDFVersion
        Get
            Return _UDDFVersion
        End Get
        Set(ByVal value As eUDDFVersion)
            _UDDFVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Calling Export again while an export is still running does nothing, and it raises no event.
    ''' WorkerReportsProgress must be set before the export methods call ReportProgress, because
    ''' BackgroundWorker throws otherwise.
    ''' </summary>
    Public Overrides Sub Export()
        BWorker.WorkerReportsProgress = True
        If BWorker.IsBusy = False Then
            BWorker.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. An exception thrown by either export method is caught by
    ''' BackgroundWorker and shows up as e.Error in BWorker_RunWorkerCompleted. An enum value other
    ''' than the two listed does no work but still completes normally.
    ''' </summary>
    Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
        Select Case UDDFVersion
            Case eUDDFVersion.Version22
                Call Export22()
            Case eUDDFVersion.Version32
                Call Export32()
        End Select
    End Sub

    ''' <summary>
    ''' Percentages can exceed 100, because the export methods count every table row, deleted ones
    ''' included, against a total that leaves deleted rows out. For example, with 10 rows of which 2
    ''' are deleted, the total is 8 and the last row reports 125, so this guard drops it.
    ''' </summary>
    Private Sub BWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
        If e.ProgressPercentage <= 100 Then
            RaiseEvent ExportProgress(e.ProgressPercentage, e.UserState.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Also runs when an export method returned early because m_ExportFile was empty. In that case
    ''' ExportComplete is raised and OpenFile is called although nothing was written.
    ''' </summary>
    Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
        If e.Error IsNot Nothing Then
            RaiseEvent ExportError(e.Error.Message)
            Exit Sub
        End If
        RaiseEvent ExportComplete()
        ' OpenFile is inherited and is called only after a successful run, after listeners have
        ' received ExportComplete.
        Call OpenFile()
    End Sub

    ''' <summary>
    ''' Samples the depth profile at 300 evenly spaced times across the dive and scales each depth
    ''' so the deepest point maps to 127. Without a depth profile it returns 600 'f' characters
    ''' instead. That matches 300 entries of two characters each, like the "FF" used for times past
    ''' the end.
    ''' </summary>
    Private Function DR5PlotDepth(ByVal ProfileB As Logbook.ProfileBuilder) As String
        If ProfileB.ProfileAvailable(1) = False Then Return New String("f", 600)
        Dim l_Profile As String = ""
        ' DiveTime is multiplied by 60, so NumPoints is the dive length in seconds, and it is
        ' compared against seconds below.
        Dim NumPoints As Integer = ProfileB.DiveTime * 60
        Dim Maxdepth As Single = ProfileB.MaxDepth(True)
        ' This is the scale factor. For example, with a maximum depth of 20, MaxY is 127 / 20 =
        ' 6.35, and a depth of 10 gives 63.5, which Integer assignment rounds to 64.
        Dim MaxY As Single = 127 / Maxdepth
        Dim Time As Integer
        Dim PlotDepth As Integer
        ' Step size in thousandths of a second, which keeps sub-second precision before integer
        ' conversion. For example, for 30 minutes NumPoints is 1800 and TimePerPoint is 1800000 /
        ' 299, rounded to 6020. Point 299 then falls at 299 × 6020 / 1000 = 1799.98, rounded to
        ' 1800, which is still within the dive.
        Dim TimePerPoint As Integer = (NumPoints * 1000) / 299
        For i = 0 To 299
            Time = (i * TimePerPoint) / 1000
            ' Rounding can push a late point past NumPoints. Such a point is written as "FF"
            ' rather than asking the profile for a time beyond the dive.
            If Time <= NumPoints Then
                PlotDepth = ProfileB.GetDepth(New TimeSpan(0, 0, Time), True) * MaxY
                If PlotDepth < 0 Then PlotDepth = 0
                If PlotDepth > 127 Then PlotDepth = 127
                l_Profile = l_Profile & Converter.Binary.GetHex(PlotDepth)
            Else
                l_Profile = l_Profile & "FF"
            End If
        Next i
        ' Returns the hex string in lower case, so the "FF" filler and any upper-case output of
        ' GetHex come out as "ff".
        Return l_Profile.ToLower
    End Function

    ''' <summary>
    ''' Uses the same 300-point sampling as DR5PlotDepth, but encodes the temperature as its
    ''' distance below 25 degrees in steps of 0.2. It returns 600 'f' characters when profile 2 is
    ''' missing.
    ''' </summary>
    Private Function DR5PlotTemp(ByVal ProfileB As Logbook.ProfileBuilder) As String
        If ProfileB.ProfileAvailable(2) = False Then Return New String("f", 600)
        Dim l_Profile As String = ""
        Dim NumPoints As Integer = ProfileB.DiveTime * 60
        Dim Time As Integer
        Dim PlotTemp As Integer
        Dim TimePerPoint As Integer = (NumPoints * 1000) / 299
        For i = 0 To 299
            Time = (i * TimePerPoint) / 1000
            If Time <= NumPoints Then
                ' For example, 15 degrees gives (25 − 15) / 0.2 = 50. Anything at or above 25
                ' clamps to 0, and anything at or below −0.4 gives 127 or more and clamps to 127.
                PlotTemp = (25 - ProfileB.GetTemperature(New TimeSpan(0, 0, Time), True)) / 0.2
                If PlotTemp < 0 Then PlotTemp = 0
                If PlotTemp > 127 Then PlotTemp = 127
                l_Profile = l_Profile & Converter.Binary.GetHex(PlotTemp)
            Else
                l_Profile = l_Profile & "FF"
            End If
        Next i
        Return l_Profile.ToLower
    End Function

    ''' <summary>
    ''' Builds the 2.2.0 document node by node with XmlDocument. The fixed header (generator, one
    ''' air mix, and one repetition group) is created once. A dive element is then appended per row
    ''' that isn't deleted. Depending on m_DR5Compatibility, the document is saved once at the end
    ''' or once per dive.
    ''' </summary>
    Private Sub Export22()
        Dim ProfileB As New Logbook.ProfileBuilder
        Dim i, p, TotalDives As Integer
        Dim l_row As DataRow
        Dim UDDFFile As Xml.XmlDocument
        Dim UDDFElement As Xml.XmlElement
        Dim GeneratorElement, ProfileElement, RepetitiongroupElement, DiveElement, SamplesElement, WayPointElement As Xml.XmlElement
        Dim XModule, XModuleChild As Xml.XmlElement
        Dim HasTemp As Boolean
        Dim m_SaveFile As String = ""

        ' Select() with no arguments returns only current rows, so deleted rows are not counted in
        ' the progress total. The loop below still visits them.
        TotalDives = m_DiveTable.Select.Length

        ' An empty target ends the export without writing anything. The worker still completes
        ' normally.
        If m_ExportFile = "" Then Exit Sub  'No file to create

        'Create UDDF File
        UDDFFile = New Xml.XmlDocument

        'UDDF Element (root)
        UDDFElement = UDDFFile.CreateElement("uddf")
        UDDFElement.SetAttribute("version", "2.2.0")
        UDDFFile.AppendChild(UDDFElement)

        'Generator Element
        GeneratorElement = UDDFFile.CreateElement("generator")
        UDDFElement.AppendChild(GeneratorElement)
        Dim Comment = UDDFFile.CreateComment("UDDF file created by Diving Log 6.0 (www.dive-logbook.example) at " & Now.ToString)
        ' Inserting the XML comment before the generator element makes it the first child of the
        ' root.
        UDDFElement.InsertBefore(Comment, GeneratorElement)

        XModule = UDDFFile.CreateElement("name")
        XModule.InnerText = "Diving Log 6.0"
        GeneratorElement.AppendChild(XModule)

        'Manufacturer
        XModule = UDDFFile.CreateElement("manufacturer")
        GeneratorElement.AppendChild(XModule)
        XModuleChild = UDDFFile.CreateElement("name")
        XModuleChild.InnerText = "John Sample"
        XModule.AppendChild(XModuleChild)
        'Contact
        XModuleChild = UDDFFile.CreateElement("contact")
        XModule.AppendChild(XModuleChild)
        Dim ContactMailElement As Xml.XmlElement = UDDFFile.CreateElement("email")
        ContactMailElement.InnerText = "info@dive-logbook.example"
        XModuleChild.AppendChild(ContactMailElement)
        Dim ContactHomepageElement As Xml.XmlElement = UDDFFile.CreateElement("homepage")
        ContactHomepageElement.InnerText = Tools.Web.GetAlreVoURL()
        XModuleChild.AppendChild(ContactHomepageElement)


        XModule = UDDFFile.CreateElement("version")
        ' The version of the running application, not of the UDDF format.
        XModule.InnerText = My.Application.Info.Version.ToString
        GeneratorElement.AppendChild(XModule)

        'Date
        XModule = UDDFFile.CreateElement("date")
        GeneratorElement.AppendChild(XModule)
        XModuleChild = UDDFFile.CreateElement("year")
        XModuleChild.InnerText = Now.Year.ToString
        XModule.AppendChild(XModuleChild)
        XModuleChild = UDDFFile.CreateElement("month")
        XModuleChild.InnerText = Now.Month.ToString
        XModule.AppendChild(XModuleChild)
        XModuleChild = UDDFFile.CreateElement("day")
        XModuleChild.InnerText = Now.Day.ToString
        XModule.AppendChild(XModuleChild)
        'End Date


        'Gasdefinitions  ==========================================================================================================
        GeneratorElement = UDDFFile.CreateElement("gasdefinitions")
        ' The variable GeneratorElement is reused here for the gasdefinitions node. Every sample
        ' block written below refers to this single mix through switchmix ref "air".
        UDDFElement.AppendChild(GeneratorElement)
        XModule = UDDFFile.CreateElement("mix")
        XModule.SetAttribute("id", "air")
        GeneratorElement.AppendChild(XModule)
        XModuleChild = UDDFFile.CreateElement("name")
        XModuleChild.InnerText = "air"
        XModule.AppendChild(XModuleChild)
        XModuleChild = UDDFFile.CreateElement("o2")
        XModuleChild.InnerText = "0.210"
        XModule.AppendChild(XModuleChild)
        XModuleChild = UDDFFile.CreateElement("n2")
        XModuleChild.InnerText = "0.790"
        XModule.AppendChild(XModuleChild)
        XModuleChild = UDDFFile.CreateElement("he")
        XModuleChild.InnerText = "0.000"
        XModule.AppendChild(XModuleChild)
        XModuleChild = UDDFFile.CreateElement("ar")
        XModuleChild.InnerText = "0.000"
        XModule.AppendChild(XModuleChild)
        XModuleChild = UDDFFile.CreateElement("h2")
        XModuleChild.InnerText = "0.000"
        XModule.AppendChild(XModuleChild)


        'Profiledata  ==========================================================================================================
        'Profiledata Element
        ProfileElement = UDDFFile.CreateElement("profiledata")
        UDDFElement.AppendChild(ProfileElement)

        'ProfiledataModule Element #12 - RepetitiongroupElement
        RepetitiongroupElement = UDDFFile.CreateElement("repetitiongroup")
        ' Every dive goes into this one group. In DR5 mode the group is emptied after each save,
        ' and its id is set again.
        RepetitiongroupElement.SetAttribute("id", "1")
        ProfileElement.AppendChild(RepetitiongroupElement)

        'loop throught divetable and create file
        For i = 0 To m_DiveTable.Rows.Count - 1
            l_row = m_DiveTable.Rows(i)
            ' Deleted rows are skipped for output, but they still advance the progress counter at
            ' the end of the loop body.
            If l_row.RowState <> DataRowState.Deleted Then
                'DiveElement Element #01
                DiveElement = UDDFFile.CreateElement("dive")
                ' The table's ID becomes the dive's XML id, so IDs must be unique across the
                ' exported rows for the document to stay consistent.
                DiveElement.SetAttribute("id", l_row.Item("ID").ToString)
                RepetitiongroupElement.AppendChild(DiveElement)
                'Datum
                XModule = UDDFFile.CreateElement("date")
                DiveElement.AppendChild(XModule)
                XModuleChild = UDDFFile.CreateElement("year")
                XModuleChild.InnerText = CDate(l_row.Item("Divedate")).Year.ToString
                XModule.AppendChild(XModuleChild)
                XModuleChild = UDDFFile.CreateElement("month")
                XModuleChild.InnerText = CDate(l_row.Item("Divedate")).Month.ToString
                XModule.AppendChild(XModuleChild)
                XModuleChild = UDDFFile.CreateElement("day")
                XModuleChild.InnerText = CDate(l_row.Item("Divedate")).Day.ToString
                XModule.AppendChild(XModuleChild)
                'Time
                If IsDate(l_row.Item("Entrytime")) Then
                    XModule = UDDFFile.CreateElement("time")
                    DiveElement.AppendChild(XModule)
                    XModuleChild = UDDFFile.CreateElement("hour")
                    XModuleChild.InnerText = CDate(l_row.Item("Entrytime")).Hour.ToString
                    XModule.AppendChild(XModuleChild)
                    XModuleChild = UDDFFile.CreateElement("minute")
                    XModuleChild.InnerText = CDate(l_row.Item("Entrytime")).Minute.ToString
                    XModule.AppendChild(XModuleChild)
                End If

                XModule = UDDFFile.CreateElement("divenumber")
                XModule.InnerText = l_row.Item("Number").ToString
                DiveElement.AppendChild(XModule)

                If IsNumeric(l_row.Item("Airtemp")) Then
                    XModule = UDDFFile.CreateElement("airtemperature")
                    ' Temperatures are stored in Celsius and written in Kelvin with one decimal.
                    ' Non-numeric values omit the element entirely.
                    XModule.InnerText = Converter.XML.NumberToXMLString(Calculations.Units.CelsiusToKelvin(CSng(l_row.Item("Airtemp"))), 1)
                    DiveElement.AppendChild(XModule)
                End If

                If IsNumeric(l_row.Item("Watertemp")) Then
                    XModule = UDDFFile.CreateElement("lowesttemperature")
                    XModule.InnerText = Converter.XML.NumberToXMLString(Calculations.Units.CelsiusToKelvin(CSng(l_row.Item("Watertemp"))), 1)
                    DiveElement.AppendChild(XModule)
                End If

                XModule = UDDFFile.CreateElement("greatestdepth")
                XModule.InnerText = Converter.XML.NumberToXMLString(l_row.Item("Depth"), 1)
                DiveElement.AppendChild(XModule)

                ' A Water code of 1 writes a density of 1030.0, and a code of 2 writes 1000.0. Any
                ' other code leaves the density element out.
                If Converter.Format.ToNumericInt(l_row.Item("Water")) = 1 Then
                    XModule = UDDFFile.CreateElement("density")
                    XModule.InnerText = "1030.0"
                    DiveElement.AppendChild(XModule)
                ElseIf Converter.Format.ToNumericInt(l_row.Item("Water")) = 2 Then
                    XModule = UDDFFile.CreateElement("density")
                    XModule.InnerText = "1000.0"
                    DiveElement.AppendChild(XModule)
                End If

                'Comments;
                If m_ExportComments = True Then
                    XModule = UDDFFile.CreateElement("notes")
                    DiveElement.AppendChild(XModule)
                    XModuleChild = UDDFFile.CreateElement("text")
                    If m_RTF2Plaintext = True Then
                        XModuleChild.InnerText = Converter.RTF.ToText(Converter.Format.ToNormalString(l_row.Item("Comments")))
                    Else
                        XModuleChild.InnerText = Converter.Format.ToNormalString(l_row.Item("Comments"))

                    End If
                    XModule.AppendChild(XModuleChild)
                End If
                'WaypointModule Element(s) #04 - Profile;
                If Converter.Format.ToNormalString(l_row.Item("Profile")) <> "" Then
                    'Samples Element
                    SamplesElement = UDDFFile.CreateElement("samples")
                    DiveElement.AppendChild(SamplesElement)

                    ProfileB.Interval = Converter.Format.ToNumericInt(l_row.Item("ProfileInt"))
                    ProfileB.Profile(1) = Converter.Format.ToNormalString(l_row.Item("Profile"))
                    ProfileB.Profile(2) = Converter.Format.ToNormalString(l_row.Item("Profile2"))
                    ProfileB.Profile(3) = Converter.Format.ToNormalString(l_row.Item("Profile3"))
                    ' CalcValues must run after Interval and the profile strings are set, because
                    ' the ProfileAvailable, GetDepth and GetTemperature calls below read what it
                    ' derives.
                    ProfileB.CalcValues()

                    HasTemp = ProfileB.ProfileAvailable(2)
                    If m_DR5Compatibility Then
                        XModule = UDDFFile.CreateElement("program")
                        ' Inserting before the dive's date child makes the program element the
                        ' dive's first child.
                        DiveElement.InsertBefore(XModule, DiveElement.SelectSingleNode("date"))
                        XModuleChild = UDDFFile.CreateElement("drxplotdepth")
                        XModuleChild.InnerText = DR5PlotDepth(ProfileB)
                        XModule.AppendChild(XModuleChild)
                        XModuleChild = UDDFFile.CreateElement("drxplottemp")
                        XModuleChild.InnerText = DR5PlotTemp(ProfileB)
                        XModule.AppendChild(XModuleChild)
                    End If
                    WayPointElement = UDDFFile.CreateElement("waypoint")

                    'First Waypoint  - Diving form surface to depth level
                    XModule = UDDFFile.CreateElement("depth")
                    ' Here GetDepth is given a sample index (0 is the first sample), whereas the
                    ' plot functions above pass a TimeSpan.
                    XModule.InnerText = Converter.XML.NumberToXMLString(ProfileB.GetDepth(0, True), 2)
                    WayPointElement.AppendChild(XModule)
                    XModule = UDDFFile.CreateElement("divetime")
                    XModule.InnerText = Converter.XML.NumberToXMLString(0)
                    WayPointElement.AppendChild(XModule)
                    If HasTemp Then
                        XModule = UDDFFile.CreateElement("temperature")
                        XModule.InnerText = Converter.XML.NumberToXMLString(Calculations.Units.CelsiusToKelvin(ProfileB.GetTemperature(0, True)), 1)
                        WayPointElement.AppendChild(XModule)
                    End If
                    XModule = UDDFFile.CreateElement("switchmix")
                    XModule.SetAttribute("ref", "air")
                    WayPointElement.AppendChild(XModule)
                    ' Only the first waypoint carries switchmix, because the whole dive uses the
                    ' single air mix.
                    SamplesElement.AppendChild(WayPointElement)

                    'Following Waypoints - Waypoints for arbitrary depth changes 
                    For p = 1 To ProfileB.ProfilePoints(1) - 1
                        WayPointElement = UDDFFile.CreateElement("waypoint")
                        XModule = UDDFFile.CreateElement("depth")
                        XModule.InnerText = Converter.XML.NumberToXMLString(ProfileB.GetDepth(p, True), 2)
                        WayPointElement.AppendChild(XModule)
                        XModule = UDDFFile.CreateElement("divetime")
                        XModule.InnerText = Converter.XML.NumberToXMLString(ProfileB.Interval * p)
                        WayPointElement.AppendChild(XModule)
                        If HasTemp Then
                            XModule = UDDFFile.CreateElement("temperature")
                            XModule.InnerText = Converter.XML.NumberToXMLString(Calculations.Units.CelsiusToKelvin(ProfileB.GetTemperature(p, True)), 1)
                            WayPointElement.AppendChild(XModule)
                        End If
                        SamplesElement.AppendChild(WayPointElement)
                    Next
                End If

                ' In this mode m_ExportFile is used as a folder, and each dive is saved as its own
                ' file. The name is built from the combined entry date and time, then depth and
                ' dive time padded to three digits. For example, depth 18 and time 45 add "018045"
                ' before ".uddf".
                If m_DR5Compatibility Then
                    m_SaveFile = Tools.File.AddBackSlash(m_ExportFile) & "log_uddf__"
                    m_SaveFile &= Converter.Format.CombineDateTime(l_row.Item("Divedate"), l_row.Item("Entrytime")).ToString("yyyyMMddHHmmss")
                    m_SaveFile &= Converter.Format.ToNumericInt(l_row.Item("Depth")).ToString("000")
                    m_SaveFile &= Converter.Format.ToNumericInt(l_row.Item("Divetime")).ToString("000")
                    m_SaveFile &= ".uddf"
                    UDDFFile.Save(m_SaveFile)
                    ' RemoveAll drops both the dives and the id attribute of the group, so the id
                    ' is set again. The header and gas definitions stay in place for the next
                    ' dive's file.
                    RepetitiongroupElement.RemoveAll()
                    RepetitiongroupElement.SetAttribute("id", "1")
                End If
            End If
            ' p is reused as a 1-based row counter for the progress message, so its value as a
            ' sample index is no longer needed at this point.
            p = i + 1

            ' The percentage is computed as a Double and then rounded by CInt. For example, row 3
            ' of 8 reports 38.
            BWorker.ReportProgress(CInt((p / TotalDives) * 100), Common.lngDLL.LoadText(12036) & " " & p.ToString & "/" & TotalDives.ToString)

        Next

        ' In DR5 mode every dive has already been saved inside the loop, so only the single-file
        ' mode saves here.
        If m_DR5Compatibility = False Then
            UDDFFile.Save(m_ExportFile)
        End If

    End Sub

    ''' <summary>
    ''' Builds the 3.2.2 document as typed UDDF32 objects and collects them into lists while walking
    ''' the rows. Sites and gas mixes are shared across dives. The divesite, gasdefinitions and
    ''' profiledata sections are attached only when they are non-empty, and the result is serialized
    ''' in one step at the end.
    ''' </summary>
    Private Sub Export32()

        Dim ProfileB As New Logbook.ProfileBuilder
        Dim i, p, TotalDives As Integer
        Dim l_row, r_row As DataRow
        Dim uDDF As New UDDF32.uddf
        Dim currentContact As UDDF32.contactType
        Dim currentDiver As UDDF32.personType
        Dim currentDive As UDDF32.diveType
        Dim currentInfoBefore As UDDF32.informationbeforediveType
        Dim currentInfoAfter As UDDF32.informationafterdiveType
        Dim currentSample As UDDF32.waypointType
        Dim currentSwitchmiX As Integer
        Dim currentTankID As Integer
        Dim currentTank As Logbook.Tank
        Dim TankList As New List(Of Logbook.Tank)
        Dim currentSite As UDDF32.siteType


        Dim mydives As New List(Of UDDF32.diveType)
        Dim mywaypoints As New List(Of UDDF32.waypointType)
        Dim mySites As New List(Of UDDF32.siteType)
        Dim myLinks As New List(Of UDDF32.linkType)
        ' Keyed by the tank's short gas string, so each distinct gas appears once no matter how
        ' many dives or tanks use it.
        Dim gasdefinitions As New Dictionary(Of String, UDDF32.mixType)

        TotalDives = m_DiveTable.Select.Length


        If m_ExportFile = "" Then
            Exit Sub  'No file to create
        End If

        uDDF.version = "3.2.2"

        ' The generator contact comes from Tools.Web, not from the user's own data.
        currentContact = New UDDF32.contactType With {.email = {Tools.Web.GetAlreVoEmail}, .homepage = {Tools.Web.GetAlreVoURL}}

        uDDF.generator = New UDDF32.generator With {.name = Common.ProgramTitle, .manufacturer = New UDDF32.manufacturerType With {.name = "John Sample", .contact = currentContact}}
        uDDF.generator.version = My.Application.Info.Version.ToString
        uDDF.generator.datetime = Date.Now
        uDDF.generator.datetimeSpecified = True

        ' Only the first row of the Personal table is used. If the table is empty, no diver
        ' section is written at all.
        Common.LogDB.LoadData("SELECT * FROM Personal", "Personal")
        If Common.LogDB.DBTable.Rows.Count > 0 Then
            currentDiver = New UDDF32.personType
            r_row = Common.LogDB.DBTable.Rows(0)

            ' With ExportPersonalData off, the owner element is still written, but it carries only
            ' the id set below.
            If ExportPersonalData Then

                currentDiver.personal = New UDDF32.personalType() With {
                    .firstname = Converter.Format.ToNormalString(r_row.Item("FirstName")),
                    .lastname = Converter.Format.ToNormalString(r_row.Item("LastName")),
                    .bloodgroup = Converter.Format.ToNormalString(r_row.Item("Bloodgroup")),
                    .birthdate = New UDDF32.encapsulatedDateTimeType With {.datetime = Converter.Format.ToDateOrEmptyDate(r_row.Item("Birthdate"))}
                }
                currentDiver.address = New UDDF32.addressType With {.street = Converter.Format.ToNormalString(r_row.Item("Street")), .postcode = Converter.Format.ToNormalString(r_row.Item("Zip")), .city = Converter.Format.ToNormalString(r_row.Item("City")), .province = Converter.Format.ToNormalString(r_row.Item("State")), .country = Converter.Format.ToNormalString(r_row.Item("Country"))}
                currentDiver.contact = New UDDF32.contactType With {.phone = {Converter.Format.ToNormalString(r_row.Item("Phone"))}, .fax = {Converter.Format.ToNormalString(r_row.Item("Fax"))}, .mobilephone = {Converter.Format.ToNormalString(r_row.Item("Mobile"))}, .email = {Converter.Format.ToNormalString(r_row.Item("Email"))}, .homepage = {Converter.Format.ToNormalString(r_row.Item("URL"))}}
                ' ToDateOrEmptyDate supplies the check date, and datetimeSpecified is forced to
                ' True, so a date is always written for the examination.
                currentDiver.medical = {New UDDF32.examinationType With {.datetime = Converter.Format.ToDateOrEmptyDate(r_row.Item("LastMediCheck")), .datetimeSpecified = True, .notes = {Converter.Format.ToNormalString(r_row.Item("EmergContact"))}}}
            End If
            ' The id is the log file's name without its path.
            currentDiver.id = Tools.File.FileOnly(Common.LogFile, False)

            uDDF.diver = New UDDF32.diver() With {.owner = currentDiver}
        End If


        For i = 0 To m_DiveTable.Rows.Count - 1
            l_row = m_DiveTable.Rows(i)

            ' Both lists are reused for every row and must be cleared first. Otherwise a dive
            ' would inherit the links and samples of the previous one.
            mywaypoints.Clear()
            myLinks.Clear()

            If l_row.RowState <> DataRowState.Deleted Then
                currentDive = New UDDF32.diveType
                currentDive.id = l_row.Item("ID").ToString


                currentSite = New UDDF32.siteType
                ' This GUID-based id is a fallback. It stays only when no Place row matches, and
                ' then each such dive gets its own site.
                currentSite.id = "site" & Guid.NewGuid.ToString("N")
                currentSite.name = Converter.Format.ToNormalString(l_row.Item("Place"))
                currentSite.geography = New UDDF32.geographyType() With {.address = New UDDF32.addressType() With {.country = Converter.Format.ToNormalString(l_row.Item("Country")), .city = Converter.Format.ToNormalString(l_row.Item("City"))}}

                Common.LogDB.LoadData("SELECT * FROM Place WHERE ID=" & Converter.Format.ToNumericInt(l_row.Item("PlaceID")), "Place")
                If Common.LogDB.DBTable.Rows.Count > 0 Then
                    r_row = Common.LogDB.DBTable.Rows(0)
                    ' When the place is found, the id is derived from its database ID. Several
                    ' dives at the same place then share one id and, through the check below, one
                    ' site entry.
                    currentSite.id = "site" & r_row.Item("ID")
                    currentSite.notes = {Converter.Format.ToNormalString(r_row.Item("Comments"))}

                    If Not Converter.Format.IsNull(r_row.Item("Lat")) Then
                        currentSite.geography.latitude = Converter.Geo.WG84ToDouble(Converter.Format.ToNormalString(r_row.Item("Lat")))
                        currentSite.geography.latitudeSpecified = True
                    End If

                    If Not Converter.Format.IsNull(r_row.Item("Lon")) Then
                        currentSite.geography.longitude = Converter.Geo.WG84ToDouble(Converter.Format.ToNormalString(r_row.Item("Lon")))
                        currentSite.geography.longitudeSpecified = True
                    End If

                    If Not Converter.Format.IsNull(r_row.Item("Rating")) Then
                        currentSite.rating = {New UDDF32.ratingType With {.ratingvalue = Converter.Format.ToNumericInt(r_row.Item("Rating"))}}
                    End If

                    If Not Converter.Format.IsNull(r_row.Item("MaxDepth")) Then
                        currentSite.sitedata = New UDDF32.sitedataType With {.maximumdepth = Converter.Format.ToNumericSng(r_row.Item("MaxDepth")), .maximumdepthSpecified = True}
                    End If
                End If

                ' The first dive at a site decides its stored name, country and city, and later
                ' dives with the same id only add a link.
                If Not mySites.Any(Function(site) site.id = currentSite.id) Then
                    mySites.Add(currentSite)
                End If

                myLinks.Add(New UDDF32.linkType With {.ref = currentSite.id})

                currentInfoBefore = New UDDF32.informationbeforediveType
                currentInfoBefore.divenumber = Converter.Format.ToNormalString(l_row.Item("Number"))
                currentInfoBefore.datetime = Converter.Format.CombineDateTime(l_row.Item("Divedate"), l_row.Item("Entrytime"))
                ' The link array is taken from myLinks, which at this point holds just the one
                ' site link.
                currentInfoBefore.link = myLinks.ToArray

                If Not Converter.Format.IsNull(l_row.Item("Airtemp")) Then
                    ' Converted from Celsius to Kelvin. The Specified flag tells XmlSerializer to
                    ' emit the value, so a null Airtemp leaves the element out.
                    currentInfoBefore.airtemperature = Calculations.Units.CelsiusToKelvin(CSng(l_row.Item("Airtemp")))
                    currentInfoBefore.airtemperatureSpecified = True
                End If

                currentDive.informationbeforedive = currentInfoBefore

                If Converter.Format.ToNormalString(l_row.Item("Profile")) <> "" Then

                    ' Clears the values left from the previous dive before the new profile is
                    ' loaded.
                    ProfileB.Clear()

                    ProfileB.Interval = Converter.Format.ToNumericInt(l_row.Item("ProfileInt"))
                    ProfileB.Profile(1) = Converter.Format.ToNormalString(l_row.Item("Profile"))
                    ProfileB.Profile(2) = Converter.Format.ToNormalString(l_row.Item("Profile2"))
                    ProfileB.Profile(3) = Converter.Format.ToNormalString(l_row.Item("Profile3"))
                    ProfileB.Profile(4) = Converter.Format.ToNormalString(l_row.Item("Profile4"))
                    ProfileB.Profile(5) = Converter.Format.ToNormalString(l_row.Item("Profile5"))
                    ProfileB.CalcValues()
                    ' The bookmark list is loaded fresh for each dive, because matched bookmarks
                    ' are removed from it in the sample loop below.
                    ProfileB.BookmarkList = Logbook.Collections.GetBookmarkList(l_row.Item("ID"))
                    TankList = Logbook.Collections.GetTankList(l_row.Item("ID"))
                    ' Set to −1 so the first sample always counts as a tank change and gets a
                    ' switchmix, given that tank IDs are never −1.
                    currentSwitchmiX = -1

                    For p = 0 To ProfileB.ProfilePoints(1) - 1
                        currentSample = New UDDF32.waypointType
                        ' Unlike Export22, sampling starts at p = 0, so the first sample is
                        ' included in the loop.
                        currentSample.divetime = ProfileB.Interval * p
                        currentSample.divetimeSpecified = True
                        currentSample.depth = ProfileB.GetDepth(p, True)
                        currentSample.depthSpecified = True
                        ' Values are rescaled for UDDF: times stored in minutes are multiplied by
                        ' 60 to give seconds, the heart rate is divided by 60, and CNS is divided
                        ' by 100, so 45 becomes 0.45. Each Specified flag ties the value to the
                        ' availability of the profile it comes from.
                        currentSample.remainingbottomtime = ProfileB.GetRBT(p) * 60
                        currentSample.remainingbottomtimeSpecified = ProfileB.ProfileAvailable(2)
                        currentSample.pulserate = ProfileB.GetHeartrate(p) / 60
                        currentSample.pulserateSpecified = ProfileB.ProfileAvailable(3)
                        currentSample.heading = ProfileB.GetCompass(p)
                        currentSample.headingSpecified = ProfileB.ProfileAvailable(3)
                        currentSample.nodecotime = ProfileB.GetDecoTime(p) * 60
                        currentSample.nodecotimeSpecified = ProfileB.ProfileAvailable(4)
                        currentSample.otu = ProfileB.GetOTU(p)
                        currentSample.otuSpecified = ProfileB.ProfileAvailable(5)
                        currentSample.cns = ProfileB.GetCNS(p) / 100
                        currentSample.cnsSpecified = ProfileB.ProfileAvailable(5)


                        ' The temperature is written only when it is above 0 Celsius, so samples
                        ' at or below freezing carry no temperature.
                        If ProfileB.ProfileAvailable(2) AndAlso ProfileB.GetTemperature(p, True) > 0 Then
                            currentSample.temperature = Calculations.Units.CelsiusToKelvin(ProfileB.GetTemperature(p, True))
                            currentSample.temperatureSpecified = True
                        End If

                        If ProfileB.ProfileAvailable(4) Then
                            currentSample.decostop = {New UDDF32.waypointTypeDecostop With {.decodepth = ProfileB.GetStopDepth(p, True), .duration = ProfileB.GetStopTime(p) * 60}}
                        End If

                        If ProfileB.ProfileAvailable(5) Then
                            ' ppO2 values are multiplied by 100000, converting bar to pascal, so
                            ' 1.2 becomes 120000, as are tank pressures below. Refs "1" to "3"
                            ' label the three readings.
                            currentSample.measuredpo2 = {New UDDF32.waypointTypeMeasuredpo2 With {.ref = "1", .Value = ProfileB.GetPPO2(p, 1) * 100000.0F}, New UDDF32.waypointTypeMeasuredpo2 With {.ref = "2", .Value = ProfileB.GetPPO2(p, 2) * 100000.0F}, New UDDF32.waypointTypeMeasuredpo2 With {.ref = "3", .Value = ProfileB.GetPPO2(p, 3) * 100000.0F}}
                        End If


                        Dim tankpressures As New List(Of UDDF32.waypointTypeTankpressure)

                        If ProfileB.ProfileAvailable(2) Then
                            tankpressures.Add(New UDDF32.waypointTypeTankpressure With {.ref = "1", .Value = ProfileB.GetPress1(p, True) * 100000.0F})
                        End If

                        If ProfileB.ProfileAvailable(3) Then
                            tankpressures.Add(New UDDF32.waypointTypeTankpressure With {.ref = "2", .Value = ProfileB.GetPress2(p, True) * 100000.0F})
                            tankpressures.Add(New UDDF32.waypointTypeTankpressure With {.ref = "3", .Value = ProfileB.GetPress3(p, True) * 100000.0F})
                        End If

                        ' An empty array is never assigned, so samples without pressure data omit
                        ' the element instead of writing it empty.
                        If tankpressures.Count > 0 Then
                            currentSample.tankpressure = tankpressures.ToArray
                        End If

                        currentTankID = ProfileB.GetTankID(p)

                        ' A switchmix is written only on samples where the tank ID differs from
                        ' that of the previous sample. For example, with tank IDs 5, 5 and 7,
                        ' samples 0 and 2 get one.
                        If currentTankID <> currentSwitchmiX Then
                            currentTank = TankList.FirstOrDefault(Function(t) t.ID = currentTankID)

                            currentSample.switchmix = New UDDF32.linkType With {.ref = currentTank.ToShortGasString}
                            currentSwitchmiX = currentTankID

                            If Not gasdefinitions.ContainsKey(currentTank.ToShortGasString) Then
                                ' The mix is registered on first use, and its id equals the
                                ' switchmix ref above, so references resolve. O2 and He are stored
                                ' as percentages and written as fractions, so 32 becomes 0.32.
                                gasdefinitions.Add(currentTank.ToShortGasString, New UDDF32.mixType With {.id = currentTank.ToShortGasString, .name = currentTank.ToGasString, .o2 = currentTank.O2 / 100, .o2Specified = True, .he = currentTank.He / 100, .heSpecified = True})
                            End If
                        End If

                        If ProfileB.BookmarkList.Count > 0 Then
                            ' Takes the first bookmark in list order whose time has been reached
                            ' and removes it, so each bookmark marks at most one sample. For
                            ' example, with an interval of 10, a bookmark at 25 lands on the
                            ' sample at 30.
                            Dim bm As Logbook.Bookmark = ProfileB.BookmarkList.FirstOrDefault(Function(b) ProfileB.Interval * p >= b.Divetime)
                            If Not bm Is Nothing Then
                                currentSample.setmarker = bm.BookmarkText
                                ProfileB.BookmarkList.Remove(bm)
                            End If
                        End If

                        mywaypoints.Add(currentSample)
                    Next


                    currentDive.samples = mywaypoints.ToArray
                End If


                currentInfoAfter = New UDDF32.informationafterdiveType
                ' Dive time is multiplied by 60, converting minutes to seconds. Average depth and
                ' rating are always written, even when their fields are empty.
                currentInfoAfter.diveduration = Converter.Format.ToNumericSng(l_row.Item("Divetime")) * 60
                currentInfoAfter.greatestdepth = Converter.Format.ToNumericSng(l_row.Item("Depth"))
                currentInfoAfter.averagedepth = Converter.Format.ToNumericSng(l_row.Item("DepthAvg"))
                currentInfoAfter.averagedepthSpecified = True
                currentInfoAfter.rating = New UDDF32.ratingType() With {.ratingvalue = Converter.Format.ToNumericInt(l_row.Item("Rating"))}

                If Not Converter.Format.IsNull(l_row.Item("Watertemp")) Then
                    ' The lowest temperature comes from the row's Watertemp field, not from the
                    ' profile. A null value leaves the element out.
                    currentInfoAfter.lowesttemperature = Calculations.Units.CelsiusToKelvin(CSng(l_row.Item("Watertemp")))
                    currentInfoAfter.lowesttemperatureSpecified = True
                End If

                'Comments;
                If m_ExportComments Then
                    ' The notes array always has one entry when comments are exported, even if the
                    ' field is empty.
                    If m_RTF2Plaintext Then
                        currentInfoAfter.notes = {Converter.RTF.ToText(Converter.Format.ToNormalString(l_row.Item("Comments")))}
                    Else
                        currentInfoAfter.notes = {Converter.Format.ToNormalString(l_row.Item("Comments"))}
                    End If
                End If

                currentDive.informationafterdive = currentInfoAfter
                ' Only rows that are not deleted produce a dive. The progress counter below still
                ' counts every row.
                mydives.Add(currentDive)

            End If

            p = i + 1

            BWorker.ReportProgress(CInt((p / TotalDives) * 100), Common.lngDLL.LoadText(12036) & " " & p.ToString & "/" & TotalDives.ToString)

        Next

        If mySites.Count > 0 Then
            uDDF.divesite = New UDDF32.divesite With {.site = mySites.ToArray}
        End If

        If gasdefinitions.Count > 0 Then
            uDDF.gasdefinitions = gasdefinitions.Values.ToArray
        End If

        If mydives.Count > 0 Then
            ' All dives go into one repetition group with id 1, the same layout Export22 uses.
            uDDF.profiledata = {New UDDF32.repetitiongroupType With {.id = 1, .dive = mydives.ToArray}}
        End If


        ' The Using block closes the file even if serialization throws. The exception then reaches
        ' BWorker_RunWorkerCompleted as e.Error.
        Using writer As New System.IO.StreamWriter(m_ExportFile)
            Dim serializer As New XmlSerializer(GetType(UDDF32.uddf))
            serializer.Serialize(writer, uDDF)
        End Using


    End Sub

End Class

End Namespace
