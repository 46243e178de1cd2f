' Handles the detail window's user actions for countries, cities, places, buddies, equipment,
' shops, trips and fish. These actions are closing with or without saving, listing the dives
' linked to the current record, editing a country flag and the city and place map images, moving
' records through exchange files, and toggling GPS tracking. m_DataType picks the statistics query
' that LoadDives runs, and CurrentID is the key for most of those queries. The image areas share
' one popup, popImage, whose Tag names the target Image control; each Image's own Tag holds its
' file path, which btnImageView_Click reads back to build a Photo. Image drops and clears set
' DataChanged, and btnOK_Click calls SaveData only when that flag is set and the record list is
' not empty.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Threading
Imports GMap.NET
Imports GMap.NET.WindowsPresentation
Imports ThoughtWorks.QRCode.Codec
Imports ThoughtWorks.QRCode.Codec.Data

Imports Alrevo.Converter
Imports Alrevo.Controls
Imports Alrevo.Logbook
Imports Alrevo.Sync
Imports Alrevo.Tools

Namespace Alrevo
Partial Public Class frmDetails
    Inherits System.Windows.Window


#Region "Declarations"

    'GPS tracking
    Private WithEvents clsGPS As Tools.Location

    ''' <summary>
    ''' Declared WithEvents so that lstDives_SelectionChanged can attach to it through its Handles
    ''' clause.
    ''' </summary>
    Private WithEvents lstDives As System.Windows.Controls.ListView

#End Region

