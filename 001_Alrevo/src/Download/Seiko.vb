Imports System.ComponentModel
Imports System.IO
Imports Alrevo

Namespace Alrevo.Download

    Public Class Seiko
        Inherits Alrevo.Download.DownloadBase

        ''' <summary>
        ''' Raised once for each non-null output line from the child process, and Progress is 0
        ''' unless the line holds a percentage. This event and the ones raised after launch fire on
        ''' the thread that delivers process output, not on the caller's thread, so UI handlers must
        ''' marshal back.
        ''' </summary>
        Public Event DownloadProgress(ByVal Progress As Integer, ByVal strStatus As String)
        ''' <summary>
        ''' Raised at the end of Download2 even if an error event came before it. It is not raised
        ''' when the exe is missing or when the process exits with a nonzero code.
        ''' </summary>
        Public Event DownloadComplete()
        ''' <summary>
        ''' 1 means the downloader exe is missing or could not be started, 2 means the output file is missing, and 5 means
        ''' reading the output file returned False.
        ''' </summary>
        Public Event DownloadError(ByVal ErrNr As Integer)
        ''' <summary>
        ''' Carries the downloader process's nonzero exit code, and no read step or DownloadComplete
        ''' follows it.
        ''' </summary>
        Public Event SeikoError(ByVal ErrNr As Integer)

        Public Enum InputType
            Seiko
            Bogo
        End Enum

        Public Enum OutputFormat
            Screen
            PCLogBookcsv
            UDCFxml
        End Enum

#Region "User settings"

        ''' <summary>
        ''' DefaultValue only tells designers and property grids what the default is. The
        ''' constructor is what actually sets each value, so change the two together.
        ''' </summary>
        <DefaultValue(GetType(InputType), "Seiko")> _
        Public Property Input() As InputType
            Get
                Return m_Input
            End Get
            Set(ByVal value As InputType)
                m_Input = value
            End Set
        End Property

        <DefaultValue(GetType(OutputFormat), "UDCFxml")> _
        Public Property Output() As OutputFormat
            Get
                Return m_Output
            End Get
            Set(ByVal value As OutputFormat)
                m_Output = value
            End Set
        End Property

        ''' <summary>
        ''' With 0, no -maxdives argument is passed, and any positive value is passed as it is.
        ''' </summary>
        <DefaultValue(0)> _
        Public Property MaxDives() As Integer
            Get
                Return m_MaxDives
            End Get
            Set(ByVal value As Integer)
                m_MaxDives = value
            End Set
        End Property

        <DefaultValue(False)> _
        Public Property Quite() As Boolean
            Get
                Return m_Quite
            End Get
            Set(ByVal value As Boolean)
                m_Quite = value
            End Set
        End Property

        <DefaultValue(True)> _
        Public Property Nobar() As Boolean
            Get
                Return m_Nobar
            End Get
            Set(ByVal value As Boolean)
                m_Nobar = value
            End Set
        End Property

        ''' <summary>
        ''' Has an effect only for Bogo input, where it adds -debugdelay.
        ''' </summary>
        <DefaultValue(True)> _
        Public Property BogusDelay() As Boolean
            Get
                Return m_BogusDelay
            End Get
            Set(ByVal value As Boolean)
                m_BogusDelay = value
            End Set
        End Property

        ''' <summary>
        ''' When False, no process is started and StartDownload reads whatever output file already
        ''' exists.
        ''' </summary>
        <DefaultValue(True)> _
        Public Property StepDownload() As Boolean
            Get
                Return m_StepDownload
            End Get
            Set(ByVal value As Boolean)
                m_StepDownload = value
            End Set
        End Property

        <DefaultValue(True)> _
        Public Property StepReadOutputFile() As Boolean
            Get
                Return m_StepReadOutputFile
            End Get
            Set(ByVal value As Boolean)
                m_StepReadOutputFile = value
            End Set
        End Property

        ''' <summary>
        ''' When True, Download2 deletes the output file after the read step, and a missing file
        ''' then raises DownloadError(2).
        ''' </summary>
        <DefaultValue(False)> _
        Public Property StepDeleteOutputFile() As Boolean
            Get
                Return m_StepDeleteOutputFile
            End Get
            Set(ByVal value As Boolean)
                m_StepDeleteOutputFile = value
            End Set
        End Property

        ''' <summary>
        ''' StartDownload rewrites the extension to match Output, so the value read back after a run
        ''' can differ from the one that was set.
        ''' </summary>
        Public Property OutputFile() As String
            Get
                Return m_OutputFile
            End Get
            Set(ByVal value As String)
                m_OutputFile = value
            End Set
        End Property

        Public Property ExeFile() As String
            Get
                Return m_ExeFile
            End Get
            Set(ByVal value As String)
                m_ExeFile = value
            End Set
        End Property

        ''' <summary>
        ''' Passed as -debug only when writing to the log file is enabled.
        ''' </summary>
        <DefaultValue(2)> _
        Public Property LogLevel() As Integer
            Get
                Return m_LogLevel
            End Get
            Set(ByVal value As Integer)
                m_LogLevel = value
            End Set
        End Property

        <DefaultValue(False)> _
        Public Property NewerOnly() As Boolean
            Get
                Return m_NewerOnly
            End Get
            Set(ByVal value As Boolean)
                m_NewerOnly = value
            End Set
        End Property

        ''' <summary>
        ''' Sent after -neweronly in dd-MM-yyyy HH:mm form, and only when NewerOnly is True.
        ''' </summary>
        <Browsable(False)> _
        Public Property NewerOnlyDate() As Date
            Get
                Return m_NewerOnlyDate
            End Get
            Set(ByVal value As Date)
                m_NewerOnlyDate = value
            End Set
        End Property

        <Browsable(False)> _
        Public Property DiveComputer() As SeikoProperties
            Get
                Return m_DiveComputer
            End Get
            Set(ByVal value As SeikoProperties)
                m_DiveComputer = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the vendor from the last imported file. Before any read it is whatever
        ''' SeikoProperties holds, and nothing in this class sets that value before a read.
        ''' </summary>
        <Browsable(False)> _
        Public Overrides ReadOnly Property DiveComputerName() As String
            Get
                Return m_DiveComputer.Vendor
            End Get
        End Property

