' Finds dive log files on a mounted drive, on a portable (MTP) device, or through a file dialog,
' and imports them on a BackgroundWorker. Download picks a file pattern, a folder and an importer
' by manufacturer and tries the three sources in that order. It can mark only dives newer than the
' last logbook entry, then starts the worker. Importer progress flows through GetProgress and
' ReportProgress into StatusUpdate. When the worker finishes, the imported dives replace DiveList
' and are numbered from 1, and DownloadComplete is raised, as it also is when no files are found.
Imports System.Windows.Forms
Imports PortableDevices
Imports Alrevo.Logbook

Namespace Alrevo.Download
    Public Class MassStorage
        Implements IDownloader

        ''' <summary>
        ''' DownloadComplete ends both successful and failed runs; DownloadError may come before it
        ''' with the failure text.
        ''' </summary>
        Public Event DownloadComplete()
        Public Event StatusUpdate(ByVal Progress As Integer, ByVal Message As String)
        Public Event DownloadError(ByVal Message As String)

        ''' <summary>
        ''' WithEvents binds the Handles clauses below; with one worker per instance, a second
        ''' Download while it is busy makes RunWorkerAsync throw.
        ''' </summary>
        Private WithEvents BWorker As New System.ComponentModel.BackgroundWorker
        Private m_DiveComputerName As String
        Private m_DiveList As New List(Of Dive)
        ''' <summary>
        ''' Set by GetLastDive and used only when OnlyNewDives is on.
        ''' </summary>
        Private LastDiveDate As Date
        Private _OnlyNewDives As Boolean

        Public Property OnlyNewDives As Boolean
            Get
                Return _OnlyNewDives
            End Get
            Set(ByVal value As Boolean)
                _OnlyNewDives = value
            End Set
        End Property

        Public ReadOnly Property DiveComputerName As String Implements IDownloader.DiveComputerName
            Get
                Return m_DiveComputerName
            End Get
        End Property

        Public ReadOnly Property DiveList As List(Of Dive) Implements IDownloader.DiveList
            Get
                Return m_DiveList
            End Get
        End Property

        Public ReadOnly Property DivesDownloaded As Integer Implements IDownloader.DivesDownloaded
            Get
                Dim result As Integer

                If IsNothing(m_DiveList) Then
                    result = 0
                Else
                    result = m_DiveList.Count
                End If

                Return result
            End Get
        End Property

        Public ReadOnly Property SkipComputerInfo As Boolean Implements IDownloader.SkipComputerInfo
            Get
                ' Always True here, unlike DownloadBase, where subclasses set the value.
                Return True
            End Get
        End Property

        Public Sub Download(Computer As Downloader.Device)
            Dim ActDrive As String
            Dim Pattern As String, Device As String, Filepath As String
            Dim AllFiles() As String = Nothing
            Dim Import As Import.IImport = Nothing

            m_DiveComputerName = Computer.DeviceName
            ' Clearing up front means a failed or cancelled run leaves DiveList empty rather than
            ' holding the previous run's dives.
            m_DiveList.Clear()

            ' Device is the folder searched under each drive root and on MTP storage; Filepath is
            ' a second folder tried only on MTP. Any other manufacturer leaves Import as Nothing,
            ' so the run ends in DownloadError even if files are found.
            Select Case Computer.Manufacturer
                Case "Divesoft"
                    Pattern = "*.dlf"
                    Device = "OBTAVAN"
                    Filepath = ""
                    Import = New Import.Divesoft
                    CType(Import, Import.Divesoft).ImportStartPos = True
                    AddHandler CType(Import, Import.Divesoft).ImportProgress, AddressOf GetProgress
                Case "Garmin"
                    Pattern = "*.fit"
                    Device = "Garmin\Activity"
                    Filepath = "GARMIN\Activity"
                    Import = New Import.Garmin
                    CType(Import, Import.Garmin).ImportStartPos = True
                    AddHandler CType(Import, Import.Garmin).ImportProgress, AddressOf GetProgress
                Case Else
                    Pattern = "*.*"
                    Device = ""
                    Filepath = ""
            End Select

            ' Stops at the first drive whose folder holds matching files; a folder without matches
            ' leaves AllFiles empty rather than Nothing, which is why later checks test both.
            For Each ActDrive In IO.Directory.GetLogicalDrives()
                If IO.Directory.Exists(ActDrive & Device) Then
                    AllFiles = IO.Directory.GetFiles(ActDrive & Device, Pattern)
                    If AllFiles.Count > 0 Then Exit For
                End If
            Next

            ' Suche unter MtP
            If (AllFiles Is Nothing) OrElse (AllFiles.Count = 0) Then
                If Tools.SystemTools.RunsOnVista Then
                    Dim DeviceCollection = New PortableDeviceCollection
                    Dim Filelist As New List(Of String)
                    Dim AppData As String

                    ' Files are cached per manufacturer under AppDataPath; a file already cached
                    ' is not copied again but is still listed, so repeat runs reuse earlier
                    ' copies.
                    AppData = AppDataPath & Computer.Manufacturer & "\"

                    DeviceCollection.Refresh()
                    For Each Dev In DeviceCollection
                        Dev.Connect()
                        ' Finally disconnects the device even when a lookup or copy throws, while
                        ' the exception still leaves Download.
                        Try

                        For Each Obj In Dev.GetContents().Files
                            Dim BaseFolder As PortableDeviceFolder
                            BaseFolder = Dev.GetFolder(Obj.Name & "\" & Device)
                            ' Each top-level object is tried as a storage root, first with Device,
                            ' then with Filepath.
                            If BaseFolder Is Nothing Then BaseFolder = Dev.GetFolder(Obj.Name & "\" & Filepath)

                            ' Kopiere die Dateien lokal
                            If Not IO.Directory.Exists(AppData) Then IO.Directory.CreateDirectory(AppData)

                            If Not BaseFolder Is Nothing Then
                                For Each DiveBase In BaseFolder.Files
                                    ' Substring(1) drops the asterisk, so "*.fit" becomes ".fit";
                                    ' matching against the lowercased name ignores case.
                                    If DiveBase.Name.ToLower.EndsWith(Pattern.Substring(1)) Then
                                        If Not IO.File.Exists(AppData & DiveBase.Name) Then Dev.CopyFromDevice(CType(DiveBase, PortableDeviceFile), AppData & DiveBase.Name)
                                        Filelist.Add(AppData & DiveBase.Name)
                                    End If
                                Next
                            End If
                        Next

                        Finally
                            Dev.Disconnect()
                        End Try
                    Next

                    If Filelist.Count > 0 Then
                        AllFiles = Filelist.ToArray
                    End If
                End If
            End If

            ' explizite Angabe des Files
            If (AllFiles Is Nothing) OrElse (AllFiles.Count = 0) Then
                Dim Filedia As New OpenFileDialog
                ' A device name X and pattern "*.dlf" give the filter "X (*.dlf)|*.dlf"; Cancel
                ' leaves AllFiles empty.
                Filedia.Filter = String.Format("{0} ({1})|{1}", Computer.DeviceName, Pattern)
                Filedia.Multiselect = True

                If Filedia.ShowDialog = DialogResult.OK Then
                    AllFiles = Filedia.FileNames
                End If
            End If

            ' Import starten
            If Not (AllFiles Is Nothing) AndAlso (AllFiles.Count > 0) AndAlso (Not Import Is Nothing) Then
                ' Sorting by path hands the files to the importer in ascending name order.
                Array.Sort(AllFiles)
                ' Prüfen, wieviel neu sind
                Import.ImportFiles = AllFiles
                Import.AddToTable = False

                If OnlyNewDives Then
                    GetLastDive()
                    ' CreatePreview needs ImportFiles set first. Index i is selected when no
                    ' preview dates exist, or when DateDiff in minutes from the last logbook dive
                    ' is positive; an equal time gives 0 and is skipped.
                    Import.CreatePreview()
                    For i = 0 To Import.PreviewList.Count - 1
                        If (Import.PreviewDateList.Count = 0) OrElse (DateDiff(DateInterval.Minute, LastDiveDate, Import.PreviewDateList(i)) > 0) Then
                            Import.PreviewListSel.Add(i)
                        End If
                    Next
                Else
                    Import.ImportAll = True
                End If

                ' ReportProgress throws unless this is set before the worker starts; the importer
                ' travels as the argument and returns as Result.
                BWorker.WorkerReportsProgress = True
                BWorker.RunWorkerAsync(Import)
            Else
                RaiseEvent DownloadError("No files found or selected.")
                RaiseEvent DownloadComplete()
            End If
        End Sub

        Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
            Try
                CType(e.Argument, Import.IImport).Import()
                ' On an exception Result stays Nothing, so RunWorkerCompleted keeps the empty
                ' list.
                e.Result = e.Argument
            Catch ex As Exception
                RaiseEvent DownloadError(ex.Message)
            End Try
        End Sub

        Private Sub BWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
            RaiseEvent StatusUpdate(e.ProgressPercentage, e.UserState.ToString)
        End Sub

        Private Sub BWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
            If Not e.Result Is Nothing Then
                m_DiveList = CType(e.Result, Import.IImport).DiveList
                For i = 0 To m_DiveList.Count - 1
                    ' For example, three imported dives get Numbers 1, 2 and 3 in list order.
                    m_DiveList(i).Number = i + 1
                Next
            End If

            RaiseEvent DownloadComplete()
        End Sub

        Private Sub GetProgress(ByVal ImportNr As Integer, ByVal AsNr As Integer, ByVal CurCount As Integer, ByVal Count As Integer)
            ' For example, 3 of 12 files gives 25; the text becomes UserState for StatusUpdate.
            BWorker.ReportProgress(CInt((CurCount / Count) * 100), lngDLL.LoadText(20093))
        End Sub

        Private Sub GetLastDive()
            ' The descending sort puts the highest-numbered dive in the first row, with the latest
            ' entry time breaking ties.
            LogDB.LoadData("SELECT Divedate, Entrytime, Divetime FROM Logbook ORDER BY Number DESC, Entrytime DESC", "Logbook")

            If LogDB.DBTable.Rows.Count > 0 Then
                Try
                    LastDiveDate = Converter.Format.CombineDateTime(LogDB.DBTable.Rows(0)("Divedate"), LogDB.DBTable.Rows(0)("Entrytime"))
                Catch ex As Exception
                    ' If combining date and entry time throws, only the date column is used.
                    LastDiveDate = Converter.Format.ToDateOrNow(LogDB.DBTable.Rows(0)("Divedate"))
                End Try
            Else
                ' With an empty logbook, a fixed early date makes every previewed dive count as
                ' new.
                LastDiveDate = #1/1/2000#
            End If
        End Sub
    End Class
End Namespace
