' Lets the user choose the source for a dive import and shows a preview of what it would bring in.
' The click handler first clears the previous selection, then branches on m_ImportType. Most
' formats open a file dialog whose first filter is the format's own pattern, three open a folder
' browser, and one can copy files from a portable device first. Each branch hands the chosen path
' or paths to its importer object, calls that importer's CreatePreview, and then passes its
' PreviewList to ShowPreview. Some importers report a variant after the preview, and that variant
' picks the header image or which controls are offered.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Ionic.Zip
Imports System.Windows.Media.Animation
Imports System.Management
Imports System.Printing
Imports System.Windows.Threading
Imports PortableDevices.Devices
Imports Alrevo.Import

Namespace Alrevo
Partial Public Class frmImport
    Inherits System.Windows.Window

    ''' <summary>
    ''' Runs when the browse button is clicked. If any dialog is cancelled, the form stays in the
    ''' cleared state set at the top: the path box is empty, the dive count is blank, btnNext is
    ''' disabled, and no importer object is touched. VersionString is used only by the PCLogBook
    ''' branch. FBD is used only by the three folder-based branches. Both dialogs are Windows Forms
    ''' dialogs shown from a WPF window, so their results are compared with the Windows Forms
    ''' DialogResult, not the WPF one.
    ''' </summary>
    Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs) Handles btnBrowse.Click

        Dim VersionString As String
        ' Both dialogs are created on every click, but no branch shows more than one of them.
        Dim FBD As New System.Windows.Forms.FolderBrowserDialog
        Dim FileDialog As New System.Windows.Forms.OpenFileDialog

        ' Clear info
        RemoveHandler cmbLogbook.SelectionChanged, AddressOf cmbLogbook_SelectionChanged
        ' The handler is detached while ItemsSource is set to Nothing, so emptying the logbook
        ' list does not run cmbLogbook_SelectionChanged in the middle of the reset. It is attached
        ' again on the next line, and the DCDS21 branch relies on that when it forces a selection
        ' change after its preview.
        cmbLogbook.ItemsSource = Nothing
        AddHandler cmbLogbook.SelectionChanged, AddressOf cmbLogbook_SelectionChanged
        ' These are cleared before any dialog opens. A cancelled dialog therefore leaves them
        ' empty instead of showing the previous file's path, dive count or an enabled Next button.
        txtImportFile.Text = ""
        lblDiveCount.Text = ""
        btnNext.IsEnabled = False

        ' Set dialog style
        FileDialog.FileName = ""
        ' The all-files entry is built first, and each branch prepends its own pattern. That makes
        ' the format-specific entry filter 1, which the dialog selects by default because
        ' FilterIndex is one-based. For example, in the DataTrak branch, entry 1 is *.log and
        ' entry 2 is *.*. Only the PCLogBook branch overrides the starting index.
        FileDialog.Filter = Common.lngDLL.LoadText(18543) & " (*.*)|*.*"

        ' Select import file
        Select Case m_ImportType
            ' Most branches follow one shape: configure the dialog, show it, and only on OK show
            ' the path in txtImportFile, give it to the importer, call CreatePreview, then pass
            ' that importer's PreviewList to ShowPreview. Single-file formats set ImportFile and
            ' multi-select formats set ImportFiles. A value of m_ImportType with no Case here
            ' opens no dialog and leaves the cleared form.
            Case eImportType.DataTrak
                ' Because the format entry is prepended, the all-files entry stays last, so a file
                ' with another extension can still be picked. Whether the importer accepts such a
                ' file is left to CreatePreview.
                FileDialog.Filter = "DataTrak (*.log)|*.log|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    ' The path is assigned to clsDataTrak before CreatePreview, and PreviewList is
                    ' read only after it. Branches in this method keep that order.
                    clsDataTrak.ImportFile = FileDialog.FileName
                    clsDataTrak.CreatePreview()
                    ShowPreview(clsDataTrak.PreviewList)
                End If

            Case eImportType.SmartTrak
                FileDialog.Filter = "SmartTrak (*.slg)|*.slg|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsSmartTrak.ImportFile = FileDialog.FileName
                    clsSmartTrak.CreatePreview()
                    ShowPreview(clsSmartTrak.PreviewList)
                End If

            Case eImportType.Suunto1
                FileDialog.Filter = "Suunto Dive Manager (*.sdl)|*.sdl|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsSuunto1.ImportFile = FileDialog.FileName
                    clsSuunto1.CreatePreview()
                    ShowPreview(clsSuunto1.PreviewList)
                End If

            Case eImportType.Suunto2
                FileDialog.Filter = "Suunto Dive Manager (*.mdb)|*.mdb|" & FileDialog.Filter
                ' Prefilling the expected database name and starting in clsSuunto2.DefaultPath
                ' lets the user often accept the dialog as it opens. The same
                ' prefill-plus-DefaultPath setup recurs below for the other database-backed
                ' formats.
                FileDialog.FileName = "D9.mdb"
                FileDialog.Multiselect = False
                FileDialog.InitialDirectory = clsSuunto2.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsSuunto2.ImportFile = FileDialog.FileName
                    clsSuunto2.CreatePreview()
                    ShowPreview(clsSuunto2.PreviewList)
                End If

            Case eImportType.Suunto4
                ' This is a separate import type from the *.mdb branch above. It has its own *.db
                ' filter, its own default name and its own importer, clsSuunto4.
                FileDialog.Filter = "Suunto Dive Manager (*.db)|*.db|" & FileDialog.Filter
                FileDialog.FileName = "DM4.db"
                FileDialog.Multiselect = False
                FileDialog.InitialDirectory = clsSuunto4.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsSuunto4.ImportFile = FileDialog.FileName
                    clsSuunto4.CreatePreview()
                    ShowPreview(clsSuunto4.PreviewList)
                End If

            Case eImportType.Oceanlog1
                ' Oceanlog1 and Oceanlog2 are separate types with separate importers. This one
                ' reads *.mdb, while the next accepts *.dlg or *.dec through a single entry, with
                ' the semicolon separating patterns inside one filter.
                FileDialog.Filter = "Oceanlog (*.mdb)|*.mdb|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsOceanlog1.ImportFile = FileDialog.FileName
                    clsOceanlog1.CreatePreview()
                    ShowPreview(clsOceanlog1.PreviewList)
                End If

            Case eImportType.Oceanlog2
                FileDialog.Filter = "Oceanlog (*.dlg;*.dec)|*.dlg;*.dec|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsOceanlog2.ImportFile = FileDialog.FileName
                    clsOceanlog2.CreatePreview()
                    ShowPreview(clsOceanlog2.PreviewList)
                End If

            Case eImportType.DiveOrganizer
                FileDialog.Filter = "DiveOrganizer (*.sdf)|*.sdf|" & FileDialog.Filter
                FileDialog.FileName = "DiveOrganizer.sdf"
                FileDialog.Multiselect = False
                FileDialog.InitialDirectory = clsDiveOrganizer.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsDiveOrganizer.ImportFile = FileDialog.FileName
                    clsDiveOrganizer.CreatePreview()
                    ShowPreview(clsDiveOrganizer.PreviewList)
                End If

            Case eImportType.IrisDrak
                FileDialog.Filter = "Mares IRIS/DRAK (*.mdb)|*.mdb|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsIrisDrak.ImportFile = FileDialog.FileName
                    clsIrisDrak.CreatePreview()
                    ShowPreview(clsIrisDrak.PreviewList)

                    ' ProgramVersion is read only after CreatePreview has run on the chosen file.
                    ' The header therefore follows the importer's result, not anything chosen in
                    ' the dialog. Any value other than Iris shows the Drak picture.
                    If clsIrisDrak.ProgramVersion = IrisDrak.eProgramVersion.Iris Then
                        picImport.Source = Tools.SystemTools.GetImageFromResource("Import/Images/Header/MaresIris.jpg")
                    Else
                        picImport.Source = Tools.SystemTools.GetImageFromResource("Import/Images/Header/MaresDrak.jpg")
                    End If
                End If

            Case eImportType.DCDS2000
                ' Both DCDS branches accept *.mdb but feed separate importers. Only the DCDS21
                ' branch adjusts the logbook selection after its preview.
                FileDialog.Filter = "Mares DCDS 2000 (*.mdb)|*.mdb|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsDCDS2000.ImportFile = FileDialog.FileName
                    clsDCDS2000.CreatePreview()
                    ShowPreview(clsDCDS2000.PreviewList)
                End If

            Case eImportType.DCDS21
                FileDialog.Filter = "Mares DCDS 2.1 (*.mdb)|*.mdb|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsDCDS21.ImportFile = FileDialog.FileName
                    clsDCDS21.CreatePreview()
                    ShowPreview(clsDCDS21.PreviewList)
                    ' Hack: refresh cmbLogbooks.ItemsSource
                    cmbLogbook.SelectedIndex = -1
                    ' Going through -1 makes the assignment of 0 a real change even when index 0
                    ' was already selected. SelectionChanged is then raised, and the handler
                    ' reattached at the top of this method runs.
                    cmbLogbook.SelectedIndex = 0
                End If

            Case eImportType.BFT
                FileDialog.Filter = "BFT dive text (*.txt)|*.txt|" & FileDialog.Filter
                FileDialog.Multiselect = True
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' This branch always shows the folder, even when only one file is chosen. With
                    ' several files, FileName holds the first of them, so the box shows that
                    ' file's folder with a trailing backslash. The full selection goes to
                    ' ImportFiles.
                    txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    clsBFT.ImportFiles = FileDialog.FileNames
                    clsBFT.CreatePreview()
                    ShowPreview(clsBFT.PreviewList)
                End If

            Case eImportType.HSExplorer
                FileDialog.Filter = "HS Explorer (*.txt)|*.txt|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsHSExplorer.ImportFile = FileDialog.FileName
                    clsHSExplorer.CreatePreview()
                    ShowPreview(clsHSExplorer.PreviewList)
                End If

            ' Two import types share clsVPlanner and this dialog setup, so a change here affects
            ' both. Nothing in this method tells the importer which of the two was chosen.
            Case eImportType.VPlannerX1, eImportType.VPlannerSW
                FileDialog.Filter = "CSV Export (*.csv)|*.csv|" & FileDialog.Filter
                FileDialog.Multiselect = True
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    clsVPlanner.ImportFiles = FileDialog.FileNames
                    clsVPlanner.CreatePreview()
                    ShowPreview(clsVPlanner.PreviewList)
                End If

            Case eImportType.DAN
                ' Three extensions share one filter entry, but only one file can be chosen.
                FileDialog.Filter = "DAN DL7 (*.zxu;*.zxl;*.cci)|*.zxu;*.zxl;*.cci|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsDAN.ImportFile = FileDialog.FileName
                    clsDAN.CreatePreview()
                    ShowPreview(clsDAN.PreviewList)
                End If

            Case eImportType.APD
                FileDialog.Filter = "APD Log Viewer (*.ccl;*.ccx)|*.ccl;*.ccx|" & FileDialog.Filter
                FileDialog.Multiselect = True
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    clsAPD.ImportFiles = FileDialog.FileNames
                    clsAPD.CreatePreview()
                    ShowPreview(clsAPD.PreviewList)
                    ' ContainsBinary is read after the preview. When it is True, SkipOptions is
                    ' set False and lnkInfo is shown. Otherwise SkipOptions is set True and the
                    ' link is hidden.
                    If clsAPD.ContainsBinary = True Then
                        SkipOptions = False
                        lnkInfo.Visibility = Visibility.Visible
                    Else
                        SkipOptions = True
                        lnkInfo.Visibility = Visibility.Collapsed
                    End If
                    ' LoadAPDProfiles runs in both cases, after the preview and after SkipOptions
                    ' and lnkInfo have been set.
                    LoadAPDProfiles()
                End If

            Case eImportType.SeikoPCLogBook
                ' Switch to right file version
                FileDialog.Filter = "PCLogBook 1.0 (*.csv)|*.csv|PCLogBook 2.0 - 3.0 (*.csv)|*.csv|PCLogBook 4.0 - 6.0 (*.csv)|*.csv|" & FileDialog.Filter
                ' The last chosen filter index is stored under Import/PCLogBookVersion, with "3"
                ' used when nothing is stored. Only 1 to 3 are accepted. IsNumeric runs first, and
                ' AndAlso stops before CInt, so stored text such as "x" cannot make CInt throw.
                ' For example, a stored "2" opens on filter 2, while "0" or "4" falls back to 3.
                VersionString = Settings.GetString("Import", "PCLogBookVersion", "3")
                If IsNumeric(VersionString) = True AndAlso CInt(VersionString) > 0 AndAlso CInt(VersionString) <= 3 Then
                    FileDialog.FilterIndex = CInt(VersionString)
                Else
                    FileDialog.FilterIndex = 3
                End If

                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    ' The index is saved before the version is mapped, so the next browse starts
                    ' on the entry the user just used. If the user picked the all-files entry, 4
                    ' is saved, and the check above turns it into 3 next time.
                    Settings.SaveString("Import", "PCLogBookVersion", FileDialog.FilterIndex.ToString)

                    ' FileVersion is set before ImportFile and CreatePreview, so it is already in
                    ' place when the preview is built.
                    Select Case FileDialog.FilterIndex
                        Case 1
                            clsSeikoPLB.FileVersion = SeikoPCLogBook.eFileVersion.Version1
                            picImport.Source = Tools.SystemTools.GetImageFromResource("Import/Images/Header/PCLogBook1.jpg")

                        Case 2
                            clsSeikoPLB.FileVersion = SeikoPCLogBook.eFileVersion.Version2
                            picImport.Source = Tools.SystemTools.GetImageFromResource("Import/Images/Header/PCLogBook2.jpg")

                        ' Index 3 and index 4 (the all-files entry) both land here and map to
                        ' Version4. This case shows the same header image as Version2.
                        Case Else
                            clsSeikoPLB.FileVersion = SeikoPCLogBook.eFileVersion.Version4
                            picImport.Source = Tools.SystemTools.GetImageFromResource("Import/Images/Header/PCLogBook2.jpg")

                    End Select

                    clsSeikoPLB.ImportFile = FileDialog.FileName
                    clsSeikoPLB.CreatePreview()
                    ShowPreview(clsSeikoPLB.PreviewList)
                End If

            Case eImportType.UDCF
                FileDialog.Filter = "UDCF (*.udc;*.udcf;*.xml)|*.udc;*.udcf;*.xml|" & FileDialog.Filter
                FileDialog.Multiselect = True
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' A single file is shown by its full path, and several files by their common
                    ' folder, taken from the first name. The importer receives the whole array
                    ' either way. The same display rule is used by several multi-select branches
                    ' below.
                    If FileDialog.FileNames.Length = 1 Then
                        txtImportFile.Text = FileDialog.FileName
                    Else
                        txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    End If
                    clsUDCF.ImportFiles = FileDialog.FileNames
                    clsUDCF.CreatePreview()
                    ShowPreview(clsUDCF.PreviewList)
                End If

            Case eImportType.UDDF
                FileDialog.Filter = "UDDF (*.udd;*.uddf;*.xml)|*.udd;*.uddf;*.xml|" & FileDialog.Filter
                FileDialog.Multiselect = True
                ' The dialog starts in the folder returned by clsUDDF.GetDR5Path. Everything else
                ' matches the UDCF branch above.
                FileDialog.InitialDirectory = clsUDDF.GetDR5Path
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    If FileDialog.FileNames.Length = 1 Then
                        txtImportFile.Text = FileDialog.FileName
                    Else
                        txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    End If
                    clsUDDF.ImportFiles = FileDialog.FileNames
                    clsUDDF.CreatePreview()
                    ShowPreview(clsUDDF.PreviewList)
                End If

            Case eImportType.SQLite
                FileDialog.Filter = "SQLite (*.db3;*.sql)|*.db3;*.sql|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsSQLite.ImportFile = FileDialog.FileName
                    clsSQLite.CreatePreview()
                    ShowPreview(clsSQLite.PreviewList)
                End If

            Case eImportType.DiveRite
                FileDialog.Filter = "Dive Rite NiTek(*.lbk)|*.lbk|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsDiveRite.ImportFile = FileDialog.FileName
                    clsDiveRite.CreatePreview()
                    ShowPreview(clsDiveRite.PreviewList)
                End If

            Case eImportType.MacDive
                ' This branch uses its own importer but an *.sqlite;*.sql filter, unlike the
                ' *.db3;*.sql filter of the SQLite branch above.
                FileDialog.Filter = "SQLite (*.sqlite;*.sql)|*.sqlite;*.sql|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsMacDive.ImportFile = FileDialog.FileName
                    clsMacDive.CreatePreview()
                    ShowPreview(clsMacDive.PreviewList)
                End If

            Case eImportType.Subsurface
                FileDialog.Filter = "Subsurface (*.ssrf;*.xml)|*.ssrf;*.xml|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsSubsurface.ImportFile = FileDialog.FileName
                    clsSubsurface.CreatePreview()
                    ShowPreview(clsSubsurface.PreviewList)
                End If

            Case eImportType.ReefLog
                FileDialog.Filter = "ReefLog (*.mdb)|*.mdb|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsReefLog.ImportFile = FileDialog.FileName
                    clsReefLog.CreatePreview()
                    ShowPreview(clsReefLog.PreviewList)
                End If

            Case eImportType.SeikoObtaVanBook
                ' This format is chosen as a folder, not a file. The browser starts at
                ' clsSeikoDLB.DefaultPath, uses lblInfo's text as its prompt, and hides the
                ' new-folder button. The selected folder is used both for display and as
                ' ImportFile.
                FBD.SelectedPath = clsSeikoDLB.DefaultPath
                FBD.Description = lblInfo.Text
                FBD.ShowNewFolderButton = False
                If FBD.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FBD.SelectedPath
                    clsSeikoDLB.ImportFile = FBD.SelectedPath
                    clsSeikoDLB.CreatePreview()
                    ShowPreview(clsSeikoDLB.PreviewList)
                End If

            Case eImportType.ProDive
                ' One filter entry covers both *.pdl and *.mdb. The dialog does not tell the two
                ' apart; the importer's FileFormat, read after the preview, does.
                FileDialog.Filter = "ProDive, ProLink(*.pdl;*.mdb)|*.pdl;*.mdb|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsProDive.ImportFile = FileDialog.FileName
                    clsProDive.CreatePreview()
                    ShowPreview(clsProDive.PreviewList)

                    ' ProDive and ProLink share one importer. FileFormat, read after the preview,
                    ' decides the header. It also decides whether the location-to-place option is
                    ' offered; ProDive files never get it.
                    If clsProDive.FileFormat = ProDive.eFileFormat.ProDive Then
                        picImport.Source = Tools.SystemTools.GetImageFromResource("Import/Images/Header/ProDive.jpg")
                        ' Within this handler, only this branch changes optLocToPlace, so other
                        ' import types leave its visibility as it was.
                        optLocToPlace.Visibility = Visibility.Collapsed
                    Else
                        picImport.Source = Tools.SystemTools.GetImageFromResource("Import/Images/Header/ProLink.jpg")
                        optLocToPlace.Visibility = Visibility.Visible
                    End If
                End If

            Case eImportType.SensusManager
                ' Unlike the other two folder branches, SelectedPath is not preset here, so the
                ' browser opens at its own default location.
                FBD.Description = lblInfo.Text
                FBD.ShowNewFolderButton = False
                If FBD.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FBD.SelectedPath
                    clsSensusManager.ImportFile = FBD.SelectedPath
                    clsSensusManager.CreatePreview()
                    ShowPreview(clsSensusManager.PreviewList)
                End If

            Case eImportType.Citizen
                FileDialog.Filter = "Citizen Aqualand (*.csv;*.nxe)|*.csv;*.nxe|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsCitizen.ImportFile = FileDialog.FileName
                    clsCitizen.CreatePreview()
                    ShowPreview(clsCitizen.PreviewList)

                    ' The header follows the format found after the preview: Aqualand Graph 2 gets one picture,
                    ' anything else gets the other.
                    If clsCitizen.FileFormat = Citizen.eFileFormat.AqualandGraph2 Then
                        picImport.Source = Tools.SystemTools.GetImageFromResource("Import/Images/Header/CitizenGraph2.jpg")
                    Else
                        picImport.Source = Tools.SystemTools.GetImageFromResource("Import/Images/Header/CitizenGraphNx.jpg")
                    End If
                End If

            Case eImportType.Shearwater
                ' Both *.dat and *.db pass the filter, but the prefilled name is a .db file in
                ' clsShearwater.DefaultPath.
                FileDialog.Filter = "Shearwater (*.dat;*.db)|*.dat;*.db|" & FileDialog.Filter
                FileDialog.FileName = "dive_book_1.db"
                FileDialog.Multiselect = False
                FileDialog.InitialDirectory = clsShearwater.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsShearwater.ImportFile = FileDialog.FileName
                    clsShearwater.CreatePreview()
                    ShowPreview(clsShearwater.PreviewList)
                End If

            Case eImportType.SharkPoint
                ' This branch uses the same CSV label as the VPlanner branch, but it is
                ' single-select and feeds its own importer through ImportFile.
                FileDialog.Filter = "CSV Export (*.csv)|*.csv|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsSharkPoint.ImportFile = FileDialog.FileName
                    clsSharkPoint.CreatePreview()
                    ShowPreview(clsSharkPoint.PreviewList)
                End If

            Case eImportType.Poseidon
                ' This branch is folder-based like clsSeikoDLB. It starts at
                ' clsPoseidon.DefaultPath and passes the selected folder as ImportFile.
                FBD.SelectedPath = clsPoseidon.DefaultPath
                FBD.Description = lblInfo.Text
                FBD.ShowNewFolderButton = False
                If FBD.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FBD.SelectedPath
                    clsPoseidon.ImportFile = FBD.SelectedPath
                    clsPoseidon.CreatePreview()
                    ShowPreview(clsPoseidon.PreviewList)
                End If

            Case eImportType.JObtaVan
                FileDialog.Filter = "JObtaVan (*.jlb)|*.jlb|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsJObtaVan.ImportFile = FileDialog.FileName
                    clsJObtaVan.CreatePreview()
                    ShowPreview(clsJObtaVan.PreviewList)
                End If

            Case eImportType.SeaWolff
                FileDialog.Filter = "SeaWolff (*.mdb)|*.mdb|" & FileDialog.Filter
                FileDialog.Multiselect = False
                ' Only the file name is prefilled. Since no InitialDirectory is set, the dialog
                ' opens in its own default folder.
                FileDialog.FileName = "WINLOG2.MDB"
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsSeaWolff.ImportFile = FileDialog.FileName
                    clsSeaWolff.CreatePreview()
                    ShowPreview(clsSeaWolff.PreviewList)
                End If

            Case eImportType.Android
                FileDialog.Filter = "Android Dive Log (*.txt)|*.txt|" & FileDialog.Filter
                FileDialog.Multiselect = False
                ' As in the branch above, a default name is prefilled without a starting folder.
                FileDialog.FileName = "dives.txt"
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsAndroid.ImportFile = FileDialog.FileName
                    clsAndroid.CreatePreview()
                    ShowPreview(clsAndroid.PreviewList)
                End If

            Case eImportType.DiveAssistant
                FileDialog.Filter = "Dive Assistant (*.mdb)|*.mdb|" & FileDialog.Filter
                ' The expected database name is prefilled, and the dialog opens in
                ' clsDiveAssistant.DefaultPath.
                FileDialog.FileName = "data.mdb"
                FileDialog.Multiselect = False
                FileDialog.InitialDirectory = clsDiveAssistant.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsDiveAssistant.ImportFile = FileDialog.FileName
                    clsDiveAssistant.CreatePreview()
                    ShowPreview(clsDiveAssistant.PreviewList)
                End If

            Case eImportType.Atomic
                FileDialog.Filter = "Atomic Cobalt (*.mdb;*.db)|*.mdb;*.db|" & FileDialog.Filter
                ' Both *.mdb and *.db are accepted, but the prefilled name is the .mdb file in
                ' clsAtomic.DefaultPath.
                FileDialog.FileName = "Cobalt.mdb"
                FileDialog.Multiselect = False
                FileDialog.InitialDirectory = clsAtomic.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsAtomic.ImportFile = FileDialog.FileName
                    clsAtomic.CreatePreview()
                    ShowPreview(clsAtomic.PreviewList)
                End If

            Case eImportType.AquaObtaVan
                FileDialog.Filter = "CSV Export (*.csv)|*.csv|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsAquaObtaVan.ImportFile = FileDialog.FileName
                    clsAquaObtaVan.CreatePreview()
                    ShowPreview(clsAquaObtaVan.PreviewList)
                End If

            Case eImportType.Uemis
                FileDialog.Filter = "Uemis XML (*.xml)|*.xml|" & FileDialog.Filter
                FileDialog.FileName = "dive.xml"
                FileDialog.Multiselect = True
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' Several files may be chosen, yet the box shows only the first file's full
                    ' path. All selected names still reach ImportFiles.
                    txtImportFile.Text = FileDialog.FileName
                    clsUemis.ImportFiles = FileDialog.FileNames
                    clsUemis.CreatePreview()
                    ShowPreview(clsUemis.PreviewList)
                End If

            Case eImportType.DiveSystem
                ' A *.zip is offered in the same entry as *.dsa. How an archive is read is left to
                ' clsDiveSystem.
                FileDialog.Filter = "ObtaVanger (*.dsa;*.zip)|*.dsa;*.zip|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsDiveSystem.ImportFile = FileDialog.FileName
                    clsDiveSystem.CreatePreview()
                    ShowPreview(clsDiveSystem.PreviewList)
                End If

            Case eImportType.Liquivision
                FileDialog.Filter = "Liquivision (*.lvd;*.csv)|*.lvd;*.csv|" & FileDialog.Filter
                FileDialog.Multiselect = True
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    ' Both properties are set: ImportFile gets the first selected file and
                    ' ImportFiles gets the whole selection.
                    clsLiquivision.ImportFile = FileDialog.FileName
                    clsLiquivision.ImportFiles = FileDialog.FileNames
                    clsLiquivision.CreatePreview()
                    ShowPreview(clsLiquivision.PreviewList)
                End If

            Case eImportType.CressiLeonardo
                FileDialog.Filter = "Text Export (*.txt)|*.txt|" & FileDialog.Filter
                FileDialog.Multiselect = True
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' As in the BFT branch, the folder is shown even for a single file, and all
                    ' names go to ImportFiles.
                    txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    clsCressiLeonardo.ImportFiles = FileDialog.FileNames
                    clsCressiLeonardo.CreatePreview()
                    ShowPreview(clsCressiLeonardo.PreviewList)
                End If

            Case eImportType.LogTrak
                FileDialog.Filter = "LogTrak (*.script)|*.script|" & FileDialog.Filter
                ' A fixed script file name is prefilled in clsLogTrak.DefaultPath, with only one
                ' file allowed.
                FileDialog.FileName = "jtrak.script"
                FileDialog.Multiselect = False
                FileDialog.InitialDirectory = clsLogTrak.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsLogTrak.ImportFile = FileDialog.FileName
                    clsLogTrak.CreatePreview()
                    ShowPreview(clsLogTrak.PreviewList)
                End If

            Case eImportType.DivePal
                FileDialog.Filter = "DivePal (*.dvnl;*.xml)|*.dvnl;*.xml|" & FileDialog.Filter
                FileDialog.Multiselect = False
                ' Two extensions are accepted, but the prefilled name is the .dvnl file in
                ' clsDivePal.DefaultPath.
                FileDialog.FileName = "local_logs.dvnl"
                FileDialog.InitialDirectory = clsDivePal.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsDivePal.ImportFile = FileDialog.FileName
                    clsDivePal.CreatePreview()
                    ShowPreview(clsDivePal.PreviewList)
                End If

            Case eImportType.Movescount
                ' Two spreadsheet extensions share one entry. Display follows the
                ' one-file-or-folder rule used by the UDCF branch.
                FileDialog.Filter = "Movescount Excel (*.xlsx;*.xls)|*.xlsx;*.xls|" & FileDialog.Filter
                FileDialog.Multiselect = True
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    If FileDialog.FileNames.Length = 1 Then
                        txtImportFile.Text = FileDialog.FileName
                    Else
                        txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    End If
                    clsMovescount.ImportFiles = FileDialog.FileNames
                    clsMovescount.CreatePreview()
                    ShowPreview(clsMovescount.PreviewList)
                End If

            Case eImportType.Workbench
                FileDialog.Filter = "Workbench (*.log;*.xml)|*.log;*.xml|" & FileDialog.Filter
                FileDialog.Multiselect = True
                ' This branch is multi-select and also starts in the importer's DefaultPath. The
                ' next two branches use the same setup.
                FileDialog.InitialDirectory = clsWorkbench.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    If FileDialog.FileNames.Length = 1 Then
                        txtImportFile.Text = FileDialog.FileName
                    Else
                        txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    End If
                    clsWorkbench.ImportFiles = FileDialog.FileNames
                    clsWorkbench.CreatePreview()
                    ShowPreview(clsWorkbench.PreviewList)
                End If

            Case eImportType.Seabear
                FileDialog.Filter = "Seabear (*.csv)|*.csv|" & FileDialog.Filter
                FileDialog.Multiselect = True
                FileDialog.InitialDirectory = clsSeabear.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    If FileDialog.FileNames.Length = 1 Then
                        txtImportFile.Text = FileDialog.FileName
                    Else
                        txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    End If
                    clsSeabear.ImportFiles = FileDialog.FileNames
                    clsSeabear.CreatePreview()
                    ShowPreview(clsSeabear.PreviewList)
                End If

            Case eImportType.Divesoft
                ' One extension, multi-select, starting in clsDivesoft.DefaultPath, with the same
                ' one-file-or-folder display.
                FileDialog.Filter = "Wetnotes (*.dlf)|*.dlf|" & FileDialog.Filter
                FileDialog.Multiselect = True
                FileDialog.InitialDirectory = clsDivesoft.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    If FileDialog.FileNames.Length = 1 Then
                        txtImportFile.Text = FileDialog.FileName
                    Else
                        txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    End If
                    clsDivesoft.ImportFiles = FileDialog.FileNames
                    clsDivesoft.CreatePreview()
                    ShowPreview(clsDivesoft.PreviewList)
                End If

            Case eImportType.DiversBook
                ' This branch is single-select and uses the same *.sqlite;*.sql pattern as the
                ' next one, but it feeds its own importer.
                FileDialog.Filter = "Divers Book (*.sqlite;*.sql)|*.sqlite;*.sql|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsDiversBook.ImportFile = FileDialog.FileName
                    clsDiversBook.CreatePreview()
                    ShowPreview(clsDiversBook.PreviewList)
                End If

            Case eImportType.DiversDiary
                FileDialog.Filter = "Divers Diary (*.sqlite;*.sql)|*.sqlite;*.sql|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsDiversDiary.ImportFile = FileDialog.FileName
                    clsDiversDiary.CreatePreview()
                    ShowPreview(clsDiversDiary.PreviewList)
                End If

            Case eImportType.Cochran
                FileDialog.Filter = "Cochran (*.can)|*.can|" & FileDialog.Filter
                FileDialog.Multiselect = False
                ' This branch starts in clsCochran.DefaultPath with no prefilled name.
                FileDialog.InitialDirectory = clsCochran.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsCochran.ImportFile = FileDialog.FileName
                    clsCochran.CreatePreview()
                    ShowPreview(clsCochran.PreviewList)
                End If

            Case eImportType.AVManager
                ' This branch is single-select, with no starting folder and no prefilled name.
                FileDialog.Filter = "AV1 Manager (*.bin)|*.bin|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsAVManager.ImportFile = FileDialog.FileName
                    clsAVManager.CreatePreview()
                    ShowPreview(clsAVManager.PreviewList)
                End If

            Case eImportType.Hollis
                FileDialog.Filter = "Hollis (*.pde)|*.pde|" & FileDialog.Filter
                FileDialog.Multiselect = False
                ' Like the Cochran branch, it starts in the importer's DefaultPath without a
                ' prefilled name.
                FileDialog.InitialDirectory = clsHollis.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsHollis.ImportFile = FileDialog.FileName
                    clsHollis.CreatePreview()
                    ShowPreview(clsHollis.PreviewList)
                End If

            Case eImportType.Apecs
                FileDialog.Filter = "APECS (*.csv)|*.csv|" & FileDialog.Filter
                FileDialog.Multiselect = True
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' This branch always shows the folder of the first selected file, even when
                    ' only one is chosen.
                    txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    clsApecs.ImportFiles = FileDialog.FileNames
                    clsApecs.CreatePreview()
                    ShowPreview(clsApecs.PreviewList)
                End If

            Case eImportType.DiverLog
                ' Two extensions are accepted in one entry, and only one file can be chosen.
                FileDialog.Filter = "DiverLog (*.db3;*.bak)|*.db3;*.bak|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsDiverLog.ImportFile = FileDialog.FileName
                    clsDiverLog.CreatePreview()
                    ShowPreview(clsDiverLog.PreviewList)
                End If

            Case eImportType.Garmin
                ' CopyFromMTP is tried first with clsGarmin.ImportFiles. On True, Exit Select
                ' skips the file dialog, and a preview is built only if ImportFiles then holds at
                ' least one name; txtImportFile stays empty on this path. The IsNot Nothing test
                ' comes first, so Length is never read on Nothing.
                If CopyFromMTP(clsGarmin.ImportFiles) = True Then
                    If clsGarmin.ImportFiles IsNot Nothing AndAlso clsGarmin.ImportFiles.Length > 0 Then
                        clsGarmin.CreatePreview()
                        ShowPreview(clsGarmin.PreviewList)
                    End If
                    Exit Select
                Else
                    ' On False, the code falls through to the ordinary multi-select dialog below.
                    ' The filter is added only on this path because the dialog is shown only here.
                    FileDialog.Filter = "Garmin (*.fit)|*.fit|" & FileDialog.Filter
                End If
                FileDialog.Multiselect = True
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    If FileDialog.FileNames.Length = 1 Then
                        txtImportFile.Text = FileDialog.FileName
                    Else
                        txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    End If
                    clsGarmin.ImportFiles = FileDialog.FileNames
                    clsGarmin.CreatePreview()
                    ShowPreview(clsGarmin.PreviewList)
                End If

            Case eImportType.ZObtaVan
                ' This branch is single-select with a plain text filter, and its importer gets one
                ' file.
                FileDialog.Filter = "Z Dive Log (*.txt)|*.txt|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsZObtaVan.ImportFile = FileDialog.FileName
                    clsZObtaVan.CreatePreview()
                    ShowPreview(clsZObtaVan.PreviewList)
                End If

            Case eImportType.VMS
                FileDialog.Filter = "VMS RedBare (*.xml)|*.xml|" & FileDialog.Filter
                FileDialog.Multiselect = True
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' Multi-select, with the one-file-or-folder display used above.
                    If FileDialog.FileNames.Length = 1 Then
                        txtImportFile.Text = FileDialog.FileName
                    Else
                        txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    End If
                    clsVMS.ImportFiles = FileDialog.FileNames
                    clsVMS.CreatePreview()
                    ShowPreview(clsVMS.PreviewList)
                End If

            Case eImportType.Diviac
                ' This branch is single-select, with its own CSV label and importer.
                FileDialog.Filter = "Diviac (*.csv)|*.csv|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsDiviac.ImportFile = FileDialog.FileName
                    clsDiviac.CreatePreview()
                    ShowPreview(clsDiviac.PreviewList)
                End If

            Case eImportType.Paralenz
                FileDialog.Filter = "Paralenz (*.csv)|*.csv|" & FileDialog.Filter
                FileDialog.Multiselect = True
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    ' Same display rule as the UDCF branch, with the whole selection passed to
                    ' ImportFiles.
                    If FileDialog.FileNames.Length = 1 Then
                        txtImportFile.Text = FileDialog.FileName
                    Else
                        txtImportFile.Text = Tools.File.AddBackSlash(Tools.File.PathOnly(FileDialog.FileName))
                    End If
                    clsParalenz.ImportFiles = FileDialog.FileNames
                    clsParalenz.CreatePreview()
                    ShowPreview(clsParalenz.PreviewList)
                End If

            Case eImportType.SeacSync
                FileDialog.Filter = "SeacSync (*.db)|*.db|" & FileDialog.Filter
                ' A fixed database name is prefilled in clsSeacSync.DefaultPath.
                FileDialog.FileName = "divesDB.db"
                FileDialog.Multiselect = False
                FileDialog.InitialDirectory = clsSeacSync.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsSeacSync.ImportFile = FileDialog.FileName
                    clsSeacSync.CreatePreview()
                    ShowPreview(clsSeacSync.PreviewList)
                End If

            Case eImportType.CressiUCI
                FileDialog.Filter = "Cressi UCI (*.db)|*.db|" & FileDialog.Filter
                ' A fixed database name is prefilled in clsCressiUCI.DefaultPath, and only one
                ' file may be chosen.
                FileDialog.FileName = "dati.db"
                FileDialog.Multiselect = False
                FileDialog.InitialDirectory = clsCressiUCI.DefaultPath
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsCressiUCI.ImportFile = FileDialog.FileName
                    clsCressiUCI.CreatePreview()
                    ShowPreview(clsCressiUCI.PreviewList)
                End If

            Case eImportType.DiveMate
                ' This is the last branch. It is single-select and accepts either of two
                ' extensions through one entry.
                FileDialog.Filter = "DiveMate (*.ddb;*.sql)|*.ddb;*.sql|" & FileDialog.Filter
                FileDialog.Multiselect = False
                If FileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    txtImportFile.Text = FileDialog.FileName
                    clsDiveMate.ImportFile = FileDialog.FileName
                    clsDiveMate.CreatePreview()
                    ShowPreview(clsDiveMate.PreviewList)
                End If

        End Select

    End Sub

End Class
End Namespace
