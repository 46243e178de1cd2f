' Handles the main window's menu, toolbar and sidebar commands, mostly by routing clicks to
' handlers and helpers defined elsewhere in the partial frmMain class. The sync, web and details
' split buttons share one pattern. The drop-down choice is stored in the button's Tag and in the
' Mainwindow settings. An Update...Button routine turns that Tag into an icon and a tooltip and,
' when asked, calls the matching menu handler. The hide handler writes sidebar state "2", and
' InitSidebar reads it back to replay the min or hide handler. The welcome center dialog is filled
' from the history menu, and its result is dispatched to the same handlers the menus use.
Imports System.Windows
Imports System.Windows.Controls
Imports Alrevo.Common
Imports Alrevo.Controls
Imports Alrevo.Data
Imports Alrevo.Tools
Imports Language

Namespace Alrevo
Partial Public Class frmMain
    Inherits System.Windows.Window

#Region "Menu Handler"
    ''' <summary>
    ''' Serves the main menu and both context menus, so Hide is checked and Show and Min are cleared
    ''' in all three sets. Sender and e are not used, which lets InitSidebar call it with Nothing
    ''' for both.
    ''' </summary>
    Private Sub mnuSidebarHide_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuSidebarHide.Click, cmnuSidebarHide2.Click, cmnuSidebarHide.Click

        ' Animates the first grid column from its current width down to 0, taking the sidebar
        ' column out of the layout.
        AnimateGrid(grdMain.ColumnDefinitions(0).Width.Value, 0.0, grdMain.ColumnDefinitions(0))

        brdSidebar1.Visibility = Windows.Visibility.Collapsed
        brdSidebar2.Visibility = Windows.Visibility.Collapsed

        mnuSidebarShow.IsChecked = False
        mnuSidebarMin.IsChecked = False
        mnuSidebarHide.IsChecked = True

        cmnuSidebarShow.IsChecked = False
        cmnuSidebarMin.IsChecked = False
        cmnuSidebarHide.IsChecked = True

        cmnuSidebarShow2.IsChecked = False
        cmnuSidebarMin2.IsChecked = False
        cmnuSidebarHide2.IsChecked = True

        ' Stored state 2 means hidden. InitSidebar reads this key on start and calls this handler
        ' again for value 2.
        Settings.SaveString("Sidebar", "State", "2")

    End Sub
    Private Sub mnuWindowClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuWindowClose.Click

        CloseAllForms(True)

    End Sub
    Private Sub mnuWindowReset_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuWindowReset.Click

        ' Removes every stored entry in the WindowSizes section. Sizes already applied to windows
        ' that are open now are not changed here.
        Settings.DeleteAll("WindowSizes")

    End Sub
    Private Sub mnuWelcomeCenter_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuWelcomecenter.Click

        OpenWelcomeCenter()

    End Sub
    ''' <summary>
    ''' Builds the welcome center dialog and fills its recent-logbook links from the history menu.
    ''' It then shows the dialog modally and runs the action the dialog reports.
    ''' </summary>
    Private Sub OpenWelcomeCenter()

        Dim frmTemp                   As New frmWelcomeCenter()
        Dim intCount                  As Integer = 1

        frmTemp.Owner = Me

        ' History item i fills the label named lnkLogFile i, counting from 1. The item's Header
        ' becomes the link text and its Tag, a file path, becomes the link target.
        For Each aMenuItem As MenuItem In mnuHistory.Items

            Dim aLabel As LinkLabel = frmTemp.FindName("lnkLogFile" & intCount.ToString())

            ' Entries whose file no longer exists are collapsed rather than removed, and the
            ' counter still advances, so each label keeps the position of its history item. For
            ' example, if item 2's file is missing, lnkLogFile2 is hidden and item 3 still fills
            ' lnkLogFile3.
            If System.IO.File.Exists(aMenuItem.Tag) Then
                aLabel.Text = aMenuItem.Header
                aLabel.Tag = aMenuItem.Tag
                aLabel.Visibility = Windows.Visibility.Visible
            Else
                aLabel.Visibility = Windows.Visibility.Collapsed
            End If
            intCount = intCount + 1

        Next

        ' The dialog is shown only when FormIsOpen reports it is not already open.
        If SystemTools.FormIsOpen(frmTemp) = False Then

            ' ShowDialog returns True only when the dialog sets DialogResult to True. A False or
            ' Nothing result skips the whole dispatch.
            If frmTemp.ShowDialog() = True Then

                Select Case frmTemp.Result
                    ' Closed needs no follow-up action.
                    Case frmWelcomeCenter.eResult.Closed

                    Case frmWelcomeCenter.eResult.OpenLogbook
                        mnuLogbookOpen_Click(mnuLogbookOpen, Nothing)
                    Case frmWelcomeCenter.eResult.OpenLogbookFile
                        OpenLogFile()
                    Case frmWelcomeCenter.eResult.NewDive
                        OpenLogbookWindow(-2)
                    Case frmWelcomeCenter.eResult.Configure
                        OpenSettingsForm(frmSettings.eListIndex.Units)
                    Case frmWelcomeCenter.eResult.ShowLogbook
                        OpenLogbookWindow()
                    Case frmWelcomeCenter.eResult.Website
                        ' Reuses the menu handlers by passing the menu item as sender, so they
                        ' behave as if that menu entry was clicked. mnuWebsite_Click picks its URL
                        ' from the sender's name, so the support and order cases pass their own
                        ' items.
                        mnuWebsite_Click(mnuWebsite, Nothing)
                    Case frmWelcomeCenter.eResult.SupportCenter
                        mnuWebsite_Click(mnuSupport, Nothing)
                    Case frmWelcomeCenter.eResult.Order
                        mnuWebsite_Click(mnuOrder, Nothing)
                    Case frmWelcomeCenter.eResult.Equipment
                        ' ResultID selects the equipment entry chosen in the dialog. The toolbar
                        ' equipment button opens the same window without an ID.
                        OpenDetailsWindow(Me, frmDetails.eDataType.Equipment, frmTemp.ResultID)
                End Select

            End If

        End If

    End Sub
    ''' <summary>
    ''' Opens the local PDF manual if it is present in the documents folder; otherwise it starts the
    ''' manual download instead.
    ''' </summary>
    Private Sub mnuReportManual_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuReportManual.Click

        Dim aDocPath As String = AppDocumentsPath & "Designer.pdf"

        If System.IO.File.Exists(aDocPath) Then
            File.OpenFile(aDocPath)
        Else
            clsUpdate.DownloadManual()
        End If

    End Sub
    ''' <summary>
    ''' Has no Handles clause and is called directly with a MenuItem as sender. The sender's Name
    ''' picks which redirect ID is resolved, and a sender that is not a MenuItem makes DirectCast
    ''' throw.
    ''' </summary>
    Private Sub mnuWebsite_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)

        Dim aURL As String

        Select Case DirectCast(sender, MenuItem).Name
            Case "mnuWebsite"
                ' The website, support, order and privacy entries each have one redirect ID for
                ' German and one for all other languages, chosen from the selected UI language.
                ' The remaining entries use a single ID for every language.
                If lngDLL.SelectedLanguage = Global.Alrevo.Language.eLanguages.German Then
                    aURL = Tools.Web.GetRedirectURL(106)
                Else
                    aURL = Tools.Web.GetRedirectURL(107)
                End If
            Case "mnuForum"
                aURL = Tools.Web.GetRedirectURL(114)
            Case "mnuSupport"
                If lngDLL.SelectedLanguage = Global.Alrevo.Language.eLanguages.German Then
                    aURL = Tools.Web.GetRedirectURL(118)
                Else
                    aURL = Tools.Web.GetRedirectURL(119)
                End If
            Case "mnuOrder"
                If lngDLL.SelectedLanguage = Global.Alrevo.Language.eLanguages.German Then
                    aURL = Tools.Web.GetRedirectURL(104)
                Else
                    aURL = Tools.Web.GetRedirectURL(105)
                End If
            Case "mnuPrivacy"
                If lngDLL.SelectedLanguage = Global.Alrevo.Language.eLanguages.German Then
                    aURL = Tools.Web.GetRedirectURL(147)
                Else
                    aURL = Tools.Web.GetRedirectURL(148)
                End If
            Case "mnuBlog"
                aURL = Tools.Web.GetRedirectURL(151)
            Case "mnuFacebook"
                aURL = Tools.Web.GetRedirectURL(152)
            Case "mnuTwitter"
                aURL = Tools.Web.GetRedirectURL(153)

            Case "mnuTOC"
                aURL = Tools.Web.GetRedirectURL(155)

            ' Any menu name not listed above falls back to the base URL from GetAlreVoURL.
            Case Else
                aURL = Tools.Web.GetAlreVoURL()
        End Select

        Tools.Web.OpenWebsite(aURL)

    End Sub
    Private Sub mnuRegister_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuRegister.Click

        OpenRegForm()

    End Sub
    Private Sub mnuUpdate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuUpdate.Click

        clsUpdate.DownloadVersionInfoAsync(True)

    End Sub
    Private Sub mnuInfo_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mnuInfo.Click

        Dim frmTemp As New frmInfo

        frmTemp.Owner = Me
        frmTemp.ShowDialog()

    End Sub
    Private Sub OpenRegForm()

        Dim frmTemp As New frmReg

        frmTemp.Owner = Me
        frmTemp.ShowDialog()

    End Sub
