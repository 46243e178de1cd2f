Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Text
Imports System.Web
Imports Alrevo.Import
Imports Microsoft.Win32
Imports ThoughtWorks.QRCode.Codec

Namespace Alrevo
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmImport
    Inherits System.Windows.Window

    Private clsDataTrak As DataTrak
    Private clsSmartTrak As SmartTrak
    Private clsSuunto1 As Suunto1
    Private clsSuunto2 As Suunto2
    Private clsSuunto4 As Suunto4
    Private clsOceanlog1 As Oceanlog1
    Private clsOceanlog2 As Oceanlog2
    Private clsDiveOrganizer As DiveOrganizer
    Private clsIrisDrak As IrisDrak
    Private clsDCDS2000 As DCDS2000
    Private clsDCDS21 As DCDS21
    Private clsBFT As BFT
    Private clsDAN As DAN
    Private clsAPD As APD
    Private clsUDCF As UDCF
    Private clsUDDF As UDDF
    Private clsSeikoPLB As SeikoPCLogBook
    Private clsHSExplorer As HSExplorer
    Private clsVPlanner As VPlanner
    Private clsSQLite As Import.SQLite
    Private clsDiveRite As DiveRite
    Private clsMacDive As MacDive
    Private clsReefLog As ReefLog
    Private clsSeikoDLB As SeikoObtaVanBook
    Private clsProDive As ProDive
    Private clsSensusManager As SensusManager
    Private clsCitizen As Citizen
    Private clsShearwater As Shearwater
    Private clsSharkPoint As SharkPoint
    Private clsPoseidon As Poseidon
    Private clsJObtaVan As JObtaVan
    Private clsSeaWolff As SeaWolff
    Private clsAndroid As Android
    Private clsDiveAssistant As DiveAssistant
    Private clsAtomic As Atomic
    Private clsAquaObtaVan As AquaObtaVan
    Private clsUemis As Uemis
    Private clsDiveSystem As DiveSystem
    Private clsLiquivision As Liquivision
    Private clsCressiLeonardo As CressiLeonardo
    Private clsSubsurface As Subsurface
    Private clsLogTrak As LogTrak
    Private clsDivePal As DivePal
    Private clsMovescount As Movescount
    Private clsWorkbench As Workbench
    Private clsSeabear As Seabear
    Private clsDivesoft As Divesoft
    Private clsDiversBook As DiversBook
    Private clsDiversDiary As DiversDiary
    Private clsCochran As Cochran
    Private clsAVManager As AVManager
    Private clsHollis As Hollis
    Private clsApecs As Apecs
    Private clsDiverLog As DiverLog
    Private clsGarmin As Garmin
    Private clsZObtaVan As ZObtaVan
    Private clsVMS As VMS
    Private clsDiviac As Diviac
    Private clsParalenz As Paralenz
    Private clsSeacSync As SeacSync
    Private clsCressiUCI As CressiUCI
    Private clsDiveMate As DiveMate

    Public Event DataHasChanged As DataHasChangedEventHandler

    Private WithEvents BWorker As New BackgroundWorker

    Private MeIsOpen As Boolean
    ''' <summary>
    ''' This is read in Loaded for the window icon and the setup, so ImportType must be set before
    ''' the window is shown.
    ''' </summary>
    Private m_ImportType As eImportType = eImportType.Diviac

    Public Property ImportType As eImportType
        Get
            Return Me.m_ImportType
        End Get
        Set(value As eImportType)
            Me.m_ImportType = value
        End Set
    End Property

    Private ImportStep As Integer

    Private SkipOptions As Boolean = False

    Private CurrentImport As IImport

    Private strProgress1 As String
    Private strProgress2 As String
    Private ProgressBuilder As New StringBuilder

    Private DBSet As DataSet
    Private DBAdapt As OleDbDataAdapter

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmImport_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        MeIsOpen = True

        ' Every load restarts the wizard at step 1.
        ImportStep = 1
        Translate()
        ' The start panel is selected only when it is collapsed.
        If panStart.Visibility = System.Windows.Visibility.Collapsed Then SelectPanel(panStart)

        ' The icon path comes from the enum member's name, so every eImportType member needs a
        ' matching image. For example, Diviac loads "/Images/Sidebar/Diviac.png".
        Me.Icon = Tools.SystemTools.GetImageFromResource("/Images/Sidebar/" & m_ImportType.ToString & ".png")

        ' One handler serves both Checked and Unchecked, so it runs on every state change of the
        ' option.
        AddHandler optAdd.Checked, AddressOf optAdd_Checked
        AddHandler optAdd.Unchecked, AddressOf optAdd_Checked

        AddHandler optUpdate.Checked, AddressOf optUpdate_Checked
        AddHandler optUpdate.Unchecked, AddressOf optUpdate_Checked

        ' These keys must match the ones written in frmImport_Closing. The key suffixes run 0 to 3
        ' while the combo boxes run 1 to 4. Renaming either side loses the saved choices.
        LocationSelector1.txtSep.Text = Settings.GetString("Import", "SDM2Sep", "")
        LocationSelector1.chkLoc1.IsChecked = Converter.Format.ToBoolean(Settings.GetString("Import", "SDM2chkLoc1", "0"))
        LocationSelector1.chkLoc2.IsChecked = Converter.Format.ToBoolean(Settings.GetString("Import", "SDM2chkLoc2", "0"))
        ' CInt throws if the stored value is not a whole number. The index defaults are 0, 0, 2
        ' and 2.
        LocationSelector1.cmbLocSel1.SelectedIndex = CInt(Settings.GetString("Import", "SDM2cmbLocSel0", "0"))
        LocationSelector1.cmbLocSel2.SelectedIndex = CInt(Settings.GetString("Import", "SDM2cmbLocSel1", "0"))
        LocationSelector1.cmbLocSel3.SelectedIndex = CInt(Settings.GetString("Import", "SDM2cmbLocSel2", "2"))
        LocationSelector1.cmbLocSel4.SelectedIndex = CInt(Settings.GetString("Import", "SDM2cmbLocSel3", "2"))

        ' These flags must be set before the worker starts. Otherwise BackgroundWorker throws
        ' InvalidOperationException on ReportProgress or CancelAsync.
        BWorker.WorkerReportsProgress = True
        BWorker.WorkerSupportsCancellation = True

        ' LoadData runs before SetupImport, and both run after the location settings are restored.
        LoadData()

        SetupImport()

    End Sub

    Private Sub frmImport_KeyUp(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        ' The Modifiers check is an exact comparison, so Ctrl+Shift+V or Ctrl+Alt+V does not
        ' paste. The shortcut works only for APD imports.
        If m_ImportType = eImportType.APD AndAlso
           System.Windows.Input.Keyboard.Modifiers = System.Windows.Input.ModifierKeys.Control AndAlso
           e.Key = System.Windows.Input.Key.V Then
            ' A Nothing sender and event args are passed, so btnAPDPaste_Click must not use
            ' either.
            btnAPDPaste_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub frmImport_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' MeIsOpen is set only in Loaded and cleared here. So settings are saved at most once, and
        ' never for a window whose Loaded did not run.
        If MeIsOpen Then
            MeIsOpen = False

            ' Values are written back in the same form that Loaded reads. Checkboxes are stored
            ' through ToBooleanInt so that ToBoolean can parse them on the next load.
            Settings.SaveString("Import", "SDM2Sep", LocationSelector1.txtSep.Text)
            Settings.SaveString("Import", "SDM2chkLoc1", CStr(Converter.Format.ToBooleanInt(LocationSelector1.chkLoc1.IsChecked)))
            Settings.SaveString("Import", "SDM2chkLoc2", CStr(Converter.Format.ToBooleanInt(LocationSelector1.chkLoc2.IsChecked)))
            Settings.SaveString("Import", "SDM2cmbLocSel0", CStr(LocationSelector1.cmbLocSel1.SelectedIndex))
            Settings.SaveString("Import", "SDM2cmbLocSel1", CStr(LocationSelector1.cmbLocSel2.SelectedIndex))
            Settings.SaveString("Import", "SDM2cmbLocSel2", CStr(LocationSelector1.cmbLocSel3.SelectedIndex))
            Settings.SaveString("Import", "SDM2cmbLocSel3", CStr(LocationSelector1.cmbLocSel4.SelectedIndex))
        End If
    End Sub

#Region "Designer code"

    Friend WithEvents lstAPDProfiles As System.Windows.Controls.ListView
    Friend WithEvents grdColumns As System.Windows.Controls.GridView
    Friend WithEvents colDive As System.Windows.Controls.GridViewColumn
    Friend WithEvents colProfile As System.Windows.Controls.GridViewColumn
    Friend WithEvents colFormat As System.Windows.Controls.GridViewColumn
    Friend WithEvents btnAPDPaste As System.Windows.Controls.Button
    Friend WithEvents btnAPDClear As System.Windows.Controls.Button
    Friend WithEvents grpOceanlog As System.Windows.Controls.GroupBox
    Friend WithEvents chkOceanlog1 As System.Windows.Controls.CheckBox
    Friend WithEvents chkOceanlog2 As System.Windows.Controls.CheckBox
    Friend WithEvents grpSuunto As System.Windows.Controls.GroupBox
    Friend WithEvents chkSuunto1 As System.Windows.Controls.CheckBox
    Friend WithEvents chkSuunto2 As System.Windows.Controls.CheckBox
    Friend WithEvents grpPlace As System.Windows.Controls.GroupBox
    Friend WithEvents chkPlace1 As System.Windows.Controls.CheckBox
    Friend WithEvents chkPlace2 As System.Windows.Controls.CheckBox
    Friend WithEvents grpDivenumber As System.Windows.Controls.GroupBox
    Friend WithEvents chkKeepDiveNumbers As System.Windows.Controls.CheckBox
    Friend WithEvents panMethod As System.Windows.Controls.Grid
    Friend WithEvents optAdd As System.Windows.Controls.RadioButton
    Friend WithEvents optUpdate As System.Windows.Controls.RadioButton
    Friend WithEvents lblUpdateStart As System.Windows.Controls.TextBlock
    Friend WithEvents cmbUpdate As System.Windows.Controls.ComboBox
    Friend WithEvents lblUpdateDesc As System.Windows.Controls.TextBlock
    Friend WithEvents panImport As System.Windows.Controls.Grid
    Friend WithEvents lblProtocol As System.Windows.Controls.TextBlock
    Friend WithEvents txtProtocol As System.Windows.Controls.TextBox
    Friend WithEvents lblProgress As System.Windows.Controls.TextBlock
    Friend WithEvents lblComplete As System.Windows.Controls.TextBlock
    Friend WithEvents lnkInfo As Alrevo.Controls.LinkLabel
    Friend WithEvents btnBack As System.Windows.Controls.Button
    Friend WithEvents btnNext As System.Windows.Controls.Button
    Friend WithEvents btnClose As System.Windows.Controls.Button

#End Region

End Class

End Namespace