#End Region

#Region "General vars"

        Private WithEvents DLProcess As Process
        Private MaxDiveCount As Integer

        Private m_Input As InputType
        Private m_Output As OutputFormat
        Private m_MaxDives As Integer
        Private m_Quite As Boolean
        Private m_Nobar As Boolean
        Private m_BogusDelay As Boolean
        Private m_StepDownload As Boolean
        Private m_StepReadOutputFile As Boolean
        Private m_StepDeleteOutputFile As Boolean
        Private m_OutputFile As String
        Private m_ExeFile As String
        Private m_LogLevel As Integer
        Private m_NewerOnly As Boolean
        Private m_NewerOnlyDate As DateTime
        Private m_DiveComputer As SeikoProperties

#End Region

        Public Sub New()
            m_DiveComputer = New SeikoProperties
            m_Input = InputType.Seiko
            m_Output = OutputFormat.UDCFxml
            m_PortName = "usb"
            m_MaxDives = 0
            m_Quite = False
            m_Nobar = True
            m_BogusDelay = True
            m_StepDownload = True
            m_StepReadOutputFile = True
            m_StepDeleteOutputFile = False
            ' The base paths are joined straight to the file names, with no separator added.
            m_OutputFile = Common.AppDataPath & "Seiko.xml"
            m_ExeFile = Common.AppPath & "udl.exe"
            m_Logfile = Common.AppDataPath & "Seiko.txt"
            m_LogLevel = 2
            ' Logging to file is off by default, so Download passes no debug arguments unless a
            ' caller turns it on.
            m_WriteToLogfile = False
            m_NewerOnly = False
        End Sub

        Public Sub StartDownload()
            ' Clears the downloader details from any earlier run, so old values don't remain when
            ' the new process prints none.
            m_DiveComputer.DownloaderCopyright = ""
            m_DiveComputer.DownloaderVersion = ""
            MaxDiveCount = 0

            ' For Screen the path is left unchanged. For the file formats the name is rebuilt from
            ' its folder, a backslash, the Tools.File.FileOnly(..., True) result and the extension
            ' that matches Output, so the process and ReadOutputFile use the same file.
            Select Case m_Output
                Case OutputFormat.UDCFxml
                    m_OutputFile = Tools.File.PathOnly(m_OutputFile) & "\" & Tools.File.FileOnly(m_OutputFile, True) & ".xml"
                Case OutputFormat.PCLogBookcsv
                    m_OutputFile = Tools.File.PathOnly(m_OutputFile) & "\" & Tools.File.FileOnly(m_OutputFile, True) & ".csv"
            End Select

            If m_StepDownload = True Then
                If File.Exists(m_ExeFile) Then
                    Download()    'Start the downloader...
                Else
                    ' A missing exe ends the run here, because neither the process nor Download2
                    ' runs and so no DownloadComplete follows.
                    RaiseEvent DownloadError(1)
                End If
            Else
                ' Skipping the process reuses an output file left by an earlier run.
                Download2()
            End If
        End Sub

        ''' <summary>
        ''' Builds the command line from the settings, starts the downloader hidden with standard
        ''' output redirected, and returns at once. The run continues in
        ''' DLProcess_OutputDataReceived and DLProcess_Exited.
        ''' </summary>
        Private Sub Download()
            '   -input seiko / bogo                  Input type
            '   -output udcfxml / pclogbookcsv       Output format
            '   -file c:\data\udcflog                Output file name
            '   [-maxDives xx]                       Max number of dives to download
            '   [-quite]                             Be quite
            '   [-debug xx]                          Debug level (1..4)
            '   [-debugfile name]                    Debug filename (default=udl_debug.txt)
            '   [-debugdelay]                        Debug throttle enabled
            '   [-neweronly 'dd-MM-yyyy HH:mm']      Force newer only dives in date/time format


            Dim ArgIn(10) As String
            ' Each slot holds one option with a leading space, and unused slots stay Nothing,
            ' which &= appends as nothing. For example, Seiko input, UDCFxml output, file
            ' C:\d\Seiko.xml and the default Nobar give: -input seiko -output udcfxml -file
            ' "C:\d\Seiko.xml" -nobar
            ArgIn(0) = " -input " & m_Input.ToString.ToLower
            ArgIn(1) = " -output " & m_Output.ToString.ToLower
            ' Quoted so that a path with spaces stays one argument.
            ArgIn(2) = " -file """ & m_OutputFile & """"
            If m_MaxDives > 0 Then ArgIn(3) = " -maxdives " & m_MaxDives.ToString
            If (m_Quite = True) Then ArgIn(4) = " -quite"
            If (m_Nobar = True) Then ArgIn(5) = " -nobar"
            If m_NewerOnly = True Then ArgIn(6) = " -neweronly " & m_NewerOnlyDate.ToString("dd-MM-yyyy HH:mm")

            ' The debug level and the debug file are sent together, and only when writing to the
            ' log file is enabled.
            If m_WriteToLogfile = True Then
                ArgIn(7) = " -debug " & m_LogLevel.ToString
                ArgIn(8) = " -debugfile """ & m_Logfile & """"
            End If

            ' The throttle flag applies only to Bogo input, and for Seiko input BogusDelay is
            ' ignored.
            If m_Input = InputType.Bogo And m_BogusDelay = True Then ArgIn(9) = " -debugdelay"

            Dim icnt As Integer
            Dim strArg As String = ""
            For icnt = 0 To UBound(ArgIn)
                strArg &= ArgIn(icnt)
            Next

            ' Create a new process, do all with that process 
            If DLProcess IsNot Nothing Then DLProcess.Dispose()
            ' Disposing the previous process first releases its handle. Because DLProcess is
            ' WithEvents, assigning the new object moves the Handles subscriptions over to it.
            DLProcess = New Process()

            ' Set all the startup parameters
            DLProcess.StartInfo.FileName = m_ExeFile
            DLProcess.StartInfo.Arguments = strArg

            ' Make sure the window is hidden and that we redirect the input/output.
            DLProcess.StartInfo.UseShellExecute = False
            ' Redirecting output requires UseShellExecute to be False. EnableRaisingEvents is
            ' needed for Exited to fire, and that event is what triggers Download2.
            DLProcess.StartInfo.RedirectStandardOutput = True
            DLProcess.StartInfo.CreateNoWindow = True
            DLProcess.EnableRaisingEvents = True

            Try
                ' Start the process
                DLProcess.Start()
                ' Starts reading output asynchronously, and each line then arrives in
                ' DLProcess_OutputDataReceived.
                DLProcess.BeginOutputReadLine()
            Catch ex As Exception
                ' A start failure is reported the same way as a missing exe, with code 1.
                RaiseEvent DownloadError(1)
            End Try
        End Sub

        ''' <summary>
        ''' Runs after a clean exit or directly from StartDownload. The steps run in order, read and
        ''' then delete, and DownloadComplete is raised whatever happened before it.
        ''' </summary>
        Private Sub Download2()
            If m_StepReadOutputFile = True Then
                If File.Exists(m_OutputFile) Then
                    If ReadOutputFile() = False Then RaiseEvent DownloadError(5)
                Else
                    ' When both the read and delete steps are on, a missing file raises
                    ' DownloadError(2) twice.
                    RaiseEvent DownloadError(2)
                End If
            End If
            If m_StepDeleteOutputFile = True Then
                If File.Exists(m_OutputFile) Then
                    File.Delete(m_OutputFile)
                Else
                    RaiseEvent DownloadError(2)
                End If
            End If
            RaiseEvent DownloadComplete()
        End Sub

        ''' <summary>
        ''' Imports the output file with the importer that matches Output, then copies the device
        ''' details and dive list into this object. For Screen nothing is read and the dive list
        ''' keeps its earlier value.
        ''' </summary>
        Private Function ReadOutputFile() As Boolean
            Select Case m_Output
                Case OutputFormat.UDCFxml
                    Dim ImportObj As New Import.UDCF
                    ImportObj.ImportFile = m_OutputFile
                    ImportObj.ImportAll = True
                    ImportObj.AddToTable = False
                    ImportObj.Import()
                    m_DiveComputer.Vendor = Converter.Format.FormatText(ImportObj.DeviceVendor)
                    m_DiveComputer.Model = Converter.Format.FormatText(ImportObj.DeviceModel)
                    m_DiveComputer.Version = ImportObj.DeviceVersion
                    m_DiveList = ImportObj.DiveList
                Case OutputFormat.PCLogBookcsv
                    Dim ImportObj As New Import.SeikoPCLogBook
                    ImportObj.ImportFile = m_OutputFile
                    ImportObj.ImportAll = True
                    ImportObj.AddToTable = False
                    ' The CSV importer is set to its Version4 layout. Model and version are
                    ' cleared because this branch takes only the vendor from the file.
                    ImportObj.FileVersion = Import.SeikoPCLogBook.eFileVersion.Version4
                    ImportObj.Import()
                    m_DiveComputer.Vendor = Converter.Format.FormatText(ImportObj.DeviceVendor)
                    m_DiveComputer.Model = ""
                    m_DiveComputer.Version = ""
                    m_DiveList = ImportObj.DiveList
            End Select
            Return True
        End Function

        Private Sub DLProcess_OutputDataReceived(ByVal sender As Object, ByVal e As System.Diagnostics.DataReceivedEventArgs) Handles DLProcess.OutputDataReceived
            ' Null Data marks the end of the stream and is ignored.
            If Not e.Data Is Nothing Then
                Dim Progress As Integer
                Dim strStatus As String
                strStatus = e.Data
                ' The version is the last four characters of a line that starts with UDL. The
                ' build date is everything after the first space of a Build: line, parsed with
                ' Date.Parse under the current culture.
                If strStatus.StartsWith("UDL") Then m_DiveComputer.DownloaderVersion = Strings.Right(strStatus, 4)
                If strStatus.StartsWith("(c)") Then m_DiveComputer.DownloaderCopyright = strStatus
                If strStatus.StartsWith("Build:") Then m_DiveComputer.DownloaderBuild = Date.Parse(strStatus.Substring(strStatus.IndexOf(" ") + 1))

                ' The number is expected between the first '(' and the '%'. For example, in
                ' "Downloading (45%)" the '(' is at 12 so the start is 13, the '%' is at 15, the
                ' length is 2, and Substring(13, 2) gives 45. Lines without '%' leave Progress at
                ' 0.
                If strStatus.Contains("%") = True Then
                    Progress = strStatus.IndexOf("(") + 1
                    Progress = strStatus.IndexOf("%") - Progress
                    Progress = CInt(strStatus.Substring(strStatus.IndexOf("(") + 1, Progress))
                End If

                RaiseEvent DownloadProgress(Progress, strStatus)
            End If
        End Sub

        Private Sub DLProcess_Exited(ByVal sender As Object, ByVal e As System.EventArgs) Handles DLProcess.Exited
            ' A nonzero exit code skips reading the output file.
            If DLProcess.ExitCode <> 0 Then
                RaiseEvent SeikoError(DLProcess.ExitCode)
            Else
                Download2()
            End If
        End Sub

    End Class

End Namespace
