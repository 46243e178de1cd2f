Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Text
Imports System.Web
Imports Alrevo.Import
Imports Microsoft.Win32
Imports ThoughtWorks.QRCode.Codec

Namespace Alrevo
Partial Public Class frmImport
    Inherits System.Windows.Window

    ''' <summary>
    ''' One field per importer class. SetupImport fills at most one of them, the one matching
    ''' m_ImportType, and stores the same object in CurrentImport; the others stay Nothing for the
    ''' life of the window. VPlannerX1 and VPlannerSW both land in clsVPlanner, so one importer
    ''' class serves two enum members.
    ''' </summary>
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
    ''' <summary>
    ''' Written with the Import namespace prefix, as is the New in SetupImport, while the other
    ''' importer types here are named bare through the Imports Alrevo.Import line.
    ''' </summary>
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

    ''' <summary>
    ''' Declared WithEvents, so any method with a Handles BWorker clause is wired to this instance
    ''' automatically. Assigning a new BackgroundWorker to the field moves those handlers to the new
    ''' object, but the progress and cancellation flags set in Loaded would then have to be set
    ''' again.
    ''' </summary>
    Private WithEvents BWorker As New BackgroundWorker

    ''' <summary>
    ''' Pairs Loaded with Closing: it is True only between the two, which is the span in which
    ''' LocationSelector1 holds values worth writing back to the settings store.
    ''' </summary>
    Private MeIsOpen As Boolean
    ''' <summary>
    ''' This is read in Loaded for the window icon and the setup, so ImportType must be set before
    ''' the window is shown.
    ''' </summary>
    Private m_ImportType As eImportType = eImportType.Diviac

    ''' <summary>
    ''' The setter only stores the value. The importer, the option groups and the icon are all
    ''' derived from it once, in Loaded, so changing ImportType after the window is shown leaves
    ''' CurrentImport and the visible panels on the earlier type.
    ''' </summary>
    Public Property ImportType As eImportType
        Get
            Return Me.m_ImportType
        End Get
        Set(value As eImportType)
            Me.m_ImportType = value
        End Set
    End Property

    ''' <summary>
    ''' Current wizard step. Loaded starts it at 1 on every load, so a step reached in an earlier
    ''' showing is not carried over.
    ''' </summary>
    Private ImportStep As Integer

    ''' <summary>
    ''' True when SetupImport made no option group visible for the chosen format. For example, BFT
    ''' adds nothing to Groups, giving a count of 0 and True, while Suunto4 adds grpSuunto, giving 1
    ''' and False. The default False holds only until SetupImport runs.
    ''' </summary>
    Private SkipOptions As Boolean = False

    ''' <summary>
    ''' The chosen importer seen through IImport, the same object as the matching typed field, so
    ''' code after setup can drive any format without another Select Case. It stays Nothing when
    ''' m_ImportType matches none of the cases in SetupImport.
    ''' </summary>
    Private CurrentImport As IImport

    Private strProgress1 As String
    Private strProgress2 As String
    Private ProgressBuilder As New StringBuilder

    Private DBSet As DataSet
    Private DBAdapt As OleDbDataAdapter

    ''' <summary>
    ''' InitializeComponent builds the controls declared in XAML. It must run before any of them is
    ''' touched, and Loaded reads panStart, LocationSelector1, the option buttons and the groups.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Setup runs in a fixed order: texts, start panel, icon, option handlers, restored location
    ''' settings, worker flags, then LoadData and SetupImport. This handler is also what sets
    ''' MeIsOpen, so settings are written on close only after it has run.
    ''' </summary>
    Private Sub frmImport_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        MeIsOpen = True

        ' Every load restarts the wizard at step 1.
        ImportStep = 1
        ' Translate is the first call, so the window texts are in place before any panel is chosen
        ' or shown.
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

        ' As with optAdd, both events go to one handler, so optUpdate_Checked has to read
        ' IsChecked itself to know whether the option was turned on or off; the event alone does
        ' not tell it.
        AddHandler optUpdate.Checked, AddressOf optUpdate_Checked
        AddHandler optUpdate.Unchecked, AddressOf optUpdate_Checked

        ' These keys must match the ones written in frmImport_Closing. The key suffixes run 0 to 3
        ' while the combo boxes run 1 to 4. Renaming either side loses the saved choices.
        LocationSelector1.txtSep.Text = Settings.GetString("Import", "SDM2Sep", "")
        ' Missing keys fall back to "0", which goes through ToBoolean, so on a first run both
        ' location checkboxes take the value ToBoolean gives for "0", and txtSep starts empty.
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

        ' SetupImport comes last, after the restored settings are already in LocationSelector1, so
        ' when it shows that selector for Suunto1 or Suunto2 the user sees the saved choices
        ' rather than the XAML defaults.
        SetupImport()

    End Sub

    ''' <summary>
    ''' Creates the importer of m_ImportType, joins its progress and error events to the window
    ''' and shows the option groups that StartImport reads for it; a type without options skips
    ''' the options step.
    ''' </summary>
    Private Sub SetupImport()
        ' Each case creates one importer, records it in both its typed field and CurrentImport,
        ' and routes its progress event to GetProgress. Only some cases also route ImportError;
        ' for BFT, HSExplorer, VPlanner, DAN, SeikoPCLogBook, UDCF, UDDF, SQLite,
        ' SeikoObtaVanBook, Poseidon, JObtaVan, DiveSystem, CressiLeonardo, Subsurface, Seabear
        ' and DiveMate no error handler is attached here.
        Select Case m_ImportType
            Case eImportType.BFT
                ' BFT is one of the formats with no option group below, so its wizard skips the
                ' options step.
                clsBFT = New BFT : CurrentImport = clsBFT
                AddHandler clsBFT.ImportProgress, AddressOf GetProgress
            Case eImportType.HSExplorer
                clsHSExplorer = New HSExplorer : CurrentImport = clsHSExplorer
                AddHandler clsHSExplorer.ImportProgress, AddressOf GetProgress
            ' Two enum members share this case and the VPlanner class. Both also get grpUnits
            ' below, and in this window they differ only in that lnkInfo is shown for VPlannerSW.
            Case eImportType.VPlannerX1, eImportType.VPlannerSW
                clsVPlanner = New VPlanner : CurrentImport = clsVPlanner
                AddHandler clsVPlanner.ImportProgress, AddressOf GetProgress
            Case eImportType.DAN
                clsDAN = New DAN : CurrentImport = clsDAN
                AddHandler clsDAN.ImportProgress, AddressOf GetProgress
            Case eImportType.APD
                clsAPD = New APD : CurrentImport = clsAPD
                ' APD is one of the formats that also has ImportError wired, and the only one that
                ' gets grpAPD in the option step below.
                AddHandler clsAPD.ImportProgress, AddressOf GetProgress : AddHandler clsAPD.ImportError, AddressOf ImportError
            Case eImportType.SeikoPCLogBook
                clsSeikoPLB = New SeikoPCLogBook : CurrentImport = clsSeikoPLB
                AddHandler clsSeikoPLB.ImportProgress, AddressOf GetProgress
            Case eImportType.UDCF
                clsUDCF = New UDCF : CurrentImport = clsUDCF
                AddHandler clsUDCF.ImportProgress, AddressOf GetProgress
            Case eImportType.UDDF
                clsUDDF = New UDDF : CurrentImport = clsUDDF
                AddHandler clsUDDF.ImportProgress, AddressOf GetProgress
            Case eImportType.SQLite
                ' SQLite and DiveMate subscribe ImportProgress2 rather than ImportProgress, so
                ' GetProgress must also convert to the delegate type of ImportProgress2; changing
                ' either signature can break these two subscriptions alone.
                clsSQLite = New Import.SQLite : CurrentImport = clsSQLite
                AddHandler clsSQLite.ImportProgress2, AddressOf GetProgress
            Case eImportType.DiveRite
                clsDiveRite = New DiveRite : CurrentImport = clsDiveRite
                AddHandler clsDiveRite.ImportProgress, AddressOf GetProgress : AddHandler clsDiveRite.ImportError, AddressOf ImportError
            ' MacDive shows only grpDivenumber in the options step, a group it shares with
            ' Subsurface alone.
            Case eImportType.MacDive
                clsMacDive = New MacDive : CurrentImport = clsMacDive
                AddHandler clsMacDive.ImportProgress, AddressOf GetProgress : AddHandler clsMacDive.ImportError, AddressOf ImportError
            Case eImportType.ReefLog
                clsReefLog = New ReefLog : CurrentImport = clsReefLog
                AddHandler clsReefLog.ImportProgress, AddressOf GetProgress : AddHandler clsReefLog.ImportError, AddressOf ImportError
            Case eImportType.SeikoObtaVanBook
                clsSeikoDLB = New SeikoObtaVanBook : CurrentImport = clsSeikoDLB
                AddHandler clsSeikoDLB.ImportProgress, AddressOf GetProgress
            Case eImportType.SmartTrak
                clsSmartTrak = New SmartTrak : CurrentImport = clsSmartTrak
                AddHandler clsSmartTrak.ImportProgress, AddressOf GetProgress : AddHandler clsSmartTrak.ImportError, AddressOf ImportError
            Case eImportType.DataTrak
                clsDataTrak = New DataTrak : CurrentImport = clsDataTrak
                AddHandler clsDataTrak.ImportProgress, AddressOf GetProgress : AddHandler clsDataTrak.ImportError, AddressOf ImportError
            Case eImportType.Suunto1
                clsSuunto1 = New Suunto1 : CurrentImport = clsSuunto1
                AddHandler clsSuunto1.ImportProgress, AddressOf GetProgress : AddHandler clsSuunto1.ImportError, AddressOf ImportError
            Case eImportType.Suunto2
                clsSuunto2 = New Suunto2 : CurrentImport = clsSuunto2
                AddHandler clsSuunto2.ImportProgress, AddressOf GetProgress : AddHandler clsSuunto2.ImportError, AddressOf ImportError
            Case eImportType.Suunto4
                clsSuunto4 = New Suunto4 : CurrentImport = clsSuunto4
                AddHandler clsSuunto4.ImportProgress, AddressOf GetProgress : AddHandler clsSuunto4.ImportError, AddressOf ImportError
            Case eImportType.Oceanlog2
                clsOceanlog2 = New Oceanlog2 : CurrentImport = clsOceanlog2
                AddHandler clsOceanlog2.ImportProgress, AddressOf GetProgress : AddHandler clsOceanlog2.ImportError, AddressOf ImportError
            Case eImportType.Oceanlog1
                clsOceanlog1 = New Oceanlog1 : CurrentImport = clsOceanlog1
                AddHandler clsOceanlog1.ImportProgress, AddressOf GetProgress : AddHandler clsOceanlog1.ImportError, AddressOf ImportError
            Case eImportType.DiveOrganizer
                clsDiveOrganizer = New DiveOrganizer : CurrentImport = clsDiveOrganizer
                AddHandler clsDiveOrganizer.ImportProgress, AddressOf GetProgress : AddHandler clsDiveOrganizer.ImportError, AddressOf ImportError
            Case eImportType.IrisDrak
                clsIrisDrak = New IrisDrak : CurrentImport = clsIrisDrak
                AddHandler clsIrisDrak.ImportProgress, AddressOf GetProgress : AddHandler clsIrisDrak.ImportError, AddressOf ImportError
            Case eImportType.DCDS2000
                clsDCDS2000 = New DCDS2000 : CurrentImport = clsDCDS2000
                AddHandler clsDCDS2000.ImportProgress, AddressOf GetProgress : AddHandler clsDCDS2000.ImportError, AddressOf ImportError
            Case eImportType.DCDS21
                clsDCDS21 = New DCDS21 : CurrentImport = clsDCDS21
                AddHandler clsDCDS21.ImportProgress, AddressOf GetProgress : AddHandler clsDCDS21.ImportError, AddressOf ImportError
            Case eImportType.ProDive
                clsProDive = New ProDive : CurrentImport = clsProDive
                AddHandler clsProDive.ImportProgress, AddressOf GetProgress : AddHandler clsProDive.ImportError, AddressOf ImportError
            Case eImportType.SensusManager
                clsSensusManager = New SensusManager : CurrentImport = clsSensusManager
                AddHandler clsSensusManager.ImportProgress, AddressOf GetProgress : AddHandler clsSensusManager.ImportError, AddressOf ImportError
            Case eImportType.Citizen
                clsCitizen = New Citizen : CurrentImport = clsCitizen
                AddHandler clsCitizen.ImportProgress, AddressOf GetProgress : AddHandler clsCitizen.ImportError, AddressOf ImportError
            Case eImportType.Shearwater
                clsShearwater = New Shearwater : CurrentImport = clsShearwater
                AddHandler clsShearwater.ImportProgress, AddressOf GetProgress : AddHandler clsShearwater.ImportError, AddressOf ImportError
            Case eImportType.SharkPoint
                clsSharkPoint = New SharkPoint : CurrentImport = clsSharkPoint
                AddHandler clsSharkPoint.ImportProgress, AddressOf GetProgress : AddHandler clsSharkPoint.ImportError, AddressOf ImportError
            Case eImportType.Poseidon
                clsPoseidon = New Poseidon : CurrentImport = clsPoseidon
                AddHandler clsPoseidon.ImportProgress, AddressOf GetProgress
            Case eImportType.JObtaVan
                clsJObtaVan = New JObtaVan : CurrentImport = clsJObtaVan
                AddHandler clsJObtaVan.ImportProgress, AddressOf GetProgress
            Case eImportType.SeaWolff
                clsSeaWolff = New SeaWolff : CurrentImport = clsSeaWolff
                AddHandler clsSeaWolff.ImportProgress, AddressOf GetProgress : AddHandler clsSeaWolff.ImportError, AddressOf ImportError
            Case eImportType.Android
                clsAndroid = New Android : CurrentImport = clsAndroid
                AddHandler clsAndroid.ImportProgress, AddressOf GetProgress : AddHandler clsAndroid.ImportError, AddressOf ImportError
            Case eImportType.DiveAssistant
                clsDiveAssistant = New DiveAssistant : CurrentImport = clsDiveAssistant
                AddHandler clsDiveAssistant.ImportProgress, AddressOf GetProgress : AddHandler clsDiveAssistant.ImportError, AddressOf ImportError
            Case eImportType.Atomic
                clsAtomic = New Atomic : CurrentImport = clsAtomic
                AddHandler clsAtomic.ImportProgress, AddressOf GetProgress : AddHandler clsAtomic.ImportError, AddressOf ImportError
            Case eImportType.AquaObtaVan
                clsAquaObtaVan = New AquaObtaVan : CurrentImport = clsAquaObtaVan
                AddHandler clsAquaObtaVan.ImportProgress, AddressOf GetProgress : AddHandler clsAquaObtaVan.ImportError, AddressOf ImportError
            Case eImportType.Uemis
                clsUemis = New Uemis : CurrentImport = clsUemis
                AddHandler clsUemis.ImportProgress, AddressOf GetProgress : AddHandler clsUemis.ImportError, AddressOf ImportError
            Case eImportType.DiveSystem
                clsDiveSystem = New DiveSystem : CurrentImport = clsDiveSystem
                AddHandler clsDiveSystem.ImportProgress, AddressOf GetProgress
            Case eImportType.Liquivision
                clsLiquivision = New Liquivision : CurrentImport = clsLiquivision
                AddHandler clsLiquivision.ImportProgress, AddressOf GetProgress : AddHandler clsLiquivision.ImportError, AddressOf ImportError
            Case eImportType.CressiLeonardo
                clsCressiLeonardo = New CressiLeonardo : CurrentImport = clsCressiLeonardo
                AddHandler clsCressiLeonardo.ImportProgress, AddressOf GetProgress
            Case eImportType.Subsurface
                clsSubsurface = New Subsurface : CurrentImport = clsSubsurface
                AddHandler clsSubsurface.ImportProgress, AddressOf GetProgress
            Case eImportType.LogTrak
                clsLogTrak = New LogTrak : CurrentImport = clsLogTrak
                AddHandler clsLogTrak.ImportProgress, AddressOf GetProgress : AddHandler clsLogTrak.ImportError, AddressOf ImportError
            Case eImportType.DivePal
                clsDivePal = New DivePal : CurrentImport = clsDivePal
                AddHandler clsDivePal.ImportProgress, AddressOf GetProgress : AddHandler clsDivePal.ImportError, AddressOf ImportError
            Case eImportType.Movescount
                clsMovescount = New Movescount : CurrentImport = clsMovescount
                AddHandler clsMovescount.ImportProgress, AddressOf GetProgress : AddHandler clsMovescount.ImportError, AddressOf ImportError
            Case eImportType.Workbench
                clsWorkbench = New Workbench : CurrentImport = clsWorkbench
                AddHandler clsWorkbench.ImportProgress, AddressOf GetProgress : AddHandler clsWorkbench.ImportError, AddressOf ImportError
            Case eImportType.Seabear
                clsSeabear = New Seabear : CurrentImport = clsSeabear
                AddHandler clsSeabear.ImportProgress, AddressOf GetProgress
            Case eImportType.Divesoft
                clsDivesoft = New Divesoft : CurrentImport = clsDivesoft
                AddHandler clsDivesoft.ImportProgress, AddressOf GetProgress : AddHandler clsDivesoft.ImportError, AddressOf ImportError
            Case eImportType.DiversBook
                clsDiversBook = New DiversBook : CurrentImport = clsDiversBook
                AddHandler clsDiversBook.ImportProgress, AddressOf GetProgress : AddHandler clsDiversBook.ImportError, AddressOf ImportError
            Case eImportType.DiversDiary
                clsDiversDiary = New DiversDiary : CurrentImport = clsDiversDiary
                AddHandler clsDiversDiary.ImportProgress, AddressOf GetProgress : AddHandler clsDiversDiary.ImportError, AddressOf ImportError
            Case eImportType.Cochran
                clsCochran = New Cochran : CurrentImport = clsCochran
                AddHandler clsCochran.ImportProgress, AddressOf GetProgress : AddHandler clsCochran.ImportError, AddressOf ImportError
            Case eImportType.AVManager
                clsAVManager = New AVManager : CurrentImport = clsAVManager
                AddHandler clsAVManager.ImportProgress, AddressOf GetProgress : AddHandler clsAVManager.ImportError, AddressOf ImportError
            Case eImportType.Hollis
                clsHollis = New Hollis : CurrentImport = clsHollis
                AddHandler clsHollis.ImportProgress, AddressOf GetProgress : AddHandler clsHollis.ImportError, AddressOf ImportError
            Case eImportType.Apecs
                clsApecs = New Apecs : CurrentImport = clsApecs
                AddHandler clsApecs.ImportProgress, AddressOf GetProgress : AddHandler clsApecs.ImportError, AddressOf ImportError
            Case eImportType.DiverLog
                clsDiverLog = New DiverLog : CurrentImport = clsDiverLog
                AddHandler clsDiverLog.ImportProgress, AddressOf GetProgress : AddHandler clsDiverLog.ImportError, AddressOf ImportError
            Case eImportType.Garmin
                clsGarmin = New Garmin : CurrentImport = clsGarmin
                AddHandler clsGarmin.ImportProgress, AddressOf GetProgress : AddHandler clsGarmin.ImportError, AddressOf ImportError
            Case eImportType.ZObtaVan
                clsZObtaVan = New ZObtaVan : CurrentImport = clsZObtaVan
                AddHandler clsZObtaVan.ImportProgress, AddressOf GetProgress : AddHandler clsZObtaVan.ImportError, AddressOf ImportError
            Case eImportType.VMS
                clsVMS = New VMS : CurrentImport = clsVMS
                AddHandler clsVMS.ImportProgress, AddressOf GetProgress : AddHandler clsVMS.ImportError, AddressOf ImportError
            Case eImportType.Diviac
                clsDiviac = New Diviac : CurrentImport = clsDiviac
                AddHandler clsDiviac.ImportProgress, AddressOf GetProgress : AddHandler clsDiviac.ImportError, AddressOf ImportError
            Case eImportType.Paralenz
                clsParalenz = New Paralenz : CurrentImport = clsParalenz
                AddHandler clsParalenz.ImportProgress, AddressOf GetProgress : AddHandler clsParalenz.ImportError, AddressOf ImportError
            Case eImportType.SeacSync
                clsSeacSync = New SeacSync : CurrentImport = clsSeacSync
                AddHandler clsSeacSync.ImportProgress, AddressOf GetProgress : AddHandler clsSeacSync.ImportError, AddressOf ImportError
            Case eImportType.CressiUCI
                clsCressiUCI = New CressiUCI : CurrentImport = clsCressiUCI
                AddHandler clsCressiUCI.ImportProgress, AddressOf GetProgress : AddHandler clsCressiUCI.ImportError, AddressOf ImportError
            Case eImportType.DiveMate
                clsDiveMate = New DiveMate : CurrentImport = clsDiveMate
                ' Last case. A new eImportType member needs a case here, an entry in the option
                ' Select below if it has options, and an image for the icon path built in Loaded;
                ' without a case here no importer is created for it.
                AddHandler clsDiveMate.ImportProgress2, AddressOf GetProgress
        End Select

        ' Collects the option panels StartImport reads for the format. Types not named in this
        ' Select, such as BFT, DAN or UDCF, leave the list empty. For Oceanlog1 the list becomes
        ' grpSplit and grpOceanlog, two entries, so the options step is kept.
        Dim Groups As New List(Of UIElement)
        Select Case m_ImportType
            ' Suunto1 and Suunto2 are the only formats that show LocationSelector1, the control
            ' whose settings Loaded restores and Closing saves for every format.
            Case eImportType.Suunto1, eImportType.Suunto2
                Groups.Add(LocationSelector1)
            Case eImportType.Suunto4
                Groups.Add(grpSuunto)
            Case eImportType.Oceanlog1, eImportType.Oceanlog2
                Groups.AddRange({grpSplit, grpOceanlog})
            ' Formats whose only option is grpSplit. grpSplit is also shown alongside other groups
            ' for Oceanlog1, Oceanlog2, ProDive, Citizen, Shearwater, Diviac and Subsurface.
            Case eImportType.DataTrak, eImportType.SmartTrak, eImportType.IrisDrak, eImportType.DCDS2000, eImportType.DCDS21, eImportType.ReefLog,
                 eImportType.DiveAssistant, eImportType.Atomic, eImportType.AquaObtaVan, eImportType.Liquivision, eImportType.CressiLeonardo,
                 eImportType.LogTrak, eImportType.DiverLog, eImportType.ZObtaVan
                Groups.Add(grpSplit)
            ' Formats whose only option is grpUnits; ProDive, Citizen, Shearwater and Diviac get
            ' grpUnits together with grpSplit in the next case.
            Case eImportType.SeikoPCLogBook, eImportType.UDDF, eImportType.VPlannerX1, eImportType.VPlannerSW, eImportType.SensusManager, eImportType.SharkPoint
                Groups.Add(grpUnits)
            Case eImportType.ProDive, eImportType.Citizen, eImportType.Shearwater, eImportType.Diviac
                Groups.AddRange({grpUnits, grpSplit})
            Case eImportType.MacDive
                Groups.Add(grpDivenumber)
            Case eImportType.Subsurface
                Groups.AddRange({grpSplit, grpDivenumber})
            ' Divesoft and Garmin share grpPlace, and no other format shows it.
            Case eImportType.Divesoft, eImportType.Garmin
                Groups.Add(grpPlace)
            Case eImportType.APD
                Groups.Add(grpAPD)
        End Select
        ' The loop only turns groups on and never hides one, so any group not listed for the
        ' format keeps the visibility it already had from XAML.
        For Each Group As UIElement In Groups
            Group.Visibility = Visibility.Visible
        Next
        ' Computed after the Select, so a format that shows even one group keeps the options step.
        ' For Subsurface the count is 2 and SkipOptions is False; for HSExplorer it is 0 and True.
        SkipOptions = (Groups.Count = 0)
        ' The formats whose help page lnkInfo_Click opens; APD shows it once binary files are chosen.
        Select Case m_ImportType
            Case eImportType.UDCF, eImportType.UDDF, eImportType.DAN, eImportType.VPlannerSW, eImportType.SeikoPCLogBook
                lnkInfo.Visibility = Visibility.Visible
        End Select
    End Sub

    ''' <summary>
    ''' KeyUp fires when the key is released, and Keyboard.Modifiers is read at that moment, so Ctrl
    ''' must still be held when V comes up; releasing Ctrl first means no paste.
    ''' </summary>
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

    ''' <summary>
    ''' The handler never sets e.Cancel, so it does not stop the window from closing. The location
    ''' settings are saved for every import type, including those for which LocationSelector1 stays
    ''' hidden; then, unless something changed the controls, the values read in Loaded go back as
    ''' they were.
    ''' </summary>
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
            ' SelectedIndex is -1 when a combo box has no selection. That is stored as "-1", which
            ' CInt reads back as -1 on the next load, so the box comes up empty again instead of
            ' failing.
            Settings.SaveString("Import", "SDM2cmbLocSel0", CStr(LocationSelector1.cmbLocSel1.SelectedIndex))
            Settings.SaveString("Import", "SDM2cmbLocSel1", CStr(LocationSelector1.cmbLocSel2.SelectedIndex))
            Settings.SaveString("Import", "SDM2cmbLocSel2", CStr(LocationSelector1.cmbLocSel3.SelectedIndex))
            Settings.SaveString("Import", "SDM2cmbLocSel3", CStr(LocationSelector1.cmbLocSel4.SelectedIndex))
        End If
    End Sub

#Region "Designer code"

#End Region

End Class

End Namespace
