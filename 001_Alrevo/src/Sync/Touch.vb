' Bridges the desktop program and its installed Windows store companion app, exchanging logbook
' data through SQLite files in the app's package LocalState folder. Export and Import each set a
' file path on their SQLite helper and then start one shared BackgroundWorker, so only one
' transfer runs at a time. The helpers' progress callbacks are turned into ReportProgress calls,
' and the worker's events are re-raised as this class's ProgressChanged, ConnectionError and
' TransferComplete. Other members locate the package folders, launch or kill the app, and open
' store pages, with native and COM declarations at the end.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Alrevo.Sync
	Public Class Touch

		Public Event ProgressChanged(Progress As Integer, Message As String)
		Public Event TransferComplete()
		Public Event ConnectionError(ErrMessage As String)

		''' <summary>
		''' One worker carries both directions, and the string passed to RunWorkerAsync chooses the
		''' job in DoWork.
		''' </summary>
		Private WithEvents BWorker As New System.ComponentModel.BackgroundWorker
		Private WithEvents clsSQLiteExp As New Export.SQLite
		Private WithEvents clsSQLiteImp As New Import.SQLite

		Private Const AppID As String = "51279Alrevo.AlreVo"
		Private Const DevID As String = "zs73b7fdv07y2"
		Private Const StoreID As String = "9WZDNCRDQ6PP"
		Private Const StoreURL As String = "https://www.microsoft.com/store/apps/9WZDNCRDQ6PP"
		Private Const StoreProtocol As String = "ms-windows-store://pdp/?productid=9WZDNCRDQ6PP"

		Public Sub New()
			' Progress reporting must be enabled here, or the ReportProgress calls in the helper
			' handlers would throw.
			BWorker.WorkerReportsProgress = True
			BWorker.WorkerSupportsCancellation = True
		End Sub

		Public Sub Export()
			If IsAppInstalled() Then
				' GetDataPath ends in a backslash, so the name appends directly: a logbook named
				' Dives gives LocalState\Dives.sql. If the app is not installed nothing happens.
				Dim SQLFile As String = GetDataPath() + IO.Path.GetFileNameWithoutExtension(Common.LogFile) + ".sql"
				Export(SQLFile)
			End If
		End Sub

		Public Sub Export(SQLFile As String)
			' Options are set on the helper before the worker starts, because DoWork only calls
			' Export with no arguments.
			clsSQLiteExp.ExportFile = SQLFile
			clsSQLiteExp.RTF2Plaintext = True
			' A call made while a transfer is still running starts nothing and raises no event.
			If BWorker.IsBusy = False Then BWorker.RunWorkerAsync("Export")
		End Sub

		Public Sub Import()
			If IsAppInstalled() Then
				Dim SQLFile As String = GetDataPath() + IO.Path.GetFileNameWithoutExtension(Common.LogFile) + ".sql"
				Import(SQLFile)
			End If
		End Sub

		Public Sub Import(SQLFile As String)
			' A missing source file ends the call quietly, so no events follow.
			If Not IO.File.Exists(SQLFile) Then Exit Sub
			clsSQLiteImp.ImportFile = SQLFile
			If BWorker.IsBusy = False Then BWorker.RunWorkerAsync("Import")
		End Sub

		Public Sub LaunchAppWithLogbook()
			Dim SQLFile As String = GetDataPath() + IO.Path.GetFileNameWithoutExtension(Common.LogFile) + ".sql"
			LaunchAppWithLogbook(SQLFile)
		End Sub

		''' <summary>
		''' Opens the SQL file through its registered file association, and any launch failure is
		''' ignored.
		''' </summary>
		Public Sub LaunchAppWithLogbook(SQLFile As String)
			If Not IsAppInstalled() Then Exit Sub
			If Not IO.File.Exists(SQLFile) Then Exit Sub
			Try
				Process.Start(SQLFile)
			Catch ex As Exception
			End Try
		End Sub

		Public Sub LaunchApp()
			If Not IsAppInstalled() Then Exit Sub
			' Starts the app through the shell's COM activation manager rather than an executable
			' path.
			Dim appActiveManager As ApplicationActivationManager = New ApplicationActivationManager
			Dim pid As UInteger
			' The AppUserModelID is the package family name plus "!App"; the process id returned
			' in pid is not used.
			appActiveManager.ActivateApplication(GetPackageFamilyName() + "!App", Nothing, ActivateOptions.None, pid)
		End Sub

		Public Sub CloseApp()
			' Only a process that GetAppProcess matched by its file version data is killed, and
			' then the call waits up to 5000 ms for it to end.
			Dim p As Process = GetAppProcess()
			If p IsNot Nothing Then
				p.Kill()
				p.WaitForExit(5000)
			End If
		End Sub

		Public Sub OpenDataFolder()
			Tools.File.OpenFolder(GetDataPath())
		End Sub

		Public Sub LaunchStoreApp()
			Try
				' If the store protocol cannot be launched, the store web page opens instead.
				Process.Start(StoreProtocol)
			Catch ex As Exception
				LaunchStoreWebsite()
			End Try
		End Sub

		Public Sub LaunchStoreReview()
			Try
				Process.Start("ms-windows-store:Review?PFN=" + GetPackageFamilyName())
			Catch ex As Exception
				LaunchStoreWebsite()
			End Try
		End Sub

		Public Sub LaunchStoreWebsite()
			Tools.Web.OpenWebsite(StoreURL)
		End Sub

		''' <summary>
		'''   Register dcdl protocoll in registry.
		'''   This allows launching of the dive computer download.
		''' </summary>
		Public Shared Sub RegisterDownloadProtocol()
			Try
				Dim TouchDL As String = Common.AppPath + "TouchDownloader.exe"
				' Registration only happens when the downloader sits in the application folder,
				' and any registry failure, such as missing rights on HKEY_CLASSES_ROOT, is
				' swallowed.
				If IO.File.Exists(TouchDL) = False Then Exit Sub
				' Quotes keep a path with spaces intact in the icon and command values, and %1
				' passes the invoked URL to the downloader.
				TouchDL = Chr(34) + TouchDL + Chr(34)
				Microsoft.Win32.Registry.SetValue("HKEY_CLASSES_ROOT\dcdl", "", "URL:Dive Computer Download Protocol")
				Microsoft.Win32.Registry.SetValue("HKEY_CLASSES_ROOT\dcdl", "URL Protocol", "")
				Microsoft.Win32.Registry.SetValue("HKEY_CLASSES_ROOT\dcdl\DefaultIcon", "", TouchDL + ",0")
				Microsoft.Win32.Registry.SetValue("HKEY_CLASSES_ROOT\dcdl\shell\open\command", "", TouchDL + " %1")
			Catch ex As Exception
			End Try
		End Sub

		Public Function IsAppInstalled() As Boolean
			' Installed means Windows 8 or later and an existing LocalState folder for the
			' package.
			If Tools.SystemTools.RunsOnWin8() = False Then Return False
			If GetDataPath().Length > 0 Then Return True
			Return False
		End Function

		Public Function IsAppRunning() As Boolean
			If GetAppProcess() Is Nothing Then Return False
			Return True
		End Function

		Public Function LocalFileExists() As Boolean
			Return IO.File.Exists(GetDataPath() & IO.Path.GetFileNameWithoutExtension(Common.LogFile) & ".sql")
		End Function

		Public Function GetAppPath() As String
			If Tools.SystemTools.RunsOnWin8() = False Then Return ""

			' Removing " (x86)" maps a 32-bit process's Program Files path, such as C:\Program
			' Files (x86), to the 64-bit C:\Program Files where WindowsApps lives.
			Dim Path As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles).Replace(" (x86)", "")
			Path += "\WindowsApps\"
			Try
				' The first directory whose name ends with the developer id is taken, and access
				' errors on the protected folder yield "".
				Dim Dirs() As String = IO.Directory.GetDirectories(Path, "*" + DevID)
				If Dirs.Length > 0 Then
					Return Dirs(0)
				Else
					Return ""
				End If
			Catch ex As Exception
				Return ""
			End Try
		End Function

		Public Function GetDataPath() As String
			If Tools.SystemTools.RunsOnWin8() = False Then Return ""

			Dim Path As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\Packages\"
			' Builds LocalApplicationData\Packages\<family name>\LocalState\ with a trailing
			' separator, and returns "" when that folder does not exist.
			Path += GetPackageFamilyName() & "\LocalState\"
			If IO.Directory.Exists(Path) Then Return Path
			Return ""
		End Function

		Public Function GetLogbookFiles() As String()
			Dim Path As String = GetDataPath()
			' When GetDataPath gives "", Directory.Exists is false and an empty array comes back
			' instead of an exception.
			If IO.Directory.Exists(Path) = False Then Return New String() {}
			Return IO.Directory.GetFiles(Path, "*.sql")
		End Function

		Public Function GetLogbookNames(WithExtension As Boolean) As String()
			Dim Files() As String = GetLogbookFiles()
			Dim Names As New List(Of String)

			For Each SQLFile As String In Files
				If WithExtension = False Then
					Names.Add(IO.Path.GetFileNameWithoutExtension(SQLFile))
				Else
					Names.Add(IO.Path.GetFileName(SQLFile))
				End If
			Next

			Return Names.ToArray
		End Function

		Public Function GetPackageName() As String
			Return AppID
		End Function

		Public Function GetPackageFamilyName() As String
			' The family name is the package name and the developer id joined by an underscore,
			' and both the data path and app activation use it.
			Return AppID & "_" & DevID
		End Function