#End Region

#Region "Toolbar Handler"

    ''' <summary>
    ''' The toolbar handlers below mostly forward to the matching menu handler and pass the toolbar
    ''' button as sender.
    ''' </summary>
    Private Sub tbbOpen_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbOpen.Click

        mnuLogbookOpen_Click(tbbOpen, e)

    End Sub
    Private Sub tbbPrint_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbPrint.Click

        mnuPrint_Click(tbbPrint, e)

    End Sub
    ''' <summary>
    ''' Clicking the main part of the split button repeats the last chosen sync target. If no target
    ''' is stored yet, it opens the drop-down instead.
    ''' </summary>
    Private Sub tbbSync_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbSync.Click

        UpdateSyncButton(True)

    End Sub
    ''' <summary>
    ''' A drop-down choice is kept in tbbSync.Tag and persisted under Mainwindow/ToolbarSync, so it
    ''' becomes the button's default target. The choice is then run at once.
    ''' </summary>
    Private Sub tbbSync_MenuItemClick(sender As Object, e As RoutedEventArgs) Handles tbbSync.MenuItemClick

        tbbSync.Tag = Converter.Format.ToNormalString(DirectCast(sender, MenuItem).Tag)

        Settings.SaveString("Mainwindow", "ToolbarSync", tbbSync.Tag)

        UpdateSyncButton(True)

    End Sub
    ''' <summary>
    ''' Maps the stored Tag to the button's icon and tooltip. When PerformClick is True it also runs
    ''' the matching sync handler. With PerformClick False only the appearance is refreshed, so a
    ''' saved choice can be shown without starting a sync.
    ''' </summary>
    Private Sub UpdateSyncButton(PerformClick As Boolean)

        ' Tag values are the drop-down items' Tag strings such as tmnuSyncTouch, not the names of
        ' the main-menu items they trigger.
        Select Case Converter.Format.ToNormalString(tbbSync.Tag)
            Case "tmnuSyncTouch"
                tbbSync.Icon = SystemTools.GetImageFromResource("/Images/Main/Touch32x32.png")
                tbbSync.ToolTip = mnuSyncTouch.Header

                If PerformClick = True Then
                    mnuSync_Click(mnuSyncTouch, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "tmnuSynciPhone"
                tbbSync.Icon = SystemTools.GetImageFromResource("/Images/Main/iPhone32x32.png")
                tbbSync.ToolTip = mnuSynciPhone.Header

                If PerformClick = True Then
                    mnuSync_Click(mnuSynciPhone, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "tmnuSyncAndroid"
                tbbSync.Icon = SystemTools.GetImageFromResource("/Images/Main/Android32x32.png")
                tbbSync.ToolTip = mnuSyncAndroid.Header

                If PerformClick = True Then
                    mnuSync_Click(mnuSyncAndroid, New RoutedEventArgs)
                    Exit Sub
                End If
            ' An empty or unknown Tag leaves the icon and tooltip unchanged. With PerformClick it
            ' opens the drop-down so the user picks a target first.
            Case Else

                If PerformClick = True Then
                    tbbSync.ShowDropDown()
                End If

                Exit Sub
        End Select


    End Sub
    ''' <summary>
    ''' Follows the same pattern as the sync button: the Tag set by tbbWeb_MenuItemClick decides the
    ''' icon, the tooltip and which sender mnuWeb_Click receives.
    ''' </summary>
    Private Sub tbbWeb_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbWeb.Click

        UpdateWebButton(True)

    End Sub
    Private Sub tbbWeb_MenuItemClick(sender As Object, e As RoutedEventArgs) Handles tbbWeb.MenuItemClick

        tbbWeb.Tag = Converter.Format.ToNormalString(DirectCast(sender, MenuItem).Tag)

        ' Persisted under Mainwindow/ToolbarWeb, so the choice is still there after a restart.
        Settings.SaveString("Mainwindow", "ToolbarWeb", tbbWeb.Tag)

        UpdateWebButton(True)

    End Sub
    Private Sub UpdateWebButton(PerformClick As Boolean)

        ' Seven Tag strings are recognised here, each prefixed with tmnuWeb and mapped to the
        ' mnuWeb item of the same suffix.
        Select Case Converter.Format.ToNormalString(tbbWeb.Tag)
            Case "tmnuWebOneDrive"
                tbbWeb.Icon = SystemTools.GetImageFromResource("/Images/Main/OneDrive32x32.png")
                tbbWeb.ToolTip = mnuWebOneDrive.Header

                If PerformClick = True Then
                    mnuWeb_Click(mnuWebOneDrive, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "tmnuWebDropbox"
                tbbWeb.Icon = SystemTools.GetImageFromResource("/Images/Main/Dropbox32x32.png")
                tbbWeb.ToolTip = mnuWebDropbox.Header

                If PerformClick = True Then
                    mnuWeb_Click(mnuWebDropbox, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "tmnuWebGDrive"
                tbbWeb.Icon = SystemTools.GetImageFromResource("/Images/Main/GDrive32x32.png")
                tbbWeb.ToolTip = mnuWebGDrive.Header

                If PerformClick = True Then
                    mnuWeb_Click(mnuWebGDrive, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "tmnuWebiCloud"
                tbbWeb.Icon = SystemTools.GetImageFromResource("/Images/Main/iCloud32x32.png")
                tbbWeb.ToolTip = mnuWebiCloud.Header

                If PerformClick = True Then
                    mnuWeb_Click(mnuWebiCloud, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "tmnuWebOwnCloud"
                tbbWeb.Icon = SystemTools.GetImageFromResource("/Images/Main/OwnCloud32x32.png")
                tbbWeb.ToolTip = mnuWebOwnCloud.Header

                If PerformClick = True Then
                    mnuWeb_Click(mnuWebOwnCloud, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "tmnuWebObtavans"
                tbbWeb.Icon = SystemTools.GetImageFromResource("/Images/Main/Obtavans32x32.png")
                tbbWeb.ToolTip = mnuWebObtavans.Header

                If PerformClick = True Then
                    mnuWeb_Click(mnuWebObtavans, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "tmnuWebDiveboard"
                tbbWeb.Icon = SystemTools.GetImageFromResource("/Images/Main/Diveboard32x32.png")
                tbbWeb.ToolTip = mnuWebDiveboard.Header

                If PerformClick = True Then
                    mnuWeb_Click(mnuWebDiveboard, New RoutedEventArgs)
                    Exit Sub
                End If

            ' With no stored choice, PerformClick shows the drop-down; otherwise nothing changes.
            Case Else
                If PerformClick = True Then
                    tbbWeb.ShowDropDown()
                End If
                Exit Sub
        End Select

    End Sub
    Private Sub tbbDetails_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbDetails.Click

        UpdateDetailsButton(True)

    End Sub
    Private Sub tbbDetails_MenuItemClick(sender As Object, e As RoutedEventArgs) Handles tbbDetails.MenuItemClick

        tbbDetails.Tag = Converter.Format.ToNormalString(DirectCast(sender, MenuItem).Tag)

        ' Persisted under Mainwindow/ToolbarDetails, alongside the sync and web choices.
        Settings.SaveString("Mainwindow", "ToolbarDetails", tbbDetails.Tag)

        UpdateDetailsButton(True)


    End Sub
    ''' <summary>
    ''' Here the Tag holds plain category names (Country, City, Place, Buddy, Shop, Trip, Fish).
    ''' Each name is mapped to its mnuLog item, which is passed as sender to the shared
    ''' mnuLogDetails_Click handler.
    ''' </summary>
    Private Sub UpdateDetailsButton(PerformClick As Boolean)

        Select Case Converter.Format.ToNormalString(tbbDetails.Tag)
            Case "Country"
                tbbDetails.Icon = SystemTools.GetImageFromResource("/Images/Main/DetailCountry32x32.png")
                tbbDetails.ToolTip = mnuLogCountry.Header

                If PerformClick = True Then
                    mnuLogDetails_Click(mnuLogCountry, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "City"
                tbbDetails.Icon = SystemTools.GetImageFromResource("/Images/Main/DetailCity32x32.png")
                tbbDetails.ToolTip = mnuLogCity.Header

                If PerformClick = True Then
                    mnuLogDetails_Click(mnuLogCity, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "Place"
                tbbDetails.Icon = SystemTools.GetImageFromResource("/Images/Main/DetailPlace32x32.png")
                tbbDetails.ToolTip = mnuLogPlace.Header

                If PerformClick = True Then
                    mnuLogDetails_Click(mnuLogPlace, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "Buddy"
                tbbDetails.Icon = SystemTools.GetImageFromResource("/Images/Main/DetailBuddy32x32.png")
                tbbDetails.ToolTip = mnuLogBuddy.Header

                If PerformClick = True Then
                    mnuLogDetails_Click(mnuLogBuddy, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "Shop"
                tbbDetails.Icon = SystemTools.GetImageFromResource("/Images/Main/DetailShop32x32.png")
                tbbDetails.ToolTip = mnuLogShop.Header

                If PerformClick = True Then
                    mnuLogDetails_Click(mnuLogShop, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "Trip"
                tbbDetails.Icon = SystemTools.GetImageFromResource("/Images/Main/DetailTrip32x32.png")
                tbbDetails.ToolTip = mnuLogTrip.Header

                If PerformClick = True Then
                    mnuLogDetails_Click(mnuLogTrip, New RoutedEventArgs)
                    Exit Sub
                End If
            Case "Fish"
                tbbDetails.Icon = SystemTools.GetImageFromResource("/Images/Main/DetailFish32x32.png")
                tbbDetails.ToolTip = mnuLogFish.Header

                If PerformClick = True Then
                    mnuLogDetails_Click(mnuLogFish, New RoutedEventArgs)
                    Exit Sub
                End If

            ' An unknown category opens the drop-down when PerformClick is True and otherwise
            ' leaves the button as it is.
            Case Else

                If PerformClick = True Then
                    tbbDetails.ShowDropDown()
                End If

                Exit Sub
        End Select

    End Sub
    Private Sub tbbUser_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbUser.Click

        mnuUser_Click(tbbUser, e)

    End Sub
    Private Sub tbbEquipment_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbEquipment.Click

        ' No ID is passed here, unlike the welcome center's equipment result.
        OpenDetailsWindow(Me, frmDetails.eDataType.Equipment)

    End Sub
    Private Sub tbbLogbook_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbLogbook.Click

        mnuViewLogbook_Click(tbbLogbook, e)

    End Sub
    Private Sub tbbTable_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbTable.Click

        mnuLogbookTable_Click(tbbTable, e)

    End Sub
    Private Sub tbbMap_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbMap.Click

        mnuMap_Click(tbbMap, e)

    End Sub
    Private Sub tbbStatistics_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbStatistics.Click

        mnuStatGeneral_Click(tbbStatistics, e)

    End Sub
    ''' <summary>
    ''' Passes the menu item, not the toolbar button, as sender, so the shared calculator handler
    ''' gets the same sender as when the menu is used. The tools button below does the same with
    ''' mnuCalcTools.
    ''' </summary>
    Private Sub tbbCalcUnits_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbCalcUnits.Click

        mnuCalculator_Click(mnuCalcUnits, e)

    End Sub
    Private Sub tbbCalcTools_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbCalcTools.Click

        mnuCalculator_Click(mnuCalcTools, e)

    End Sub
    Private Sub tbbTree_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles tbbTree.Click

        OpenStatTreeForm("Locations")

    End Sub

#End Region

#Region "Sidebar"
    ''' <summary>
    ''' Restores the sidebar from the stored Sidebar/State value. Value 1 replays the min handler
    ''' and 2 the hide handler. Value 0, which is also the default when nothing is stored, leaves
    ''' the layout as it is, and any other number matches no case and does nothing.
    ''' </summary>
    Private Sub InitSidebar()

        Select Case CInt(Settings.GetString("Sidebar", "State", "0"))
            Case 1
                mnuSidebarMin_Click(Nothing, Nothing)
            Case 2
                mnuSidebarHide_Click(Nothing, Nothing)
            Case 0
        End Select

    End Sub
    ''' <summary>
    ''' Both links open the settings form on its sidebar page, passing Import or Export as the
    ''' second argument.
    ''' </summary>
    Private Sub lnkMyImports_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles lnkMyImports.Click

        OpenSettingsForm(frmSettings.eListIndex.Sidebar, "Import")

    End Sub
    Private Sub lnkMyExports_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles lnkMyExports.Click

        OpenSettingsForm(frmSettings.eListIndex.Sidebar, "Export")

    End Sub
    ''' <summary>
    ''' The three sidebar buttons switch between the home, import and export panels, keeping exactly
    ''' one of the three visible.
    ''' </summary>
    Private Sub btnHome_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnHome.Click

        panHome.Visibility = Windows.Visibility.Visible
        scrImport.Visibility = Windows.Visibility.Collapsed
        scrExport.Visibility = Windows.Visibility.Collapsed

    End Sub
    Private Sub btnImport_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnImport.Click

        panHome.Visibility = Windows.Visibility.Collapsed
        scrImport.Visibility = Windows.Visibility.Visible
        scrExport.Visibility = Windows.Visibility.Collapsed

    End Sub
    Private Sub btnExport_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnExport.Click

        panHome.Visibility = Windows.Visibility.Collapsed
        scrImport.Visibility = Windows.Visibility.Collapsed
        scrExport.Visibility = Windows.Visibility.Visible

    End Sub

#End Region


End Class
End Namespace
