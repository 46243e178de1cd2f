' Downloads dive logs from a Suunto dive computer by running an external converter executable that
' writes an XML file, then parses that XML into Dive objects in the dive list inherited from the
' base class. StartDownload runs up to three steps in a fixed order: launch the executable
' (Download), parse its XML (ReadXMLFile), then delete the XML. Each step has its own flag, and a
' nonzero result from the first step skips the later two. The settings held in the fields become
' command-line switches. ReadXMLFile overwrites m_XMLUnit with the unit named in the file and
' fills m_DiveComputer from the file header. Failures are reported through events carrying numeric
' codes, and DownloadComplete is raised at the end in every case.
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports Alrevo.Logbook

Namespace Alrevo.Download
    Public Class Suunto
        Inherits DownloadBase

#Region "Class fields"

        ''' <summary>
        ''' Gates the first step of StartDownload, running the executable; when False, Result stays
        ''' 0 and the later steps still run on whatever XML file already exists.
        ''' </summary>
        Private m_StepDownload As Boolean
        ''' <summary>
        ''' Gates parsing of m_XMLFile into m_DiveList.
        ''' </summary>
        Private m_StepReadXMLFile As Boolean
        ''' <summary>
        ''' Gates deletion of the XML file after a successful run.
        ''' </summary>
        Private m_StepDeleteXMLFile As Boolean
        ''' <summary>
        ''' The same path is handed to the executable through -file and later read by ReadXMLFile,
        ''' so both steps always agree on the file.
        ''' </summary>
        Private m_XMLFile As String
        Private m_ExeFile As String
        ''' <summary>
        ''' Written verbatim into the log after the executable has run; nothing in this class sets
        ''' it apart from the property.
        ''' </summary>
        Private m_ExeInfo As String
        ''' <summary>
        ''' Has two roles: before the download it picks the -ui or -um switch, and ReadXMLFile then
        ''' overwrites it with the unit declared in the XML, which decides whether every imported
        ''' value is converted from imperial.
        ''' </summary>
        Private m_XMLUnit As SuuntoProperties.UnitTypes
        ''' <summary>
        ''' Auto leaves out the -device switch; any other value is passed as its integer.
        ''' </summary>
        Private m_SuuntoType As DeviceType
        Private m_FormatXMLFile As Boolean
        Private m_Gradient As Boolean
        ''' <summary>
        ''' When True, a dive whose parsing throws is still added, with the comment "Import Error";
        ''' when False it is dropped.
        ''' </summary>
        Private m_ImportErrorDives As Boolean
        ''' <summary>
        ''' Reset at the start of the dive import and incremented once per dive that threw, whether
        ''' or not that dive was kept.
        ''' </summary>
        Private m_ImportErrorCounter As Integer
        Private m_RunAsAdministrator As Boolean
        ''' <summary>
        ''' Filled from the header elements of the XML by ReadXMLFile.
        ''' </summary>
        Private m_DiveComputer As New SuuntoProperties
#End Region

#Region "Events"

        Public Event DownloadComplete()
        Public Event DownloadError(ByVal ErrNr As Integer)
        Public Event SuuntoXMLError(ByVal ErrNr As Integer)

#End Region

#Region "Class properties"

        ''' <summary>
        ''' The DefaultValue attributes on these properties match the values set in the constructor,
        ''' so designers treat the constructor state as default.
        ''' </summary>
        <DefaultValue(True)>
        Public Property StepDownload As Boolean
            Get
                Return m_StepDownload
            End Get
            Set(value As Boolean)
                m_StepDownload = value
            End Set
        End Property

        <DefaultValue(True)>
        Public Property StepReadXMLFile As Boolean
            Get
                Return m_StepReadXMLFile
            End Get
            Set(value As Boolean)
                m_StepReadXMLFile = value
            End Set
        End Property

        <DefaultValue(False)>
        Public Property StepDeleteXMLFile As Boolean
            Get
                Return m_StepDeleteXMLFile
            End Get
            Set(value As Boolean)
                m_StepDeleteXMLFile = value
            End Set
        End Property

        Public Property XMLFile As String
            Get
                Return m_XMLFile
            End Get
            Set(value As String)
                m_XMLFile = value
            End Set
        End Property

        <DefaultValue(True)>
        Public Property FormatXMLFile As Boolean
            Get
                Return m_FormatXMLFile
            End Get
            Set(value As Boolean)
                m_FormatXMLFile = value
            End Set
        End Property

        Public Property ExeFile As String
            Get
                Return m_ExeFile
            End Get
            Set(value As String)
                m_ExeFile = value
            End Set
        End Property

        Public Property ExeInfo As String
            Get
                Return m_ExeInfo
            End Get
            Set(value As String)
                m_ExeInfo = value
            End Set
        End Property

        <DefaultValue(False)>
        Public Property RunAsAdministrator As Boolean
            Get
                Return m_RunAsAdministrator
            End Get
            Set(value As Boolean)
                m_RunAsAdministrator = value
            End Set
        End Property

        <DefaultValue(GetType(SuuntoProperties.UnitTypes), "Metric")>
        Public Property XMLUnit As SuuntoProperties.UnitTypes
            Get
                Return m_XMLUnit
            End Get
            Set(ByVal value As SuuntoProperties.UnitTypes)
                m_XMLUnit = value
            End Set
        End Property

        <DefaultValue(GetType(DeviceType), "Auto")>
        Public Property SuuntoType As DeviceType
            Get
                Return m_SuuntoType
            End Get
            Set(ByVal value As DeviceType)
                m_SuuntoType = value
            End Set
        End Property

        <DefaultValue(True)>
        Public Property Gradient As Boolean
            Get
                Return m_Gradient
            End Get
            Set(value As Boolean)
                m_Gradient = value
            End Set
        End Property

        <DefaultValue(True)>
        Public Property ImportErrorDives As Boolean
            Get
                Return m_ImportErrorDives
            End Get
            Set(value As Boolean)
                m_ImportErrorDives = value
            End Set
        End Property

        ''' <summary>
        ''' Only meaningful after ReadXMLFile has run; it counts the failed dives of the last read.
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property ImportErrorCounter As Integer
            Get
                Return m_ImportErrorCounter
            End Get
        End Property

        <Browsable(False)>
        Public Property DiveComputer As SuuntoProperties
            Get
                Return m_DiveComputer
            End Get
            Set(value As SuuntoProperties)
                m_DiveComputer = value
            End Set
        End Property

        ''' <summary>
        ''' Model is set by ReadXMLFile from the device element, so the name reflects the last file
        ''' read.
        ''' </summary>
        <Browsable(False)> Public Overrides ReadOnly Property DiveComputerName As String
            Get
                Return "Suunto " & m_DiveComputer.Model
            End Get
        End Property

#End Region

#Region "Class methods"

        ''' <summary>
        ''' File names are appended straight onto Common.AppDataPath and Common.AppPath, so those
        ''' paths must already end with a separator.
        ''' </summary>
        Public Sub New()
            m_PortName = ""
            m_StepDownload = True
            m_StepReadXMLFile = True
            m_StepDeleteXMLFile = False
            m_XMLFile = Common.AppDataPath & "SuuntoXML.xml"
            m_ExeFile = Common.AppPath & "SuuntoXML.exe"
            m_Logfile = Common.AppDataPath & "SuuntoXML.txt"
            m_XMLUnit = SuuntoProperties.UnitTypes.Metric
            m_SuuntoType = DeviceType.Auto
            m_FormatXMLFile = True
            m_Gradient = True
            m_ImportErrorDives = True
            m_ImportErrorCounter = 0
            m_RunAsAdministrator = False
        End Sub

        ''' <summary>
        ''' Runs the enabled steps in order and reports each problem through an event instead of
        ''' stopping. Error codes: 1 means the executable is missing, 2 means the XML file is
        ''' missing, 5 means the XML could not be parsed. A missing executable raises code 1 but
        ''' leaves Result at 0, so reading and deleting still go ahead.
        ''' </summary>
        Public Sub StartDownload()
            Dim Result As Integer = 0

            'Download via SuuntoXML.exe starten
            If m_StepDownload Then
                If File.Exists(m_ExeFile) Then
                    Result = Download()
                    If Result <> 0 Then
                        ' The event carries the executable's exit code, or -2 when the process
                        ' could not be started at all.
                        RaiseEvent SuuntoXMLError(Result)
                    End If
                Else
                    'Error: SuuntoXML.exe fehlt
                    RaiseEvent DownloadError(1)
                End If
            End If

            'XML-Datei einlesen
            If m_StepReadXMLFile And Result = 0 Then
                If File.Exists(m_XMLFile) Then
                    ' ReadXMLFile returns False only when parsing stops outside the per-dive
                    ' handling; dives that failed on their own still return True.
                    If Not ReadXMLFile() Then
                        'Error: XML-Datei konnte nicht gelesen werden
                        RaiseEvent DownloadError(5)
                    End If
                Else
                    'Error: XML-Datei fehlt
                    RaiseEvent DownloadError(2)
                End If
            End If

            'XML-Datei löschen
            If m_StepDeleteXMLFile And Result = 0 Then
                If File.Exists(m_XMLFile) Then
                    ' Deletion runs after the read, so the file is gone only once its dives are
                    ' already in m_DiveList.
                    File.Delete(m_XMLFile)
                Else
                    'Error: XML-Datei fehlt
                    RaiseEvent DownloadError(2)
                End If
            End If

            ' Raised even after errors, so listeners must check for earlier error events rather
            ' than treat this one as success.
            RaiseEvent DownloadComplete()
        End Sub

        ''' <summary>
        ''' Builds the command line from ten fragments, each beginning with a space, runs the
        ''' executable and blocks until it exits. It then appends diagnostic lines to the log and
        ''' returns the exit code, where 0 means success to StartDownload.
        ''' </summary>
        Private Function Download() As Integer
            ' Ten slots, 0 to 9, one per switch; an empty slot adds nothing to the command line.
            Dim x(9) As String
            Dim i As Integer
            Dim CommandLine As String
            Dim PortNumber As String
            ' The -1 is always overwritten, by the exit code or by -2 from the Catch.
            Dim Result As Integer = -1
            Dim Theprocess As Process
            ' Captured before the process starts, so the logged start and end times bracket the
            ' whole run.
            Dim startTime As DateTime = Now()

            'Parameters zusammensetzen
            'XML-Datei
            x(0) = " -file=""" & m_XMLFile & """"

            'PortName "COM10" --> "\\.\COM10"
            If Val(Regex.Matches(m_PortName, "(?:[A-Za-z]*)(\d*)")(0).Groups(1).Value) >= 10 Then
                ' The pattern takes optional letters followed by digits, and group 1 holds the
                ' digits. For "COM10", Val("10") is 10, so the name becomes "\\.\COM10", the
                ' Windows device-namespace form needed for ports above 9. For "COM3" the value 3
                ' leaves the name as it is. A name without digits gives Val("") = 0 and is also
                ' left as it is.
                PortNumber = "\\.\" & m_PortName
            Else
                PortNumber = m_PortName
            End If
            ' The port is quoted like the file path, so the prefixed form passes as one argument.
            x(1) = " -port=""" & PortNumber & """"

            ' Only Imperial yields -ui; Metric and Unknown both request metric output.
            If m_XMLUnit = SuuntoProperties.UnitTypes.Imperial Then
                x(2) = " -ui"
            Else
                x(2) = " -um"
            End If

            'Nur die Version 2 des XML-Formats verwenden (2012-12-06)
            x(3) = " -version=2"

            'XML-Datei formatieren
            If m_FormatXMLFile Then
                x(4) = " -fmt"
            Else
                x(4) = " -nfmt"
            End If

            'Suunto-Type
            If m_SuuntoType = DeviceType.Auto Then
                x(5) = ""
            Else
                ' Passes the enum's number, for example D9 becomes " -device=2".
                x(5) = " -device=" & CInt(m_SuuntoType).ToString()
            End If

            ' Both switches are sent with an empty value.
            x(6) = " -top="
            x(7) = " -left="

            'Gradient Facktor abschalten
            If Not m_Gradient Then
                x(8) = " -gradient=0"
            Else
                x(8) = " -gradient=1"
            End If

            'Logfile vom SuuntoXML.exe
            x(9) = " -cdblog=""" & Tools.File.PathOnly(m_Logfile) & "\" & Tools.File.FileOnly(m_Logfile, True) & """"

            'Commandline zusammensetzen
            CommandLine = ""
            ' With default settings and port COM3, this gives " -file="…" -port="COM3" -um
            ' -version=2 -fmt -top= -left= -gradient=1 -cdblog="…"". The Auto device contributes
            ' an empty string.
            For i = 0 To UBound(x)
                CommandLine = CommandLine & x(i)
            Next

            'Suunto XML Download starten
            Theprocess = New Process()
            Theprocess.StartInfo.FileName = m_ExeFile
            Theprocess.StartInfo.Arguments = CommandLine
            ' The runas verb is only honoured through the shell, so UseShellExecute has to be
            ' switched on together with it.
            If m_RunAsAdministrator Then
                Theprocess.StartInfo.UseShellExecute = True
                Theprocess.StartInfo.Verb = "runas"
            End If
            Theprocess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            Try
                Theprocess.Start()
                ' Blocks the calling thread until the executable exits, so the XML file is
                ' complete before StartDownload goes on to read it.
                Theprocess.WaitForExit()
                Result = Theprocess.ExitCode
            Catch ex As Exception
                ' Any exception from starting or waiting, for example a refused elevation prompt,
                ' is reduced to -2.
                Result = -2
            End Try
            Theprocess.Close()

            ' Written after the process has finished, into the same file the executable was told
            ' to log to through -cdblog, so these lines follow its output.
            WriteLogfile(vbNewLine & "--- Diving Log Output ---" & vbNewLine)
            WriteLogfile("Diving Log version: " & My.Application.Info.Version.ToString())
            WriteLogfile(m_ExeInfo)
            WriteLogfile("Windows version: " & Tools.SystemTools.GetWindowsVersion())

            WriteLogfile("Download start: " & startTime.ToString())
            WriteLogfile("Download end: " & Now().ToString())
            WriteLogfile("CommandLine: " & CommandLine)
            WriteLogfile("Exitcode received: " & Result.ToString())
            WriteLogfile("Run as administrator: " & m_RunAsAdministrator.ToString())

            Return Result
        End Function

        ''' <summary>
        ''' Walks the XML in a fixed order: header, generator, device, settings, history, then each
        ''' dive of each repetition group. xmlPos records the stage reached, for the log. A missing
        ''' required header element or attribute throws and makes the method return False. Each dive
        ''' has its own Try, so a bad dive is only counted in m_ImportErrorCounter. The result lands
        ''' in m_DiveList, which is cleared first.
        ''' </summary>
        Private Function ReadXMLFile() As Boolean
            Dim xmlPos As String = ""
            Dim DiveNumber As Integer
            Dim Deco As Boolean
            Dim TimeSpanSlowStart As Boolean
            Dim TimeSpanDecoStart As Boolean
            Dim SamplesInSlow As Boolean
            Dim SamplesInDeco As Boolean
            Dim NewDive As Dive
            Dim TempProfile As ProfileBuilder
            Dim TimeStampString As String
            Dim SuuntoUnit As String
            Dim TimeSpanDiveTime As TimeSpan
            Dim Depth As Single
            Dim Temp As Single
            Dim Press As Single
            Dim DiveTemp As Boolean
            Dim xmlDoc As XmlDocument
            Dim xmlNode, xmlSubNode, xmlDiveNode As XmlNode
            Dim xmlDiveNodes As XmlNodeList
            Dim xmlNamespaceManager As XmlNamespaceManager
            Dim bolOK As Boolean

            Try
                ' Starts at -1 so the first increment gives index 0, and the dive Number becomes
                ' 1.
                DiveNumber = -1
                NewDive = New Dive()
                TempProfile = New ProfileBuilder()
                TimeSpanDiveTime = Nothing
                xmlDoc = New XmlDocument()
                ' With no resolver, Load does not fetch external DTDs or entities referenced by
                ' the file.
                xmlDoc.XmlResolver = Nothing
                xmlNamespaceManager = New XmlNamespaceManager(xmlDoc.NameTable)
                ' Registers the "suunto" prefix that the later XPath queries for
                ' suunto:personalinfo and suunto:temperature rely on.
                xmlNamespaceManager.AddNamespace("suunto", "http://www.DiveComputerDataMarkupLanguage.info/1.0/dcdml-suunto")

                xmlPos = "Start"
                WriteLogfile("Start reading XML file")
                xmlDoc.Load(m_XMLFile)
                WriteLogfile("XML file loaded")

                'dcdml
                xmlPos = "Header"
                xmlNode = xmlDoc.SelectSingleNode("/dcdml")
                ' The units attribute is required here; if it is missing, the access throws and
                ' the whole read fails at position "Header".
                SuuntoUnit = xmlNode.Attributes.Item("units").InnerText
                If SuuntoUnit = "metric" Then
                    ' Replaces the unit requested for the download, so all conversions below
                    ' follow what the file actually declares.
                    m_XMLUnit = SuuntoProperties.UnitTypes.Metric
                ElseIf SuuntoUnit = "imperial" Then
                    m_XMLUnit = SuuntoProperties.UnitTypes.Imperial
                Else
                    m_XMLUnit = SuuntoProperties.UnitTypes.Unknown
                End If

                m_DiveComputer.Timestamp = xmlNode.Attributes.Item("tstamp").InnerText

                'dcdml/generator
                xmlPos = "Generator"
                xmlNode = xmlDoc.SelectSingleNode("/dcdml/generator")
                m_DiveComputer.GeneratorName = xmlNode.Attributes.Item("name").InnerText
                m_DiveComputer.GeneratorVersion = xmlNode.Attributes.Item("version").InnerText
                m_DiveComputer.GeneratorVendor = xmlNode.Attributes.Item("vendor").InnerText

                'dcdml/device
                xmlPos = "Device"
                xmlNode = xmlDoc.SelectSingleNode("/dcdml/device")
                m_DiveComputer.Vendor = xmlNode.Attributes.Item("vendor").InnerText
                m_DiveComputer.Model = xmlNode.Attributes.Item("model").InnerText
                m_DiveComputer.Serial = xmlNode.Attributes.Item("serial").InnerText
                m_DiveComputer.Version = xmlNode.Attributes.Item("version").InnerText

                ' dcdml/settings
                xmlPos = "Settings"
                xmlNode = xmlDoc.SelectSingleNode("/dcdml/settings")
                ' The settings units are optional: a missing element or attribute falls through to
                ' Unknown without aborting.
                Try
                    SuuntoUnit = xmlNode.Attributes.Item("units").InnerText
                    If SuuntoUnit = "metric" Then
                        m_DiveComputer.Units = SuuntoProperties.UnitTypes.Metric
                    ElseIf SuuntoUnit = "imperial" Then
                        m_DiveComputer.Units = SuuntoProperties.UnitTypes.Imperial
                    Else
                        m_DiveComputer.Units = SuuntoProperties.UnitTypes.Unknown
                    End If
                Catch ex As Exception
                    m_DiveComputer.Units = SuuntoProperties.UnitTypes.Unknown
                End Try

                'dcdml/settings/suunto:personalinfo - not found in Vyper Novo 2.7
                Try
                    ' Missing personal info gives an empty string instead of an error.
                    xmlSubNode = xmlNode.SelectSingleNode("suunto:personalinfo", xmlNamespaceManager)
                    m_DiveComputer.PersonalInfo = xmlSubNode.Attributes.Item("value").InnerText
                Catch ex As Exception
                    m_DiveComputer.PersonalInfo = ""
                End Try

                ' dcdml/history
                xmlPos = "History"
                xmlNode = xmlDoc.SelectSingleNode("/dcdml/history")
                ' Parsed with the current culture's number rules.
                m_DiveComputer.Dives = Single.Parse(xmlNode.Attributes.Item("dives").InnerText)
                If m_XMLUnit = SuuntoProperties.UnitTypes.Imperial Then
                    ' The header maximum depth is taken without the division by 100 that is
                    ' applied to per-dive depths further down.
                    m_DiveComputer.MaxDepth = Calculations.Units.ToMeter(Converter.Format.ToComma(xmlNode.Attributes.Item("maxdepth").InnerText))
                Else
                    m_DiveComputer.MaxDepth = Converter.Format.ToComma(xmlNode.Attributes.Item("maxdepth").InnerText)
                End If
                m_DiveComputer.DiveTime = xmlNode.Attributes.Item("divetime").InnerText

                ' Import Dives
                xmlPos = "Dives"
                ' Counted again from zero on every read, so the property reflects only this file.
                m_ImportErrorCounter = 0
                WriteLogfile("Start reading dives")
                xmlDiveNodes = xmlDoc.SelectNodes("/dcdml/profiledata/repetitiongroup")
                ' Each read replaces the previous dive list rather than adding to it.
                m_DiveList.Clear()
                For Each xmlDiveNode In xmlDiveNodes
                    ' dcdml/profiledata/repetitiongroup/dive
                    '   dcdml/profiledata/repetitiongroup/dive/settings
                    '   dcdml/profiledata/repetitiongroup/dive/statistics
                    '     dcdml/profiledata/repetitiongroup/dive/statistics/suunto:temperature
                    '   dcdml/profiledata/repetitiongroup/dive/gasdefinitions/mix
                    '   dcdml/profiledata/repetitiongroup/dive/samples
                    '     dcdml/profiledata/repetitiongroup/dive/samples/datum
                    '     dcdml/profiledata/repetitiongroup/dive/samples/event

                    ' Import dive
                    xmlDiveNodes = xmlDiveNode.SelectNodes("dive")
                    ' xmlDiveNodes is reused for the dives of this group; the outer For Each
                    ' already holds its own collection, so the reassignment does not disturb it.
                    For Each xmlNode In xmlDiveNodes

                        Try
                            ' Numbering runs on across repetition groups, so the third dive
                            ' overall gets Number 3 whichever group it is in.
                            DiveNumber = DiveNumber + 1
                            NewDive = New Dive()
                            xmlPos = "Dive " & DiveNumber.ToString()
                            Deco = False
                            DiveTemp = False

                            'dcdml\profiledata\repetitiongroup\dive
                            NewDive.Number = DiveNumber + 1

                            ' Datum
                            xmlPos = xmlPos & " - Date"
                            ' The tstamp attribute is required per dive; without it the dive goes
                            ' to the Catch and counts as an import error.
                            TimeStampString = xmlNode.Attributes.Item("tstamp").InnerText
                            ' When the string carries an offset, DateTime.Parse converts it to
                            ' local time.
                            Dim startTime As DateTime = DateTime.Parse(TimeStampString) ' Datetime with timezone
                            NewDive.Divedate = startTime
                            NewDive.Entrytime = Converter.Format.ToEntrytime(startTime)

                            ' SurfInt
                            xmlPos = xmlPos & " - SurfInt"
                            ' A zero interval, as on a first dive, is stored as an empty string.
                            If xmlNode.Attributes.Item("surfaceinterval").InnerText = "00:00:00" Then
                                NewDive.Surfint = ""
                            Else
                                NewDive.Surfint = xmlNode.Attributes.Item("surfaceinterval").InnerText
                            End If

                            ' Rep?
                            xmlPos = xmlPos & " - Rep"
                            ' The id counts up within a repetition group, so any dive whose id is
                            ' not "1" is marked as repetitive.
                            If xmlNode.Attributes.Item("id").InnerText <> "1" Then            ' Attribute: id -> aufsteigend
                                NewDive.Rep = True
                            Else
                                NewDive.Rep = False
                            End If

                            ' Alt
                            xmlPos = xmlPos & " - Alt"
                            Try
                                xmlSubNode = xmlNode.SelectSingleNode("settings")
                                ' The label unit follows the program setting Common.UnitFeet, not
                                ' the XML unit. Factor "1" becomes "300m - 1500m" or "1000ft -
                                ' 5000ft", and any other code, or a missing settings node, gives
                                ' "".
                                If Not Common.UnitFeet Then
                                    Select Case xmlSubNode.Attributes.Item("altitudefactor").InnerText
                                        Case "0"
                                            NewDive.Altitude = "0m - 300m"
                                        Case "1"
                                            NewDive.Altitude = "300m - 1500m"
                                        Case "2"
                                            NewDive.Altitude = "1500m - 3000m"
                                        Case Else
                                            NewDive.Altitude = ""
                                    End Select
                                Else
                                    Select Case xmlSubNode.Attributes.Item("altitudefactor").InnerText
                                        Case "0"
                                            NewDive.Altitude = "0ft - 1000ft"
                                        Case "1"
                                            NewDive.Altitude = "1000ft - 5000ft"
                                        Case "2"
                                            NewDive.Altitude = "5000ft - 10000ft"
                                        Case Else
                                            NewDive.Altitude = ""
                                    End Select
                                End If
                            Catch ex As Exception
                                NewDive.Altitude = ""
                            End Try

                            ' Temp
                            xmlPos = xmlPos & " - Temp"
                            Try
                                ' The start value goes to air temperature and the atdepth value to
                                ' water temperature. DiveTemp becomes True only if both were read,
                                ' and a False value lets the profile fill them in later.
                                xmlSubNode = xmlNode.SelectSingleNode("statistics/suunto:temperature", xmlNamespaceManager)
                                If m_XMLUnit = SuuntoProperties.UnitTypes.Imperial Then
                                    NewDive.Airtemp = Calculations.Units.ToCelsius(Converter.Format.ToComma(xmlSubNode.Attributes.Item("start").InnerText))
                                    NewDive.Watertemp = Calculations.Units.ToCelsius(Converter.Format.ToComma(xmlSubNode.Attributes.Item("atdepth").InnerText))
                                Else
                                    NewDive.Airtemp = Converter.Format.ToComma(xmlSubNode.Attributes.Item("start").InnerText)
                                    NewDive.Watertemp = Converter.Format.ToComma(xmlSubNode.Attributes.Item("atdepth").InnerText)
                                End If
                                DiveTemp = True
                            Catch ex As Exception
                                DiveTemp = False
                            End Try

                            '   statistics maxdepth
                            Try
                                ' Reset per dive so that a missing maxdepth leaves 0, which later
                                ' triggers the fallback to the profile maximum.
                                Depth = 0
                                xmlSubNode = xmlNode.SelectSingleNode("statistics")
                                If m_XMLUnit = SuuntoProperties.UnitTypes.Imperial Then
                                    If Not IsNothing(xmlSubNode.Attributes.Item("maxdepth")) Then
                                        Depth = Calculations.Units.ToMeter(Converter.Format.ToComma(xmlSubNode.Attributes.Item("maxdepth").InnerText))
                                    End If
                                Else
                                    If Not IsNothing(xmlSubNode.Attributes.Item("maxdepth")) Then
                                        ' Metric depths are divided by 100, for example "2540"
                                        ' gives 25.4; the imperial branch converts with ToMeter
                                        ' and no such division.
                                        Depth = Converter.Format.ToComma(xmlSubNode.Attributes.Item("maxdepth").InnerText) / 100
                                    End If
                                End If
                                NewDive.Depth = Depth
                            Catch ex As Exception
                                NewDive.Depth = 0
                            End Try

                            '   statistics divetime
                            If Not IsNothing(xmlSubNode) AndAlso Not IsNothing(xmlSubNode.Attributes.Item("divetime")) Then
                                Try
                                    TimeSpanDiveTime = TimeSpan.Parse(xmlSubNode.Attributes.Item("divetime").InnerText)
                                    NewDive.Divetime = TimeSpanDiveTime.TotalMinutes
                                Catch ex As Exception
                                    NewDive.Divetime = 0
                                End Try
                            End If

                            ' Gas
                            xmlPos = xmlPos & " - Gas"
                            Try
                                ' Only the first mix in gasdefinitions is read; the empty Catch
                                ' leaves both pressures at their Dive defaults when it is missing.
                                xmlSubNode = xmlNode.SelectSingleNode("gasdefinitions").FirstChild
                                If m_XMLUnit = SuuntoProperties.UnitTypes.Imperial Then
                                    NewDive.PresS = Calculations.Units.ToBar(Converter.Format.ToComma(xmlSubNode.Attributes.Item("startpressure").InnerText))
                                    NewDive.PresE = Calculations.Units.ToBar(Converter.Format.ToComma(xmlSubNode.Attributes.Item("endpressure").InnerText))
                                Else
                                    NewDive.PresS = Converter.Format.ToComma(xmlSubNode.Attributes.Item("startpressure").InnerText)
                                    NewDive.PresE = Converter.Format.ToComma(xmlSubNode.Attributes.Item("endpressure").InnerText)
                                End If
                            Catch ex As Exception
                            End Try
                            Try
                                ' A separate Try, so a missing o2 attribute does not throw away
                                ' pressures that were already read.
                                NewDive.O2 = Converter.Format.ToNumericDbl(xmlSubNode.Attributes.Item("o2").InnerText)
                            Catch ex As Exception
                            End Try

                            ' Profile
                            'Tauchprofil erstellen
                            TempProfile.Clear()
                            xmlPos = xmlPos & " - Interval"
                            ' Unlike the blocks above, a missing samples node or interval
                            ' attribute is not caught here and sends the whole dive to the
                            ' import-error handling.
                            xmlSubNode = xmlNode.SelectSingleNode("samples")
                            TempProfile.Interval = xmlSubNode.Attributes.Item("interval").InnerText
                            NewDive.ProfileInt = TempProfile.Interval
                            xmlPos = xmlPos & " - Profile"
                            ' Depth, Temp and Press carry over between samples, so a datum that
                            ' omits an attribute repeats the last value seen. Temp -1 means no
                            ' temperature has appeared yet.
                            Depth = 0
                            Temp = -1
                            Press = 0
                            SamplesInSlow = False
                            SamplesInDeco = False
                            TimeSpanSlowStart = False
                            TimeSpanDecoStart = False

                            ' Children are visited in document order, so an event sets the slow
                            ' and deco flags for the datum elements that follow it.
                            For Each xmlSubNode In xmlSubNode.ChildNodes
                                ' datum depth temp pressure heartrate
                                ' event type time value heartrate
                                Select Case xmlSubNode.Name
                                    Case "datum"
                                        ' Datum Sample
                                        If m_XMLUnit = SuuntoProperties.UnitTypes.Imperial Then
                                            If Not IsNothing(xmlSubNode.Attributes.Item("depth")) Then
                                                Depth = Calculations.Units.ToMeter(Converter.Format.ToComma(xmlSubNode.Attributes.Item("depth").InnerText))
                                            End If
                                            If Not IsNothing(xmlSubNode.Attributes.Item("temp")) Then
                                                Temp = Calculations.Units.ToCelsius(Converter.Format.ToComma(xmlSubNode.Attributes.Item("temp").InnerText))
                                            End If
                                            If Not IsNothing(xmlSubNode.Attributes.Item("pressure")) Then
                                                Press = Calculations.Units.ToBar(Converter.Format.ToComma(xmlSubNode.Attributes.Item("pressure").InnerText))
                                            End If
                                        Else
                                            If Not IsNothing(xmlSubNode.Attributes.Item("depth")) Then
                                                ' Metric sample depths are stored in hundredths, as
                                                ' with the statistics maxdepth: "1530" gives 15.3 m.
                                                Depth = Converter.Format.ToComma(xmlSubNode.Attributes.Item("depth").InnerText) / 100
                                            End If
                                            If Not IsNothing(xmlSubNode.Attributes.Item("temp")) Then
                                                Temp = Converter.Format.ToComma(xmlSubNode.Attributes.Item("temp").InnerText)
                                            End If
                                            If Not IsNothing(xmlSubNode.Attributes.Item("pressure")) Then
                                                Press = Converter.Format.ToComma(xmlSubNode.Attributes.Item("pressure").InnerText)
                                            End If
                                        End If

                                        ' Each depth sample carries the current deco and slow
                                        ' flags.
                                        TempProfile.Append1(Depth, SamplesInDeco, False, SamplesInSlow, False, False)
                                        ' Until the first temperature appears, no second-channel
                                        ' sample is appended, which leaves TempProfile(2) empty
                                        ' for dives without temperatures.
                                        If Temp > -1 Then
                                            TempProfile.Append2(Temp, Press, 0, 0)
                                        End If

                                        ' Beende Slow
                                        If TimeSpanSlowStart Then
                                            ' A slow event without a time attribute marks only the
                                            ' next datum. For example: event slow, datum A, datum
                                            ' B marks A only. With a time attribute the flag stays
                                            ' on until suunto:end_slow.
                                            SamplesInSlow = False
                                        End If

                                        If TimeSpanDecoStart Then
                                            ' Same single-sample rule as for slow, applied to deco
                                            ' events that lack a time.
                                            SamplesInDeco = False
                                        End If

                                    Case "event"
                                        If Not IsNothing(xmlSubNode.Attributes.Item("id")) Then
                                            Select Case xmlSubNode.Attributes.Item("id").InnerText
                                                Case "slow"
                                                    '   Fängt an
                                                    If IsNothing(xmlSubNode.Attributes.Item("time")) Then
                                                        ' The time attribute alone decides whether this
                                                        ' event covers just the next sample or a span.
                                                        TimeSpanSlowStart = True
                                                    Else
                                                        TimeSpanSlowStart = False
                                                    End If
                                                    SamplesInSlow = True
                                                Case "suunto:end_slow"
                                                    '   Endet
                                                    SamplesInSlow = False
                                                Case "deco"
                                                    '   Fängt an
                                                    If IsNothing(xmlSubNode.Attributes.Item("time")) Then
                                                        TimeSpanDecoStart = True
                                                    Else
                                                        TimeSpanDecoStart = False
                                                    End If

                                                    SamplesInDeco = True
                                                    ' One deco event anywhere in the samples marks the
                                                    ' whole dive as a deco dive; end events do not clear
                                                    ' it.
                                                    Deco = True
                                                Case "suunto:end_deco"
                                                    '   Endet
                                                    SamplesInDeco = False
                                                ' These event ids are recognised but deliberately
                                                ' produce no change in the profile.
                                                Case "suunto:safety"
                                                Case "suunto:end_safety"
                                                Case "suunto:unknownevent"
                                                Case "suunto:gastime"
                                                Case "suunto:safetyceiling"
                                                Case "suunto:end_safetyceiling"
                                                Case "surface"
                                            End Select
                                        End If
                                End Select
                            Next

                            xmlPos = xmlPos & " - Profile Calc"
                            ' Must run before MaxDepth, MinTemp, MaxTemp and DiveTime are read
                            ' below, since those results come from the calculated values.
                            TempProfile.CalcValues()
                            If NewDive.Depth = 0 Then
                                ' Falls back to the profile maximum, rounded to 0.1, only when the
                                ' statistics gave no depth or a depth of 0.
                                NewDive.Depth = Math.Round(TempProfile.MaxDepth(True), 1)
                            End If
                            ' The temperatures come from the profile only when the statistics
                            ' block failed and the temperature channel holds data: the minimum
                            ' becomes water temperature, the maximum air temperature.
                            If Not DiveTemp AndAlso TempProfile(2) <> "" Then
                                NewDive.Watertemp = Math.Round(TempProfile.MinTemp(True), 1)
                                NewDive.Airtemp = Math.Round(TempProfile.MaxTemp(True), 1)
                            End If
                            NewDive.Profile = TempProfile(1)
                            NewDive.Profile2 = TempProfile(2)
                            ' A dive time still at 0 is replaced by the rounded profile duration.
                            If NewDive.Divetime = 0 Then
                                NewDive.Divetime = Math.Round(TempProfile.DiveTime)
                            End If

                            NewDive.Deco = Deco

                            ' add fertigen Tauchgang zu divelist
                            m_DiveList.Add(NewDive)

                        Catch ex As Exception
                            ' increase the ImportErrorCounter
                            m_ImportErrorCounter = m_ImportErrorCounter + 1

                            ' When errors are not imported, the number is taken back so the next
                            ' dive reuses it and the list stays gapless. Otherwise the partly
                            ' filled dive is kept under its number with the "Import Error"
                            ' comment.
                            If Not m_ImportErrorDives Then
                                DiveNumber -= 1
                            Else
                                NewDive.Comments = "Import Error"
                                m_DiveList.Add(NewDive)
                            End If
                        End Try

                    Next
                Next

                ' Reached even when some dives failed; the count in brackets is the only trace of
                ' them here.
                WriteLogfile("XML file reading complete (" & m_ImportErrorCounter.ToString() & " errors)")
                bolOK = True
            Catch ex As Exception
                ' xmlPos shows the stage where parsing stopped, for example "History" for a
                ' missing history element.
                WriteLogfile("Error reading XML file - Position: " & xmlPos)
                WriteLogfile(ex.Message)
                bolOK = False
            End Try

            Return bolOK
        End Function

        ''' <summary>
        ''' Appends one line, but only if the log file already exists; it never creates the file.
        ''' The file is opened and closed on every call, so each line is on disk as soon as the call
        ''' returns.
        ''' </summary>
        Private Sub WriteLogfile(ByVal LogMessage As String)
            Dim writer As StreamWriter
            Dim SqlLogMessage As String

            If Not File.Exists(m_Logfile) Then
                Exit Sub
            End If

            ' True opens the file for appending, so earlier output, including the executable's, is
            ' preserved.
            writer = New StreamWriter(m_Logfile, True)
            SqlLogMessage = ""
            writer.WriteLine(LogMessage & SqlLogMessage)
            writer.Close()
        End Sub

        ''' <summary>
        ''' The numeric values are passed unchanged to the -device switch; Auto = 0 is never sent,
        ''' because Auto omits the switch.
        ''' </summary>
        Public Enum DeviceType As Integer
            Auto = 0
            Old = 1
            D9 = 2
            Vyper2 = 3
        End Enum

#End Region

    End Class

End Namespace