#Region "Background tasks"

		Private Sub BWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork
			' The argument is either "Export" or "Import" as passed by the public methods, and any
			' other value does nothing.
			Dim Task As String = e.Argument.ToString
			Select Case Task
				Case "Export"
					clsSQLiteExp.Export()
				Case "Import"
					clsSQLiteImp.Import()
			End Select
		End Sub

		Private Sub BWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BWorker.ProgressChanged
			' The UserState is the message text given to ReportProgress, "Converting" for both
			' directions.
			RaiseEvent ProgressChanged(e.ProgressPercentage, CStr(e.UserState))
		End Sub

		Private Sub BWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
			' Raised after every run; a failed one reports its error first.
			If e.Error IsNot Nothing Then RaiseEvent ConnectionError(e.Error.Message)
			RaiseEvent TransferComplete()
		End Sub

		Private Sub clsSQLiteExp_ExportProgress(CurCount As Integer, Count As Integer) Handles clsSQLiteExp.ExportProgress
			' The integer counts are divided as floating point before CInt rounds, so 1 of 3 gives
			' 33.33 and reports 33 percent.
			BWorker.ReportProgress(CInt(CurCount / Count * 100), "Converting")
		End Sub

		Private Sub clsSQLiteImp_ImportProgress(CurCount As Integer, Count As Integer) Handles clsSQLiteImp.ImportProgress
			BWorker.ReportProgress(CInt(CurCount / Count * 100), "Converting")
		End Sub

