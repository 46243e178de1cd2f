' Starts the chosen dive-log import on a background worker, after copying the dialog's options
' onto the importer object for the selected format. StartImport first stores the next free Logbook
' ID in the static ImportBase.NextID and then switches on m_ImportType. Each branch sets its
' format-specific options, the preview rows the user picked (GetSelectedIndices) and
' LogDB.DBTable. It then passes that importer to BWorker.RunWorkerAsync as its argument. The
' importer objects, m_ImportType, BWorker and LogDB are not created here, so they must exist
' before this runs. After the switch, the form's DBSet and DBAdapt are pointed at LogDB's data set
' and data adapter.
Imports System.IO.Compression
Imports Ionic.Zip
Imports Alrevo.Import

Namespace Alrevo

    Partial Public Class frmImport
        Inherits System.Windows.Window


        ''' <summary>
        ''' Runs on the UI thread, because it reads WPF controls directly, and returns as soon as
        ''' the worker has been started, not when the import ends. BackgroundWorker.RunWorkerAsync
        ''' throws InvalidOperationException if BWorker is still busy, so this must not be called
        ''' again while an earlier import is running. The importer objects are reused rather than
        ''' built here, so any option a branch does not assign keeps whatever value that object
        ''' already held.
        ''' </summary>
        Private Sub StartImport()

            ' NextID is shared on the base type, not on the selected importer, so it is set once
            ' before the Select. That way it is in place whichever branch runs, and before any
            ' worker thread starts.
            Alrevo.Import.ImportBase.NextID = LogDB.GetNextID("Logbook")

            ' There is no Case Else. A value of m_ImportType that is not listed starts no worker,
            ' yet NextID above and DBSet and DBAdapt below are still assigned.
            Select Case m_ImportType

                Case eImportType.DataTrak

                    ' IsChecked is a nullable Boolean in WPF. The checkbox's state is copied as-is
                    ' into the importer.
                    clsDataTrak.SplitLocation = chkSplit.IsChecked
                    clsDataTrak.SplitSeperator = txtSep.Text
                    ' This is a two-way mapping. Only the country option gives LocationToCountry;
                    ' any other state, including no option checked, gives LocationToCity.
                    If optLocToCountry.IsChecked Then clsDataTrak.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else clsDataTrak.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    ' GetSelectedIndices is called inside each branch, so the selection is read at
                    ' the moment the import starts. Rows the user deselects in the preview are
                    ' taken from this list.
                    clsDataTrak.PreviewListSel = GetSelectedIndices()
                    ' Every branch hands over the same LogDB.DBTable object, so all formats are
                    ' given one shared table from LogDB.
                    clsDataTrak.DiveTable = LogDB.DBTable
                    ' The importer is passed as the worker argument, so the DoWork handler
                    ' receives it as e.Argument. It is the last call in each branch because DoWork
                    ' runs on another thread; option values assigned after this call could be read
                    ' too late or in the middle of the import.
                    BWorker.RunWorkerAsync(clsDataTrak)


                ' SmartTrak gets a separator but no SplitLocation value here, so that flag stays
                ' as it already was on clsSmartTrak.
                Case eImportType.SmartTrak
                    clsSmartTrak.SplitSeperator = txtSep.Text
                    If optLocToCountry.IsChecked Then clsSmartTrak.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else clsSmartTrak.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    clsSmartTrak.PreviewListSel = GetSelectedIndices()
                    clsSmartTrak.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsSmartTrak)

                Case eImportType.Suunto1
                    ' The Suunto1 and Suunto2 formats take their location options from the
                    ' LocationSelector1 control rather than from chkSplit, txtSep and the location
                    ' option buttons used by other formats.
                    clsSuunto1.SplitSeperator = LocationSelector1.txtSep.Text
                    clsSuunto1.SplitLoc1 = LocationSelector1.chkLoc1.IsChecked
                    clsSuunto1.SplitLoc2 = LocationSelector1.chkLoc2.IsChecked
                    ' SelectedIndex is -1 when nothing is chosen in a combo box, so each LocSel
                    ' value can be -1 as well as a valid item position.
                    clsSuunto1.LocSel1 = LocationSelector1.cmbLocSel1.SelectedIndex
                    clsSuunto1.LocSel2 = LocationSelector1.cmbLocSel2.SelectedIndex
                    clsSuunto1.LocSel3 = LocationSelector1.cmbLocSel3.SelectedIndex
                    clsSuunto1.LocSel4 = LocationSelector1.cmbLocSel4.SelectedIndex
                    clsSuunto1.PreviewListSel = GetSelectedIndices()
                    clsSuunto1.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsSuunto1)

                Case eImportType.Suunto2
                    clsSuunto2.SplitSeperator = LocationSelector1.txtSep.Text
                    clsSuunto2.SplitLoc1 = LocationSelector1.chkLoc1.IsChecked
                    clsSuunto2.SplitLoc2 = LocationSelector1.chkLoc2.IsChecked
                    clsSuunto2.LocSel1 = LocationSelector1.cmbLocSel1.SelectedIndex
                    clsSuunto2.LocSel2 = LocationSelector1.cmbLocSel2.SelectedIndex
                    clsSuunto2.LocSel3 = LocationSelector1.cmbLocSel3.SelectedIndex
                    clsSuunto2.LocSel4 = LocationSelector1.cmbLocSel4.SelectedIndex
                    clsSuunto2.PreviewListSel = GetSelectedIndices()
                    clsSuunto2.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsSuunto2)

                Case eImportType.Suunto4
                    ' For Suunto4, the two generic checkboxes chkSuunto1 and chkSuunto2 decide
                    ' whether bookmarks and warnings are imported.
                    clsSuunto4.ImportBookmarks = chkSuunto1.IsChecked
                    clsSuunto4.ImportWarnings = chkSuunto2.IsChecked
                    clsSuunto4.PreviewListSel = GetSelectedIndices()
                    clsSuunto4.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsSuunto4)


                Case eImportType.Oceanlog1
                    ' chkOceanlog1 is a format-specific checkbox whose state is copied into the
                    ' importer's DivetypeToComments flag.
                    clsOceanlog1.DivetypeToComments = chkOceanlog1.IsChecked
                    clsOceanlog1.SplitLocation = chkSplit.IsChecked
                    clsOceanlog1.SplitSeperator = txtSep.Text
                    ' Single-line nested Ifs check three options in order: country, then city,
                    ' then place. If none of the three is checked, no assignment happens and
                    ' LocationAssignment keeps its previous value. For example, with only
                    ' optLocToPlace checked, the first two tests are false and the third sets
                    ' LocationToPlace.
                    If optLocToCountry.IsChecked Then clsOceanlog1.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else If optLocToCity.IsChecked Then clsOceanlog1.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity Else If optLocToPlace.IsChecked Then clsOceanlog1.LocationAssignment = ImportBase.eLocationAssignment.LocationToPlace
                    clsOceanlog1.PreviewListSel = GetSelectedIndices()
                    clsOceanlog1.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsOceanlog1)

                Case eImportType.Oceanlog2
                    ' chkOceanlog2 is copied into the SumWeight flag for this format only.
                    clsOceanlog2.SumWeight = chkOceanlog2.IsChecked
                    clsOceanlog2.SplitLocation = chkSplit.IsChecked
                    clsOceanlog2.SplitSeperator = txtSep.Text
                    ' Only country and city are tested here. With optLocToPlace checked, neither
                    ' test is true, so LocationAssignment stays unchanged rather than becoming
                    ' LocationToPlace or LocationToCity.
                    If optLocToCountry.IsChecked Then clsOceanlog2.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else If optLocToCity.IsChecked Then clsOceanlog2.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    clsOceanlog2.PreviewListSel = GetSelectedIndices()
                    clsOceanlog2.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsOceanlog2)

                Case eImportType.DiveOrganizer
                    ' DiveOrganizer receives only the preview selection and the table; it has no
                    ' location or unit options in this dialog.
                    clsDiveOrganizer.PreviewListSel = GetSelectedIndices()
                    clsDiveOrganizer.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDiveOrganizer)

                Case eImportType.IrisDrak
                    clsIrisDrak.SplitLocation = chkSplit.IsChecked
                    clsIrisDrak.SplitSeperator = txtSep.Text
                    ' The block form has the same effect as the single-line chain used for
                    ' Oceanlog1. If none of the three options is checked, LocationAssignment keeps
                    ' its earlier value. Comparing with "= True" treats an unset (Nothing)
                    ' IsChecked as false.
                    If optLocToCountry.IsChecked = True Then
                        clsIrisDrak.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry
                    ElseIf optLocToCity.IsChecked = True Then
                        clsIrisDrak.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    ElseIf optLocToPlace.IsChecked = True Then
                        clsIrisDrak.LocationAssignment = ImportBase.eLocationAssignment.LocationToPlace
                    End If
                    clsIrisDrak.PreviewListSel = GetSelectedIndices()
                    clsIrisDrak.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsIrisDrak)

                Case eImportType.DCDS2000
                    clsDCDS2000.SplitLocation = chkSplit.IsChecked
                    clsDCDS2000.SplitSeperator = txtSep.Text
                    ' Same three-way choice as IrisDrak, applied to the DCDS2000 importer.
                    If optLocToCountry.IsChecked = True Then
                        clsDCDS2000.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry
                    ElseIf optLocToCity.IsChecked = True Then
                        clsDCDS2000.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    ElseIf optLocToPlace.IsChecked = True Then
                        clsDCDS2000.LocationAssignment = ImportBase.eLocationAssignment.LocationToPlace
                    End If
                    clsDCDS2000.PreviewListSel = GetSelectedIndices()
                    clsDCDS2000.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDCDS2000)

                Case eImportType.DCDS21
                    clsDCDS21.SplitLocation = chkSplit.IsChecked
                    clsDCDS21.SplitSeperator = txtSep.Text
                    ' Same three-way choice again, for DCDS21. A change to the location options
                    ' has to be made in each of these blocks separately.
                    If optLocToCountry.IsChecked = True Then
                        clsDCDS21.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry
                    ElseIf optLocToCity.IsChecked = True Then
                        clsDCDS21.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    ElseIf optLocToPlace.IsChecked = True Then
                        clsDCDS21.LocationAssignment = ImportBase.eLocationAssignment.LocationToPlace
                    End If
                    clsDCDS21.PreviewListSel = GetSelectedIndices()
                    clsDCDS21.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDCDS21)

                Case eImportType.BFT
                    ' BFT, HSExplorer, UDCF, UDDF and several other formats below only need the
                    ' shared preview selection and table.
                    clsBFT.PreviewListSel = GetSelectedIndices()
                    clsBFT.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsBFT)

                Case eImportType.HSExplorer
                    clsHSExplorer.PreviewListSel = GetSelectedIndices()
                    clsHSExplorer.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsHSExplorer)

                Case eImportType.SeikoPCLogBook
                    ' Units come from the optImperial button. Any state other than checked is
                    ' passed through as IsChecked reports it.
                    clsSeikoPLB.ImperialUnits = optImperial.IsChecked
                    clsSeikoPLB.PreviewListSel = GetSelectedIndices()
                    clsSeikoPLB.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsSeikoPLB)

                Case eImportType.UDCF
                    clsUDCF.PreviewListSel = GetSelectedIndices()
                    clsUDCF.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsUDCF)

                Case eImportType.UDDF
                    clsUDDF.PreviewListSel = GetSelectedIndices()
                    clsUDDF.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsUDDF)

                ' One Case covers both VPlanner variants, because they share the clsVPlanner
                ' importer and differ only in FileFormat.
                Case eImportType.VPlannerSW, eImportType.VPlannerX1
                    ' The Case line guarantees that m_ImportType is one of the two values, so
                    ' exactly one of these branches sets FileFormat.
                    If m_ImportType = eImportType.VPlannerX1 Then
                        clsVPlanner.FileFormat = VPlanner.eFileFormat.X1
                    ElseIf m_ImportType = eImportType.VPlannerSW Then
                        clsVPlanner.FileFormat = VPlanner.eFileFormat.Shearwater
                    End If
                    ' Comparing with "= True" means both unchecked and Nothing select Metric. For
                    ' example, IsChecked = Nothing gives a false condition, so FileUnit becomes
                    ' Metric.
                    If optImperial.IsChecked = True Then
                        clsVPlanner.FileUnit = VPlanner.eFileUnit.Imperial
                    Else
                        clsVPlanner.FileUnit = VPlanner.eFileUnit.Metric
                    End If
                    clsVPlanner.PreviewListSel = GetSelectedIndices()
                    clsVPlanner.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsVPlanner)

                Case eImportType.APD
                    clsAPD.PreviewListSel = GetSelectedIndices()
                    clsAPD.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsAPD)

                Case eImportType.DAN
                    ' This is fixed to True on every DAN import; no dialog control affects it.
                    clsDAN.SuppressWarnDeco = True
                    clsDAN.PreviewListSel = GetSelectedIndices()
                    clsDAN.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDAN)

                Case eImportType.SQLite
                    clsSQLite.PreviewListSel = GetSelectedIndices()
                    clsSQLite.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsSQLite)

                Case eImportType.DiveRite
                    clsDiveRite.PreviewListSel = GetSelectedIndices()
                    clsDiveRite.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDiveRite)

                Case eImportType.MacDive
                    clsMacDive.PreviewListSel = GetSelectedIndices()
                    clsMacDive.DiveTable = LogDB.DBTable
                    ' KeepDiveNumbers is set after DiveTable here. The order among the assignments
                    ' does not matter; they only need to come before RunWorkerAsync.
                    clsMacDive.KeepDiveNumbers = chkKeepDiveNumbers.IsChecked
                    BWorker.RunWorkerAsync(clsMacDive)

                Case eImportType.Subsurface
                    clsSubsurface.PreviewListSel = GetSelectedIndices()
                    clsSubsurface.DiveTable = LogDB.DBTable
                    ' Subsurface combines KeepDiveNumbers with the location-splitting options.
                    clsSubsurface.KeepDiveNumbers = chkKeepDiveNumbers.IsChecked
                    clsSubsurface.SplitLocation = chkSplit.IsChecked
                    clsSubsurface.SplitSeperator = txtSep.Text
                    ' Three-way single-line chain as for Oceanlog1. If no location option is
                    ' checked, the importer's previous LocationAssignment remains.
                    If optLocToCountry.IsChecked Then clsSubsurface.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else If optLocToCity.IsChecked Then clsSubsurface.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity Else If optLocToPlace.IsChecked Then clsSubsurface.LocationAssignment = ImportBase.eLocationAssignment.LocationToPlace
                    BWorker.RunWorkerAsync(clsSubsurface)


                Case eImportType.ReefLog
                    clsReefLog.SplitLocation = chkSplit.IsChecked
                    clsReefLog.SplitSeperator = txtSep.Text
                    ' Two-way mapping: anything but country becomes LocationToCity, including when
                    ' optLocToPlace is checked.
                    If optLocToCountry.IsChecked Then clsReefLog.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else clsReefLog.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    clsReefLog.PreviewListSel = GetSelectedIndices()
                    clsReefLog.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsReefLog)


                Case eImportType.SeikoObtaVanBook
                    ' The Seiko importer in this branch is clsSeikoDLB, which is different from
                    ' the clsSeikoPLB object used for SeikoPCLogBook above.
                    clsSeikoDLB.PreviewListSel = GetSelectedIndices()
                    clsSeikoDLB.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsSeikoDLB)


                Case eImportType.ProDive
                    clsProDive.SplitLocation = chkSplit.IsChecked
                    clsProDive.SplitSeperator = txtSep.Text
                    ' Three-way location choice; ProDive is also one of the formats that takes
                    ' ImperialUnits.
                    If optLocToCountry.IsChecked Then clsProDive.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else If optLocToCity.IsChecked Then clsProDive.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity Else If optLocToPlace.IsChecked Then clsProDive.LocationAssignment = ImportBase.eLocationAssignment.LocationToPlace
                    clsProDive.ImperialUnits = optImperial.IsChecked
                    clsProDive.PreviewListSel = GetSelectedIndices()
                    clsProDive.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsProDive)

                Case eImportType.SensusManager
                    ' SensusManager takes only the unit choice besides the common settings.
                    clsSensusManager.ImperialUnits = optImperial.IsChecked
                    clsSensusManager.PreviewListSel = GetSelectedIndices()
                    clsSensusManager.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsSensusManager)

                Case eImportType.Citizen
                    clsCitizen.ImperialUnits = optImperial.IsChecked
                    clsCitizen.SplitLocation = chkSplit.IsChecked
                    clsCitizen.SplitSeperator = txtSep.Text
                    ' Citizen combines units with the two-way country-or-city mapping, so
                    ' optLocToPlace also ends up as LocationToCity.
                    If optLocToCountry.IsChecked Then clsCitizen.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else clsCitizen.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    clsCitizen.PreviewListSel = GetSelectedIndices()
                    clsCitizen.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsCitizen)


                Case eImportType.Shearwater
                    clsShearwater.SplitLocation = chkSplit.IsChecked
                    clsShearwater.SplitSeperator = txtSep.Text
                    ' Two-way mapping, followed by the unit choice for Shearwater files; this is a
                    ' separate importer from clsVPlanner's Shearwater format.
                    If optLocToCountry.IsChecked Then clsShearwater.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else clsShearwater.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    clsShearwater.ImperialUnits = optImperial.IsChecked
                    clsShearwater.PreviewListSel = GetSelectedIndices()
                    clsShearwater.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsShearwater)

                Case eImportType.SharkPoint
                    ' SharkPoint takes only the unit choice besides the common settings.
                    clsSharkPoint.ImperialUnits = optImperial.IsChecked
                    clsSharkPoint.PreviewListSel = GetSelectedIndices()
                    clsSharkPoint.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsSharkPoint)

                Case eImportType.Poseidon
                    clsPoseidon.PreviewListSel = GetSelectedIndices()
                    clsPoseidon.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsPoseidon)

                Case eImportType.JObtaVan
                    clsJObtaVan.PreviewListSel = GetSelectedIndices()
                    clsJObtaVan.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsJObtaVan)

                Case eImportType.SeaWolff
                    clsSeaWolff.PreviewListSel = GetSelectedIndices()
                    clsSeaWolff.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsSeaWolff)

                Case eImportType.Android
                    clsAndroid.PreviewListSel = GetSelectedIndices()
                    clsAndroid.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsAndroid)

                Case eImportType.DiveAssistant
                    clsDiveAssistant.SplitLocation = chkSplit.IsChecked
                    clsDiveAssistant.SplitSeperator = txtSep.Text
                    ' DiveAssistant, Atomic, AquaObtaVan, Liquivision and ZObtaVan all use this
                    ' same two-way country-or-city mapping.
                    If optLocToCountry.IsChecked Then clsDiveAssistant.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else clsDiveAssistant.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    clsDiveAssistant.PreviewListSel = GetSelectedIndices()
                    clsDiveAssistant.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDiveAssistant)

                Case eImportType.Atomic
                    clsAtomic.SplitLocation = chkSplit.IsChecked
                    clsAtomic.SplitSeperator = txtSep.Text
                    If optLocToCountry.IsChecked Then clsAtomic.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else clsAtomic.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    clsAtomic.PreviewListSel = GetSelectedIndices()
                    clsAtomic.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsAtomic)

                Case eImportType.AquaObtaVan
                    clsAquaObtaVan.SplitLocation = chkSplit.IsChecked
                    clsAquaObtaVan.SplitSeperator = txtSep.Text
                    If optLocToCountry.IsChecked Then clsAquaObtaVan.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else clsAquaObtaVan.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    clsAquaObtaVan.PreviewListSel = GetSelectedIndices()
                    clsAquaObtaVan.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsAquaObtaVan)


                Case eImportType.Uemis
                    clsUemis.PreviewListSel = GetSelectedIndices()
                    clsUemis.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsUemis)

                Case eImportType.DiveSystem
                    clsDiveSystem.PreviewListSel = GetSelectedIndices()
                    clsDiveSystem.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDiveSystem)

                Case eImportType.Liquivision
                    clsLiquivision.SplitLocation = chkSplit.IsChecked
                    clsLiquivision.SplitSeperator = txtSep.Text
                    If optLocToCountry.IsChecked Then clsLiquivision.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else clsLiquivision.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    clsLiquivision.PreviewListSel = GetSelectedIndices()
                    clsLiquivision.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsLiquivision)


                Case eImportType.CressiLeonardo
                    clsCressiLeonardo.SplitLocation = chkSplit.IsChecked
                    clsCressiLeonardo.SplitSeperator = txtSep.Text
                    ' Only country and city are tested, so a checked optLocToPlace leaves the
                    ' previous LocationAssignment in place.
                    If optLocToCountry.IsChecked Then clsCressiLeonardo.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else If optLocToCity.IsChecked Then clsCressiLeonardo.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    clsCressiLeonardo.PreviewListSel = GetSelectedIndices()
                    clsCressiLeonardo.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsCressiLeonardo)

                Case eImportType.LogTrak
                    ' Like SmartTrak, LogTrak gets a separator without a SplitLocation value. The
                    ' LocationAssignment here is the two-way form that falls back to city.
                    clsLogTrak.SplitSeperator = txtSep.Text
                    If optLocToCountry.IsChecked Then clsLogTrak.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else clsLogTrak.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    clsLogTrak.PreviewListSel = GetSelectedIndices()
                    clsLogTrak.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsLogTrak)

                Case eImportType.DivePal
                    clsDivePal.PreviewListSel = GetSelectedIndices()
                    clsDivePal.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDivePal)

                Case eImportType.Movescount
                    clsMovescount.PreviewListSel = GetSelectedIndices()
                    clsMovescount.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsMovescount)

                Case eImportType.Workbench
                    clsWorkbench.PreviewListSel = GetSelectedIndices()
                    clsWorkbench.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsWorkbench)

                Case eImportType.Seabear
                    clsSeabear.PreviewListSel = GetSelectedIndices()
                    clsSeabear.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsSeabear)

                Case eImportType.Divesoft
                    ' chkPlace1 controls whether the start position is imported for Divesoft. The
                    ' same checkbox drives Garmin's start position below.
                    clsDivesoft.ImportStartPos = chkPlace1.IsChecked
                    clsDivesoft.PreviewListSel = GetSelectedIndices()
                    clsDivesoft.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDivesoft)

                Case eImportType.DiversBook
                    clsDiversBook.PreviewListSel = GetSelectedIndices()
                    clsDiversBook.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDiversBook)

                Case eImportType.DiversDiary
                    clsDiversDiary.PreviewListSel = GetSelectedIndices()
                    clsDiversDiary.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDiversDiary)

                Case eImportType.Cochran
                    clsCochran.PreviewListSel = GetSelectedIndices()
                    clsCochran.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsCochran)

                Case eImportType.AVManager
                    clsAVManager.PreviewListSel = GetSelectedIndices()
                    clsAVManager.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsAVManager)

                Case eImportType.Hollis
                    clsHollis.PreviewListSel = GetSelectedIndices()
                    clsHollis.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsHollis)

                Case eImportType.Apecs
                    clsApecs.PreviewListSel = GetSelectedIndices()
                    clsApecs.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsApecs)

                Case eImportType.DiverLog
                    clsDiverLog.SplitLocation = chkSplit.IsChecked
                    clsDiverLog.SplitSeperator = txtSep.Text
                    ' Two-way nested test: a checked optLocToPlace, or no option checked, leaves
                    ' the earlier value.
                    If optLocToCountry.IsChecked Then clsDiverLog.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else If optLocToCity.IsChecked Then clsDiverLog.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    clsDiverLog.PreviewListSel = GetSelectedIndices()
                    clsDiverLog.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDiverLog)

                Case eImportType.Garmin
                    ' For Garmin, chkPlace1 and chkPlace2 map to importing the start and end
                    ' positions respectively.
                    clsGarmin.ImportStartPos = chkPlace1.IsChecked
                    clsGarmin.ImportEndPos = chkPlace2.IsChecked
                    clsGarmin.PreviewListSel = GetSelectedIndices()
                    clsGarmin.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsGarmin)

                Case eImportType.ZObtaVan
                    clsZObtaVan.SplitLocation = chkSplit.IsChecked
                    clsZObtaVan.SplitSeperator = txtSep.Text
                    If optLocToCountry.IsChecked Then clsZObtaVan.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry Else clsZObtaVan.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    clsZObtaVan.PreviewListSel = GetSelectedIndices()
                    clsZObtaVan.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsZObtaVan)

                Case eImportType.VMS
                    clsVMS.PreviewListSel = GetSelectedIndices()
                    clsVMS.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsVMS)


                Case eImportType.Diviac
                    ' Diviac sets units first, then location splitting. Order is irrelevant as
                    ' long as everything is assigned before the worker starts.
                    clsDiviac.ImperialUnits = optImperial.IsChecked
                    clsDiviac.SplitLocation = chkSplit.IsChecked
                    clsDiviac.SplitSeperator = txtSep.Text
                    ' Block form with only two options. If neither is checked, for example when
                    ' optLocToPlace is selected, LocationAssignment is not changed.
                    If optLocToCountry.IsChecked Then
                        clsDiviac.LocationAssignment = ImportBase.eLocationAssignment.LocationToCountry
                    ElseIf optLocToCity.IsChecked Then
                        clsDiviac.LocationAssignment = ImportBase.eLocationAssignment.LocationToCity
                    End If
                    clsDiviac.PreviewListSel = GetSelectedIndices()
                    clsDiviac.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDiviac)

                Case eImportType.Paralenz
                    clsParalenz.PreviewListSel = GetSelectedIndices()
                    clsParalenz.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsParalenz)

                Case eImportType.SeacSync
                    clsSeacSync.PreviewListSel = GetSelectedIndices()
                    clsSeacSync.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsSeacSync)

                Case eImportType.CressiUCI
                    clsCressiUCI.PreviewListSel = GetSelectedIndices()
                    clsCressiUCI.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsCressiUCI)

                Case eImportType.DiveMate
                    ' This is fixed to False for every DiveMate import, whatever the dialog shows.
                    clsDiveMate.AutoMerge = False
                    clsDiveMate.PreviewListSel = GetSelectedIndices()
                    clsDiveMate.DiveTable = LogDB.DBTable
                    BWorker.RunWorkerAsync(clsDiveMate)


            End Select

            ' These run right after RunWorkerAsync returns, while the import may already be
            ' running on the worker thread. They also run when no Case matched.
            DBSet = LogDB.DBDataSet
            ' DBAdapt receives LogDB's OLE DB data adapter alongside the data set. Code that uses
            ' DBSet and DBAdapt later relies on both being assigned here.
            DBAdapt = LogDB.DBDataAdapterOle

        End Sub


    End Class


End Namespace
