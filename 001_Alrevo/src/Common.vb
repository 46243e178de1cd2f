Imports System.IO

Namespace Alrevo
    ''' <summary>
    ''' Program-wide state: the open logbook, the language texts, the unit flags, the folders and the
    ''' registration state.
    ''' </summary>
    Public Module Common

        Public Const ProgramTitle As String = "Alrevo"
        Public ReadOnly FileDialogFilter As String = ProgramTitle & " Logbook (*.mdb)|*.mdb"

        Public lngDLL As New Language
        Public LogDB As New DBConn
        Public LogFile As String = ""

        Public UnitFeet As Boolean
        Public UnitPsi As Boolean
        Public UnitCuft As Boolean
        Public UnitFahrenh As Boolean
        Public UnitLbs As Boolean
        Public DiveTimeSeconds As Boolean
        Public UseRelativePath As Boolean
        Public EquipmentNotification As Integer

        Public IsRegistered As Boolean
        Public IsUpdated As Boolean
        Public StartupCommand As String = ""
        Public NotificationCommand As String = ""
        Public NotificationID As Integer
        ' The tag of the toast that lists the equipment due for service (Logbook.Equipment).
        Public Const EquipmentNotificationTag As String = "EquipmentNotification"

        ' Program folder and per-user data folder, each with a trailing separator.
        Public ReadOnly AppPath As String = AppDomain.CurrentDomain.BaseDirectory
        Public ReadOnly AppDataPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ProgramTitle) & Path.DirectorySeparatorChar
        Public ReadOnly AppCachePath As String = AppDataPath & "Cache" & Path.DirectorySeparatorChar
        Public ReadOnly AppUpdatePath As String = AppDataPath & "Update" & Path.DirectorySeparatorChar

        ' The user's documents folder and its subfolders (SetFolders).
        Public AppDocumentsPath As String
        Public AppLayoutPath As String
        Public AppTemplatePath As String
        Public AppEquipmentSetPath As String
        Public AppFilterPath As String
        Public AppReportPath As String
        Public AppReportPath2 As String

        Public ReadOnly Property ProgramTitleVersion As String
            Get
                Return ProgramTitle & " " & Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString(3)
            End Get
        End Property

        ''' <summary>
        ''' Reads the stored settings: language, units, logbook options, folders, registration and
        ''' the logbook to open when none is set (a .mdb given on the command line, else the last one used).
        ''' </summary>
        Public Sub ReadSettings()
            Settings.CopySettings50()

            Dim Lang As String = Settings.GetString("Start", "Language", "")
            If Lang <> "" Then lngDLL.SetLanguage(Lang)

            UnitFeet = Settings.GetString("Start", "UnitFeet", "0") = "1"
            UnitPsi = Settings.GetString("Start", "UnitPsi", "0") = "1"
            UnitLbs = Settings.GetString("Start", "UnitLbs", "0") = "1"
            UnitFahrenh = Settings.GetString("Start", "UnitFahrenh", "0") = "1"
            UnitCuft = Settings.GetString("Start", "UnitCuft", "0") = "1"
            UseRelativePath = Settings.GetString("Logbook", "UseRelativePath", "0") = "1"
            DiveTimeSeconds = Settings.GetString("Logbook", "DiveTimeSeconds", "0") = "1"
            EquipmentNotification = Val(Settings.GetString("Start", "EquipWarn", "0"))

            Dim Documents As String = Settings.GetString("Start", "AppDocumentsPath", "")
            If Documents = "" Then Documents = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), ProgramTitle)
            SetFolders(Documents)
            CreateFolders()

            Tools.Reg.CheckRegistration()
            IsUpdated = Tools.Reg.GetRegCode.StartsWith("DL5.0")

            ' A toast that started the program wins over the autostart setting.
            StartupCommand = If(NotificationCommand <> "", NotificationCommand, Settings.GetString("Start", "Autostart", ""))

            ' The logbook is chosen only at the start; a later call keeps the one that is open.
            If LogFile <> "" Then Return
            Dim Args As String() = Environment.GetCommandLineArgs
            If Args.Length > 1 AndAlso Args(1).ToLower.EndsWith(".mdb") AndAlso File.Exists(Args(1)) Then
                LogFile = Args(1)
            Else
                LogFile = Settings.GetString("Start", "History01", "")
            End If
        End Sub

        ''' <summary>
        ''' Sets the documents folder and the folders below it.
        ''' </summary>
        Public Sub SetFolders(DocumentsPath As String)
            Dim Sep As Char = Path.DirectorySeparatorChar
            AppDocumentsPath = DocumentsPath.TrimEnd("\"c, "/"c) & Sep
            AppLayoutPath = AppDocumentsPath & "Layouts" & Sep
            AppTemplatePath = AppDocumentsPath & "Templates" & Sep
            AppEquipmentSetPath = AppDocumentsPath & "EquipmentSets" & Sep
            AppFilterPath = AppDocumentsPath & "Filter" & Sep
            Dim Reports As String = AppDocumentsPath & "Reports" & Sep
            If lngDLL.SelectedLanguage = Language.eLanguages.German Then
                AppReportPath = Reports & "German" & Sep
                AppReportPath2 = Reports & "English" & Sep
            Else
                AppReportPath = Reports & "English" & Sep
                AppReportPath2 = Reports & "German" & Sep
            End If
        End Sub

        Public Sub CreateFolders()
            For Each Folder As String In {AppDataPath, AppCachePath, AppUpdatePath, AppDocumentsPath, AppLayoutPath, AppTemplatePath, AppEquipmentSetPath, AppFilterPath, AppReportPath, AppReportPath2}
                Directory.CreateDirectory(Folder)
            Next
        End Sub

        ''' <summary>
        ''' Opens LogFile, an Access logbook, as LogDB and brings its tables up to date.
        ''' </summary>
        ''' <returns>True if the logbook is open</returns>
        Public Function OpenLogbook() As Boolean
            LogDB.CloseDB()
            If LogFile = "" OrElse Not File.Exists(LogFile) Then Return False
            LogDB.DBFile = LogFile
            If Not LogDB.OpenDB() Then Return False
            Tools.Database.UpdateDB()
            Return True
        End Function

        ''' <summary>
        ''' Tells the user that no logbook is open.
        ''' </summary>
        ''' <returns>True if the caller must stop</returns>
        Public Function CancelNoOpenLogbook() As Boolean
            If LogDB.IsOpen Then Return False
            MessageBox.Show(lngDLL.LoadText(2151), ProgramTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            Return True
        End Function

        ''' <summary>
        ''' Reminds an unregistered user that this copy is not registered.
        ''' </summary>
        ''' <returns>True if the user cancels, and the caller must stop</returns>
        Public Function CancelUnregistered() As Boolean
            If IsRegistered Then Return False
            Return MessageBox.Show(Tools.Reg.GetUnregisteredName & vbNewLine & Tools.Reg.GetUnregisteredCode, ProgramTitle, MessageBoxButton.OKCancel, MessageBoxImage.Information) = MessageBoxResult.Cancel
        End Function

        ''' <summary>
        ''' Frees the images still held in memory and deletes the downloaded files in the cache
        ''' folder; files still in use stay.
        ''' </summary>
        Public Sub ClearCache()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            If Not Directory.Exists(AppCachePath) Then Return
            For Each CacheFile As String In Directory.GetFiles(AppCachePath)
                Try
                    File.Delete(CacheFile)
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Sets the accent colour of the program's styles: the colour, its brush and two see-through
        ''' brushes of it (alpha 0x33 and 0x66, as the application resources have them) for fills and outlines.
        ''' </summary>
        Public Sub SetAccentColor(AccentColor As Color)
            With System.Windows.Application.Current.Resources
                .Item("AccentColor") = AccentColor
                .Item("AccentBrush") = New SolidColorBrush(AccentColor)
                .Item("AccentBrushTransparent2") = New SolidColorBrush(Color.FromArgb(&H33, AccentColor.R, AccentColor.G, AccentColor.B))
                .Item("AccentBrushTransparent4") = New SolidColorBrush(Color.FromArgb(&H66, AccentColor.R, AccentColor.G, AccentColor.B))
            End With
        End Sub
        ' The members that name windows and themes are properties over Object fields, so that
        ' Common's other members load where these types cannot.
        Private m_MainForm As Object

        Public Property MainForm As frmMain
            Get
                Return m_MainForm
            End Get
            Set(value As frmMain)
                m_MainForm = value
            End Set
        End Property

        Private m_DevExpressTheme As Object

        ''' <summary>
        ''' The DevExpress theme chosen in the settings (Mainwindow\Theme2), until the settings window
        ''' sets another.
        ''' </summary>
        Public Property DevExpressTheme As DevExpress.Xpf.Core.Theme
            Get
                If m_DevExpressTheme Is Nothing Then m_DevExpressTheme = DevExpress.Xpf.Core.Theme.FindTheme(Settings.GetString("Mainwindow", "Theme2", "Office2010Silver"))
                Return m_DevExpressTheme
            End Get
            Set(value As DevExpress.Xpf.Core.Theme)
                m_DevExpressTheme = value
            End Set
        End Property

    End Module
End Namespace