#End Region

		Private Function GetAppProcess() As Process
			If IsAppInstalled() = False Then Return Nothing
			For Each p As Process In Process.GetProcessesByName("Obtavan")
				' Only processes with that name and an empty main window title are checked, and
				' each one is confirmed through the version data of its executable.
				If p.MainWindowTitle = "" Then
					Dim ExePath As String = GetExecutablePath(p)
					' When the image path cannot be read, the process is skipped rather than
					' matched.
					If ExePath = "" Then Continue For
					Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(ExePath)
					If fvi.CompanyName = "Alrevo" AndAlso
						fvi.ProductName = "Diving Log Touch" AndAlso
						fvi.LegalCopyright.Contains("Pat Example") Then
						Return p
					End If
				End If
			Next
			Return Nothing
		End Function

		Private Function GetExecutablePath(p As Process) As String
			Dim RetVal As String = ""

			' Before Vista MainModule is read directly; otherwise the path is fetched natively
			' with limited query rights, which can open processes that MainModule access may not.
			If Tools.SystemTools.RunsOnVista = False Then
				RetVal = p.MainModule.FileName
			Else
				Dim FileNameBuilder As StringBuilder = New StringBuilder(1024)
				Dim hprocess As IntPtr = OpenProcess(ProcessAccessFlags.QueryLimitedInformation, False, p.Id)
				If hprocess <> IntPtr.Zero Then
					Try
						' The size goes in as the buffer capacity and comes back as the number of
						' characters written.
						Dim capacity As Integer = FileNameBuilder.Capacity
						If QueryFullProcessImageName(hprocess, 0, FileNameBuilder, capacity) Then
							RetVal = FileNameBuilder.ToString
						End If
					Finally
						' The handle is closed even when the query throws.
						CloseHandle(hprocess)
					End Try
				End If
			End If

			Return RetVal
		End Function