#Region "Events"

    ''' <summary>
    ''' Opens the image that popImage.Tag points at, using the path kept in that Image's Tag. Local
    ''' or online photos go to a single reused viewer window, YouTube videos go to the browser, and
    ''' any other path is handed to File.OpenFile.
    ''' </summary>
    Private Sub btnImageView_Click(sender As Object, e As RoutedEventArgs) Handles btnImageView.Click
        Dim img As Image
        Dim ph As Photo

        ' Closes the popup first, so it does not stay open over the viewer or the external
        ' program.
        popImage.IsOpen = False

        'Get the image and setup the photo object
        img = CType(popImage.Tag, Image)
        ' The Photo is built from the path in the Image's Tag, which the drop handlers fill,
        ' together with the image source already shown.
        ph = New Photo(img.Tag.ToString(), img.Source)

        'Open the photo for viewing if it is valid
        If Not img.Source Is Nothing AndAlso Not ph Is Nothing Then
            If ph.IsPhoto(True) OrElse ph.IsOnlinePhoto() Then
                'Local photo
                Dim frmImg As frmImageViewer = CType(SystemTools.FormIsOpen(GetType(frmImageViewer)), frmImageViewer)
                If frmImg Is Nothing Then
                    frmImg = New frmImageViewer()
                End If

                frmImg.Owner = Me
                frmImg.SetCurrentImage(ph)
                frmImg.Show()
            ElseIf ph.IsYouTubeVideo() Then
                'Show video
                Tools.Web.OpenWebsite(ph.AbsolutePath)
            Else
                File.OpenFile(ph.AbsolutePath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes pending edits before closing, so leaving with OK keeps the changes made to the
    ''' current record.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        'Save the current dive
        If DataChanged AndAlso lstData.Items.Count > 0 Then
            SaveData(CurrentID)
        End If

        ' DialogResult can only be set on a window opened with ShowDialog and throws on a modeless
        ' one, so a modeless window is closed directly instead, also while another window's dialog
        ' makes the thread modal. Setting DialogResult also closes the window.
        If ComponentDispatcher.IsThreadModal Then
            Try
                DialogResult = True
            Catch ex As InvalidOperationException
                Me.Close()
            End Try
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Closes the window without calling SaveData, so edits not yet saved are dropped.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        If ComponentDispatcher.IsThreadModal Then
            Try
                DialogResult = False
            Catch ex As InvalidOperationException
                Me.Close()
            End Try
        Else
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' The context menu acts only when the window shows trips. For every other data type, Open does
    ''' nothing.
    ''' </summary>
    Private Sub cmnuOpen_Click(sender As Object, e As RoutedEventArgs) Handles cmnuOpen.Click
        Select Case m_DataType
            Case eDataType.Trip
                ' Reuses the buddy double-click handler and passes Nothing for both arguments, so
                ' that handler must not rely on sender or e.
                lstTripBuddies_MouseDoubleClick(Nothing, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Adding a buddy is only wired for trips; the other data types ignore the command.
    ''' </summary>
    Private Sub cmnuAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmnuAdd.Click
        Select Case m_DataType
            Case eDataType.Trip
                TripAddBuddy()
        End Select
    End Sub

    ''' <summary>
    ''' Removing a buddy is likewise only wired for trips.
    ''' </summary>
    Private Sub cmnuDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmnuDelete.Click
        Select Case m_DataType
            Case eDataType.Trip
                TripRemoveBuddy()
        End Select
    End Sub

    ''' <summary>
    ''' Fills the dive list with the dives linked to the current record. The statistics class is
    ''' chosen by m_DataType; buddies are looked up by name and the other types by key. An unknown
    ''' type yields an empty list, so the list is simply cleared.
    ''' </summary>
    Private Sub LoadDives()
        Dim dv As Dive
        Dim lvi As CheckedListViewItem

        Dim dives As List(Of Dive)

        Select Case m_DataType
            Case eDataType.Country
                Dim cls As New Statistics.TreeLocations()

                dives = cls.GetCountryDives(CurrentID)
            Case eDataType.City
                Dim cls As New Statistics.TreeLocations()

                dives = cls.GetCityDives(CurrentID)
            Case eDataType.Place
                Dim cls As New Statistics.TreeLocations()

                dives = cls.GetPlaceDives(CurrentID)
            Case eDataType.Buddy
                Dim cls As New Statistics.TreeBuddies()

                ' Buddies are matched by the name built from the first and last name boxes, not by
                ' CurrentID.
                dives = cls.GetDives(Buddy.BuddyToString(txtBuddyFirstname.Text, txtBuddyLastname.Text))
            Case eDataType.Equipment
                Dim cls As New Statistics.TreeEquipment()

                cls.GetEquipment()
                ' The equipment key joins the object text and the record ID with "%%%". For
                ' example, object "Mask" with ID 12 gives "Mask%%%12".
                dives = cls.GetDives(txtEquipObject.Text & "%%%" & CurrentID)
            Case eDataType.Shop
                Dim cls As New Statistics.TreeShops()

                dives = cls.GetDives(CurrentID)
            Case eDataType.Trip
                Dim cls As New Statistics.TreeTrips()

                dives = cls.GetDives(CurrentID)
            Case eDataType.Fish
                Dim cls As New Statistics.TreeFish()

                dives = cls.GetDives(CurrentID)
            Case Else
                dives = New List(Of Dive)
        End Select

        'Add the dives
        lstDives.Items.Clear()
        ' Each row shows the dive number, date, dive time and maximum depth, and keeps the dive ID
        ' in its Tag for the selection and double-click handlers.
        For Each dv In dives
            lvi = New CheckedListViewItem(dv.Number)
            AddHandler lvi.MouseDoubleClick, AddressOf lstDives_MouseDoubleClick
            lvi.Tag = dv.ID
            lvi.SubItems.Add(Format.ToDateString(dv.Divedate))
            lvi.SubItems.Add(Format.ToDiveTimeString(dv.Divetime, Common.DiveTimeSeconds))
            If Common.UnitFeet Then
                ' In feet mode the depth is converted and then rounded to a whole number.
                lvi.SubItems.Add(Math.Round(CDbl(Calculations.Units.ToFeet(CSng(dv.Depth)))))
            Else
                ' In metre mode the depth keeps one decimal, for example 18.46 shows as 18.5.
                lvi.SubItems.Add(Math.Round(dv.Depth, 1))
            End If

            lstDives.Items.Add(lvi)
        Next
    End Sub

    ''' <summary>
    ''' Opens the double-clicked dive in the logbook window. The row's Tag must hold a numeric dive
    ''' ID; otherwise nothing happens.
    ''' </summary>
    Private Sub lstDives_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim lvi As CheckedListViewItem = CType(sender, CheckedListViewItem)

        If Not lvi Is Nothing AndAlso IsNumeric(lvi.Tag) Then
            Common.MainForm.OpenLogbookWindow(CInt(lvi.Tag))
        End If
    End Sub

    ''' <summary>
    ''' Selecting a row only shows that dive in the logbook window, while a double-click opens it.
    ''' </summary>
    Private Sub lstDives_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstDives.SelectionChanged
        If lstDives.SelectedItems.Count > 0 AndAlso IsNumeric(CType(lstDives.SelectedItem, CheckedListViewItem).Tag) Then
            Common.MainForm.ShowDiveInLogbookWindow(CInt(CType(lstDives.SelectedItem, CheckedListViewItem).Tag))
        End If
    End Sub

    ''' <summary>
    ''' Capturing the mouse on press lets the release handler tell a real click from a press that
    ''' started somewhere else.
    ''' </summary>
    Private Sub brdCtryFlag_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles brdCtryFlag.MouseLeftButtonDown
        brdCtryFlag.CaptureMouse()
    End Sub

    ''' <summary>
    ''' Acts only when this border holds the capture, so a drag that started elsewhere and ends over
    ''' the flag is ignored.
    ''' </summary>
    Private Sub brdCtryFlag_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles brdCtryFlag.MouseLeftButtonUp
        If brdCtryFlag.IsMouseCaptured Then
            brdCtryFlag.ReleaseMouseCapture()

            ' Points popImage at the flag image, which is the target the shared image handlers
            ' read, and places the popup below the border.
            popImage.Tag = picCtryFlag
            popImage.PlacementTarget = brdCtryFlag
            popImage.Placement = Primitives.PlacementMode.Bottom
            CType(popImage.Child, PopupContentControl).SetupLayout()

            ' With no flag yet, a click goes straight to adding an image instead of opening an
            ' empty popup.
            If picCtryFlag.Source Is Nothing Then
                'Default to new image
                btnImageAdd_Click(Nothing, Nothing)
                ToggleCountryFlag()
            Else
                popImage.IsOpen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accepts only file drops or HTML fragments, such as an image dragged from a browser. Anything
    ''' else is refused and marked handled.
    ''' </summary>
    Private Sub brdCtryFlag_PreviewDragOver(sender As Object, e As DragEventArgs) Handles brdCtryFlag.PreviewDragOver
        If e.Data.GetDataPresent(DataFormats.FileDrop) OrElse e.Data.GetDataPresent("text/html") Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Takes the image from HTML first and otherwise from the first dropped file; any further files
    ''' are ignored.
    ''' </summary>
    Private Sub brdCtryFlag_Drop(sender As Object, e As DragEventArgs) Handles brdCtryFlag.Drop
        Dim strPath As String

        strPath = ""
        If e.Data.GetDataPresent("text/html") Then
            'Web image
            strPath = Tools.Web.GetImageSource(e.Data.GetData("text/html"))
        ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
            strPath = CType(e.Data.GetData(DataFormats.FileDrop), String()).FirstOrDefault()
        End If

        'Show the country flag in the control and save it to the database when saving
        If strPath <> "" Then
            Dim phCtryFlag = New Photo() With {.Path = strPath}
            picCtryFlag.Source = phCtryFlag.GetImageSource(1000)
            ' The Tag keeps the source path; btnImageView_Click later reads it to build the Photo,
            ' and it is what gets saved.
            picCtryFlag.Tag = strPath

            DataChanged = True

            'Store if the file should be stored relative or absolute
            IsRelativePath = Common.UseRelativePath

            ToggleCountryFlag()
        End If
    End Sub

    ''' <summary>
    ''' Aims the shared add-from-URL handler at the flag image, then refreshes the flag hints to
    ''' match the result.
    ''' </summary>
    Private Sub btnCtryURL_Click(sender As Object, e As RoutedEventArgs) Handles btnCtryURL.Click
        popImage.Tag = picCtryFlag
        btnImageAddURL_Click(Nothing, Nothing)
        ToggleCountryFlag()
    End Sub

    ''' <summary>
    ''' Clears a non-numeric exchange rate when the box loses focus. For example, "abc" is emptied
    ''' while "1.5" is kept.
    ''' </summary>
    Private Sub txtCtryCurFactor_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtCtryCurFactor.LostFocus
        If Not IsNumeric(txtCtryCurFactor.Text) Then
            txtCtryCurFactor.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Normalises the time zone text when the box loses focus.
    ''' </summary>
    Private Sub cmbCtryGmt_LostFocus(sender As Object, e As RoutedEventArgs) Handles cmbCtryGmt.LostFocus
        'Select the proper timezone part of the combobox
        If TypeOf cmbCtryGmt.SelectedItem Is TimeZoneInfo Then
            ' The zone's base offset is negated before formatting. For example, a zone at
            ' UTC+02:00 is passed on as -02:00.
            cmbCtryGmt.Text = Format.ToTimeZoneString(CType(cmbCtryGmt.SelectedItem, TimeZoneInfo).BaseUtcOffset.Negate())
        Else
            ' Typed text that is not a listed zone is reformatted as it stands.
            cmbCtryGmt.Text = Format.ToTimeZoneString(cmbCtryGmt.Text)
        End If
    End Sub

    ''' <summary>
    ''' Imports records from an exchange file. Only items whose table matches this window's
    ''' TableName are listed, all checked by default, and the checked ones are imported after the
    ''' list dialog is confirmed.
    ''' </summary>
    Private Sub mnuImpExchange_Click(sender As Object, e As RoutedEventArgs)
        Dim dlgOpen As New Microsoft.Win32.OpenFileDialog()
        Dim lvi As CheckedListViewItem
        Dim dlg As frmListDialog
        Dim res As Boolean?
        Dim itm As Exchange.ExchangeItem
        Dim exfi As Exchange.ExchangeFile
        Dim i As Integer

        'Has to be done with openfiledialog due to thread issues with CommonOpenFileDialog
        dlgOpen.Filter = Exchange.FileDialogFilter

        res = dlgOpen.ShowDialog()
        If res.GetValueOrDefault() Then
            dlg = New frmListDialog()

            exfi = Exchange.ImportFile(dlgOpen.FileName)

            dlg.Owner = Me
            dlg.Title = "Dive Log Exchange File"
            dlg.lblInfo.Text = "Select the items which should be imported:"

            dlg.ListView1.Items.Clear()
            ' Removes every column except the first, counting down so that each removal leaves the
            ' lower indexes in place.
            For i = dlg.grdColumns.Columns.Count - 1 To 1 Step -1
                dlg.grdColumns.Columns.RemoveAt(i)
            Next
            ' Adds one column that shows the first value of each row through the "[0]" binding.
            dlg.grdColumns.Columns.Add(New GridViewColumn() With {.Header = Common.lngDLL.LoadText(18014, True),
                                       .Width = 290, .DisplayMemberBinding = New Binding("[0]")})
            For Each itm In exfi.Data
                If itm.TableName = TableName Then
                    lvi = New CheckedListViewItem(itm.ToString())
                    lvi.Tag = itm
                    lvi.IsChecked = True
                    AddHandler lvi.CheckedChanged, AddressOf dlg.CheckedListViewItem_CheckedChanged
                    dlg.ListView1.Items.Add(lvi)
                End If
            Next

            res = dlg.ShowDialog()
            If res.GetValueOrDefault() Then
                'Add or update the items
                For Each lvi In dlg.ListView1.Items
                    If lvi.IsChecked Then
                        ' Each checked item is imported with ImportItem(False), and RefreshData
                        ' afterwards reloads the list so it shows what was imported.
                        CType(lvi.Tag, Exchange.ExchangeItem).ImportItem(False)
                    End If
                Next

                RefreshData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exports the selected records to an exchange file chosen by the user; nothing is written
    ''' unless at least one record is selected.
    ''' </summary>
    Private Sub mnuExpExchange_Click(sender As Object, e As RoutedEventArgs)
        Dim dlgSave As New Microsoft.Win32.SaveFileDialog()
        Dim res As Boolean?
        Dim lstTables As List(Of String) = New List(Of String)
        Dim lstIDs As List(Of Long) = New List(Of Long)

        'Has to be done with savefileDialog due to thread isses with CommonOpenFileDialog
        dlgSave.Filter = Exchange.FileDialogFilter
        ' The suggested file name is the data type's enum name, for example "Country" for
        ' eDataType.Country.
        dlgSave.FileName = [Enum].GetName(GetType(eDataType), m_DataType)

        res = dlgSave.ShowDialog()
        If res.GetValueOrDefault() Then
            'Export the selection
            If lstData.SelectedItems.Count = 0 Then
                MessageBox.Show(Common.lngDLL.LoadText(4561), Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                ' Builds two parallel arrays, so entry i of the table list belongs to entry i of
                ' the ID list; every entry uses this window's table.
                For Each lvi As CheckedListViewItem In lstData.SelectedItems
                    lstTables.Add(TableName)
                    lstIDs.Add(CLng(lvi.Tag))
                Next

                Exchange.ExportFile(dlgSave.FileName, lstTables.ToArray(), lstIDs.ToArray())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the selected records to an exchange file in the application data folder and then
    ''' opens the system share dialog for it.
    ''' </summary>
    Private Sub mnuExpShare_Click(sender As Object, e As RoutedEventArgs)
        Dim shr As Share
        Dim strFileName As String
        Dim lstTables As List(Of String)
        Dim lstIDs As List(Of Long)

        If Share.IsSupported() Then
            shr = New Share(New Interop.WindowInteropHelper(Me).Handle, Common.ProgramTitle)
            ' The file name comes from the data type, for example "Country.dlexch", so each share
            ' of the same type reuses the same path.
            strFileName = Common.AppDataPath & [Enum].GetName(GetType(eDataType), m_DataType) & ".dlexch"

            lstTables = New List(Of String)
            lstIDs = New List(Of Long)

            If lstData.SelectedItems.Count = 0 Then
                MessageBox.Show(Common.lngDLL.LoadText(4561), Title, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                For Each lvi As CheckedListViewItem In lstData.SelectedItems
                    lstTables.Add(TableName)
                    lstIDs.Add(CLng(lvi.Tag))
                Next

                ' The file is written before the share dialog opens, so the shared path already
                ' exists when the dialog offers it.
                Exchange.ExportFile(strFileName, lstTables.ToArray(), lstIDs.ToArray())

                shr.Description = strFileName
                shr.SharedFilePath = strFileName
                shr.ShowShareUI()
            End If
        Else
            MessageBox.Show("Sharing is only supported on Windows 8 or higher.", "Share", MessageBoxButton.OK, MessageBoxImage.Hand)
        End If
    End Sub

#End Region

#Region "Country"
    ''' <summary>
    ''' Shows the flag hint and the URL button only while no flag image is set, and hides them once
    ''' one is shown.
    ''' </summary>
    Private Sub ToggleCountryFlag()
        If picCtryFlag.Source Is Nothing Then
            lblCtryFlag.Visibility = Visibility.Visible
            btnCtryURL.Visibility = Visibility.Visible
        Else
            'Show the image
            lblCtryFlag.Visibility = Visibility.Collapsed
            btnCtryURL.Visibility = Visibility.Collapsed
        End If
    End Sub
#End Region

#Region "City"
    ''' <summary>
    ''' Starts a click on the city map area, mirroring the flag border; the release handler checks
    ''' this capture.
    ''' </summary>
    Private Sub grdCityMap_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles grdCityMap.MouseLeftButtonDown
        grdCityMap.CaptureMouse()
    End Sub

    ''' <summary>
    ''' Unlike the flag, an existing city map opens straight in the viewer instead of in the popup.
    ''' </summary>
    Private Sub grdCityMap_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles grdCityMap.MouseLeftButtonUp
        If grdCityMap.IsMouseCaptured Then
            grdCityMap.ReleaseMouseCapture()

            popImage.Tag = picCityMap
            popImage.PlacementTarget = grdCityMap
            popImage.Placement = Primitives.PlacementMode.Bottom
            CType(popImage.Child, PopupContentControl).SetupLayout()

            If Not picCityMap.Source Is Nothing Then
                'Load existing image
                btnImageView_Click(Nothing, Nothing)
            Else
                btnImageAdd_Click(Nothing, Nothing)
                ToggleCityMap()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same drop rules as the flag border: files or HTML are copied, and anything else is
    ''' refused.
    ''' </summary>
    Private Sub grdCityMap_PreviewDragOver(sender As Object, e As DragEventArgs) Handles grdCityMap.PreviewDragOver
        If e.Data.GetDataPresent(DataFormats.FileDrop) OrElse e.Data.GetDataPresent("text/html") Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Takes the city map from dropped HTML or from the first dropped file, shows it and marks the
    ''' record changed.
    ''' </summary>
    Private Sub grdCityMap_Drop(sender As Object, e As DragEventArgs) Handles grdCityMap.Drop
        Dim strPath As String

        strPath = ""
        If e.Data.GetDataPresent("text/html") Then
            'Web image
            strPath = Tools.Web.GetImageSource(e.Data.GetData("text/html"))
        ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
            strPath = CType(e.Data.GetData(DataFormats.FileDrop), String()).FirstOrDefault()
        End If

        'Show the city map in the control and save it to the database when saving
        If strPath <> "" Then
            Dim phCityMap = New Photo() With {.Path = strPath}
            picCityMap.Source = phCityMap.GetImageSource(1000)
            picCityMap.Tag = strPath

            DataChanged = True

            'Store if the file should be stored relative or absolute
            IsRelativePath = Common.UseRelativePath

            ToggleCityMap()
        End If
    End Sub

    ''' <summary>
    ''' Removes the city map. Source and Tag are both cleared, and DataChanged is set so the removal
    ''' is saved.
    ''' </summary>
    Private Sub btnCityMap_Click(sender As Object, e As RoutedEventArgs) Handles btnCityMap.Click
        picCityMap.Source = Nothing
        picCityMap.Tag = ""
        ToggleCityMap()
        DataChanged = True
    End Sub

    ''' <summary>
    ''' Aims the shared add-from-URL handler at the city map, then updates the controls.
    ''' </summary>
    Private Sub btnCityURL_Click(sender As Object, e As RoutedEventArgs) Handles btnCityURL.Click
        popImage.Tag = picCityMap
        btnImageAddURL_Click(Nothing, Nothing)
        ToggleCityMap()
    End Sub

    ''' <summary>
    ''' Without a map, the hint and URL button show and the hand cursor invites adding one. With a
    ''' map, the remove button and the magnifier cursor show, because a click then views the image.
    ''' </summary>
    Private Sub ToggleCityMap()
        If picCityMap.Source Is Nothing Then
            lblCityMap.Visibility = Visibility.Visible
            btnCityURL.Visibility = Visibility.Visible
            btnCityMap.Visibility = Visibility.Collapsed
            grdCityMap.Cursor = Cursors.Hand
        Else
            'Show the image
            lblCityMap.Visibility = Visibility.Collapsed
            btnCityURL.Visibility = Visibility.Collapsed
            btnCityMap.Visibility = Visibility.Visible
            grdCityMap.Cursor = SystemTools.GetCursor("Tools/Resources/Magnifier.ico")
        End If
    End Sub
#End Region

#Region "Place"
    ''' <summary>
    ''' Starts a click on the place map area, which the release handler checks.
    ''' </summary>
    Private Sub grdPlaceMap_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles grdPlaceMap.MouseLeftButtonDown
        grdPlaceMap.CaptureMouse()
    End Sub

    ''' <summary>
    ''' Adds an image when there is none and otherwise views it; unlike the city and flag handlers,
    ''' it does not reposition the popup.
    ''' </summary>
    Private Sub grdPlaceMap_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles grdPlaceMap.MouseLeftButtonUp
        If grdPlaceMap.IsMouseCaptured Then
            grdPlaceMap.ReleaseMouseCapture()

            popImage.Tag = picPlaceMap
            If picPlaceMap.Source Is Nothing Then
                btnImageAdd_Click(Nothing, Nothing)
                TogglePlaceMap()
            Else
                'Load existing image
                btnImageView_Click(Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same drop filter as the other image areas.
    ''' </summary>
    Private Sub grdPlaceMap_PreviewDragOver(sender As Object, e As DragEventArgs) Handles grdPlaceMap.PreviewDragOver
        If e.Data.GetDataPresent(DataFormats.FileDrop) OrElse e.Data.GetDataPresent("text/html") Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Takes the place map from dropped HTML or from the first dropped file, shows it and marks the
    ''' record changed.
    ''' </summary>
    Private Sub grdPlaceMap_Drop(sender As Object, e As DragEventArgs) Handles grdPlaceMap.Drop
        Dim strPath As String

        strPath = ""
        If e.Data.GetDataPresent("text/html") Then
            'Web image
            strPath = Tools.Web.GetImageSource(e.Data.GetData("text/html"))
        ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
            strPath = CType(e.Data.GetData(DataFormats.FileDrop), String()).FirstOrDefault()
        End If

        'Show the Place map in the control and save it to the database when saving
        If strPath <> "" Then
            Dim phPlaceMap = New Photo() With {.Path = strPath}
            picPlaceMap.Source = phPlaceMap.GetImageSource(1000)
            picPlaceMap.Tag = strPath

            DataChanged = True

            'Store if the file should be stored relative or absolute
            IsRelativePath = Common.UseRelativePath

            TogglePlaceMap()
        End If
    End Sub

    ''' <summary>
    ''' Removes the place map and marks the record changed so the removal is saved.
    ''' </summary>
    Private Sub btnPlaceMap_Click(sender As Object, e As RoutedEventArgs) Handles btnPlaceMap.Click
        picPlaceMap.Source = Nothing
        picPlaceMap.Tag = ""
        TogglePlaceMap()
        DataChanged = True
    End Sub

    ''' <summary>
    ''' Aims the shared add-from-URL handler at the place map, then updates the controls.
    ''' </summary>
    Private Sub btnPlaceURL_Click(sender As Object, e As RoutedEventArgs) Handles btnPlaceURL.Click
        popImage.Tag = picPlaceMap
        btnImageAddURL_Click(Nothing, Nothing)
        TogglePlaceMap()
    End Sub

    ''' <summary>
    ''' Follows the same visibility and cursor rules as ToggleCityMap, applied to the place map
    ''' controls.
    ''' </summary>
    Private Sub TogglePlaceMap()
        If picPlaceMap.Source Is Nothing Then
            lblPlaceMap.Visibility = Visibility.Visible
            btnPlaceURL.Visibility = Visibility.Visible
            btnPlaceMap.Visibility = Visibility.Collapsed
            grdPlaceMap.Cursor = Cursors.Hand
        Else
            'Show the image
            lblPlaceMap.Visibility = Visibility.Collapsed
            btnPlaceURL.Visibility = Visibility.Collapsed
            btnPlaceMap.Visibility = Visibility.Visible
            grdPlaceMap.Cursor = SystemTools.GetCursor("Tools/Resources/Magnifier.ico")
        End If
    End Sub
#End Region

#Region "Location tracking"
    ''' <summary>
    ''' Each call flips GPS tracking on or off. The Location object is created on first use and
    ''' reused afterwards; stopping also clears the accuracy shown in LocPanel.
    ''' </summary>
    Private Sub mnuImpGPS_Click(sender As Object, e As RoutedEventArgs)
        If Tools.Location.IsSupported() Then
            'Toggle the GPS tracking
            If Not PosTracking Then
                'Initialize GPS is necessary
                If clsGPS Is Nothing Then
                    clsGPS = New Tools.Location()
                End If

                PosTracking = True
                ' The flag is set before StartGPS is called, so the next click takes the stop
                ' branch.
                clsGPS.StartGPS(10)
            Else
                If Not clsGPS Is Nothing Then
                    clsGPS.StopGPS()
                End If

                PosTracking = False
                LocPanel.ClearAccuracy()
            End If
        Else
            MessageBox.Show("GPS is only supported on Windows 8 or higher.", "GPS", MessageBoxButton.OK, MessageBoxImage.Hand)
        End If
    End Sub

#End Region 'Location tracking

End Class
End Namespace