#Region "Crap"

		''' <summary>
		''' Only QueryLimitedInformation is used, by GetExecutablePath.
		''' </summary>
		Private Enum ProcessAccessFlags As UInteger
			All = &H1F0FFF
			Terminate = &H1
			CreateThread = &H2
			VMOperation = &H8
			VMRead = &H10
			VMWrite = &H20
			DupHandle = &H40
			SetInformation = &H200
			QueryInformation = &H400
			QueryLimitedInformation = &H1000
			Synchronize = &H100000
		End Enum

		<DllImport("kernel32.dll")>
		Private Shared Function QueryFullProcessImageName(hprocess As IntPtr, dwFlags As Integer, lpExeName As StringBuilder, ByRef size As Integer) As Boolean
		End Function

		<DllImport("kernel32.dll")>
		Private Shared Function OpenProcess(dwDesiredAccess As ProcessAccessFlags, bInheritHandle As Boolean, dwProcessId As Integer) As IntPtr
		End Function

		<DllImport("kernel32.dll", SetLastError:=True)>
		Private Shared Function CloseHandle(hHandle As IntPtr) As Boolean
		End Function

#End Region

#Region "WindowsRT"

		''' <summary>
		''' A ComImport class with this CLSID has its empty-bodied methods supplied by the COM
		''' object that the runtime creates on New.
		''' </summary>
		<ComImport>
		<Guid("45BA127D-10A8-46EA-8AB7-56EA9078943C")>
		Private Class ApplicationActivationManager
			Implements IApplicationActivationManager

			' Activates the specified immersive application for the "Launch" contract, passing the provided arguments
			' in the process. 
			Public Function ActivateApplication(<[In]> appUserModelId As String, <[In]> arguments As String, <[In]> options As ActivateOptions, <Out> ByRef processId As UInteger) As IntPtr Implements IApplicationActivationManager.ActivateApplication
			End Function

			' Activates the specified immersive application to handle the contract and files provided. 
			Public Function ActivateForFile(<[In]> appUserModelId As String, <[In]> itemArray As IntPtr, <[In]> verb As String, <Out> ByRef processId As UInteger) As IntPtr Implements IApplicationActivationManager.ActivateForFile
			End Function

			' Activates the specified immersive application to handle the contract and files provided. 
			Public Function ActivateForProtocol(<[In]> appUserModelId As String, <[In]> itemArray As IntPtr, <Out> ByRef processId As UInteger) As IntPtr Implements IApplicationActivationManager.ActivateForProtocol
			End Function
		End Class

		''' <summary>
		''' An IUnknown-based interface, so the three methods must stay in this order to match the
		''' COM vtable slots.
		''' </summary>
		<ComImport, Guid("2e941141-7f97-4756-ba1d-9decde894a3d"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
		Private Interface IApplicationActivationManager

			' Activates the specified immersive application for the "Launch" contract, passing the provided arguments
			' in the process. 
			Function ActivateApplication(<[In]> appUserModelId As String, <[In]> arguments As String, <[In]> options As ActivateOptions, <Out> ByRef processId As UInteger) As IntPtr

			' Activates the specified immersive application to handle the contract and files provided. 
			Function ActivateForFile(<[In]> appUserModelId As String, <[In]> itemArray As IntPtr, <[In]> verb As String, <Out> ByRef processId As UInteger) As IntPtr

			' Activates the specified immersive application to handle the contract and files provided. 
			Function ActivateForProtocol(<[In]> appUserModelId As String, <[In]> itemArray As IntPtr, <Out> ByRef processId As UInteger) As IntPtr

		End Interface

		''' <summary>
		''' Flag values can be combined, and LaunchApp passes None.
		''' </summary>
		Private Enum ActivateOptions
			None = &H0 ' No flags set
			DesignMode = &H1 ' The application is being activated for design mode, and thus will not be able to 
			' to create an immersive window. Window creation must be done by design tools which
			' load the necessary components by communicating with a designer-specified service on 
			' the site chain established on the activation manager.  The splash screen normally
			' shown when an application is activated will also not appear.  Most activations will
			' not use this flag.
			NoErrorUI = &H2 ' Do not show an error dialog if the app fails to activate.                                
			NoSplashScreen = &H4 ' Do not show the splash screen when activating the app.
		End Enum

#End Region

	End Class
End Namespace
