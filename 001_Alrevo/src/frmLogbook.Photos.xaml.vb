' Handles the logbook window's photo, equipment-set and signature areas. Photos for the current
' dive are loaded into one shared ObservableCollection, which both the dropdown and the thumbnail
' list use as ItemsSource. PhotoWorker then loads shell thumbnails in the background and places a
' bookmark on Profile1 for each local photo whose date falls between StartDate and EndDate. Edits
' only change that collection and the DeletedPhotos list; SavePhotos later writes them to the
' Pictures table. SaveHighResSigStamp stores the signature text and a stamp thumbnail in the
' Signature table.
Imports Alrevo.DataGraphic.Profiles
Imports Alrevo.Events
Imports Alrevo.Logbook
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Common
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

#Region "Photo"

    ''' <summary>
    ''' Adjusts the thumbnail context menu to the selection before it opens. The add entries are
    ''' never touched here, so they stay available even when nothing is selected.
    ''' </summary>
    Private Sub lstPhotoThumbs_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles lstPhotoThumbs.ContextMenuOpening

        ' With nothing selected, every entry that acts on a selection is hidden and the method
        ' returns.
        If lstPhotoThumbs.SelectedItems.Count = 0 Then

            cmnuPhotoOpen.Visibility = Visibility.Collapsed
            cmnuPhotoRemove.Visibility = Visibility.Collapsed
            cmnuPhotoDateTime.Visibility = Visibility.Collapsed
            cmnuPhotoSubAdd.Visibility = Visibility.Collapsed
            cmnuPhotoSubRemove.Visibility = Visibility.Collapsed
            Exit Sub

        ElseIf lstPhotoThumbs.SelectedItems.Count = 1 Then

            cmnuPhotoRemove.Visibility = Visibility.Visible
            cmnuPhotoOpen.Visibility = Visibility.Visible

            Dim SelectedPhoto = CType(lstPhotoThumbs.SelectedItem, Photo)

            ' Setting the shooting time and adding subtitles apply only to a single local video,
            ' not to online items or still photos.
            If SelectedPhoto.IsOnlinePhoto = False AndAlso SelectedPhoto.IsVideo = True Then
                cmnuPhotoDateTime.Visibility = Visibility.Visible
                cmnuPhotoSubAdd.Visibility = Visibility.Visible
                ' The remove-subtitle entry appears only when a subtitle file already exists next
                ' to the video.
                cmnuPhotoSubRemove.Visibility = Converter.Format.BooleanToVisibility(IO.File.Exists(Export.Subtitles.GetSubtitleFile(SelectedPhoto.AbsolutePath)))
            Else
                cmnuPhotoDateTime.Visibility = Visibility.Collapsed
                cmnuPhotoSubAdd.Visibility = Visibility.Collapsed
                cmnuPhotoSubRemove.Visibility = Visibility.Collapsed
            End If
        Else
            'Multiple files selected
            cmnuPhotoOpen.Visibility = Visibility.Visible
            cmnuPhotoRemove.Visibility = Visibility.Visible
            ' Time and subtitle actions act on one video, so they stay hidden for a
            ' multi-selection.
            cmnuPhotoDateTime.Visibility = Visibility.Collapsed
            cmnuPhotoSubAdd.Visibility = Visibility.Collapsed
            cmnuPhotoSubRemove.Visibility = Visibility.Collapsed
        End If

    End Sub

    Private Sub cmnuPhotoOpen_Click(sender As Object, e As RoutedEventArgs) Handles cmnuPhotoOpen.Click
        tbbPhotoOpenDefault_ItemClick(Nothing, Nothing)
    End Sub

    Private Sub cmnuPhotoAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmnuPhotoAdd.Click
        tbbPhotoAdd_ItemClick(Nothing, Nothing)
    End Sub

    Private Sub cmnuPhotoAddURL_Click(sender As Object, e As RoutedEventArgs) Handles cmnuPhotoAddURL.Click
        tbbPhotoAddURL_ItemClick(Nothing, Nothing)
    End Sub

    Private Sub cmnuPhotoRemove_Click(sender As Object, e As RoutedEventArgs) Handles cmnuPhotoRemove.Click
        tbbPhotoRemove_ItemClick(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Asks for a minute into the dive and sets each selected file's last write time to StartDate
    ''' plus that many minutes. For example, an entry time of 10:00 and an input of 12.5 give
    ''' 10:12:30.
    ''' </summary>
    Private Sub cmnuPhotoDateTime_Click(sender As Object, e As RoutedEventArgs) Handles cmnuPhotoDateTime.Click

        Dim MinTime As Double
        Dim Dialog As New frmTaskDialog

        Dialog.Title = "Set last write time"
        Dialog.picIcon.Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Ribbon/Time32x32.png")
        Dialog.Owner = Me
        Dialog.lblHeader.Text = "Enter dive time"
        Dialog.lblMessage.Text = "Enter the minute of the dive, when this photo or video was shot during the dive:"
        Dim DialogResult = Dialog.ShowDialog

        ' Together with the HasValue check below, the input is applied only when the dialog
        ' returned True and the text is numeric.
        If DialogResult.HasValue = False OrElse DialogResult Then

            If IsNumeric(Dialog.txtInput.Text) AndAlso DialogResult.HasValue Then

                MinTime = Alrevo.Converter.Format.ToNumericDbl(Dialog.txtInput.Text)

                For Each PhotoItem In lstPhotoThumbs.SelectedItems
                    ' A file that cannot be updated is skipped silently, so the remaining selected
                    ' files are still processed.
                    Try
                        IO.File.SetLastWriteTime(PhotoItem.AbsolutePath, StartDate.AddMinutes(MinTime))
                    Catch ex As Exception
                    End Try
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a subtitle file from ProfileB for the video chosen in the dropdown, which is read
    ''' here instead of the thumbnail list's selection.
    ''' </summary>
    Private Sub cmnuPhotoSubAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmnuPhotoSubAdd.Click

        Dim SelectedPhoto As Photo = cmbPhotoDropdown.SelectedItem
        Dim TimeStamp As Date = SelectedPhoto.GetDate

        ' The video's date must lie strictly inside the dive window. The offset passed is seconds
        ' from StartDate; for example, a video dated 10:05 on a dive starting at 10:00 starts its
        ' subtitles at 300 s.
        If SelectedPhoto.IsVideo AndAlso TimeStamp > StartDate AndAlso TimeStamp < EndDate Then
            Export.Subtitles.Export(ProfileB, Export.Subtitles.GetSubtitleFile(SelectedPhoto.AbsolutePath), TimeStamp.Subtract(StartDate).TotalSeconds, SelectedPhoto.GetVideoDuration.TotalSeconds)
        End If

    End Sub

    ''' <summary>
    ''' Deletes the subtitle file for the dropdown's selected video, if one exists.
    ''' </summary>
    Private Sub cmnuPhotoSubRemove_Click(sender As Object, e As RoutedEventArgs) Handles cmnuPhotoSubRemove.Click
        Dim SelectedPhoto = CType(cmbPhotoDropdown.SelectedItem, Photo)
        Dim SubtitleFile = Export.Subtitles.GetSubtitleFile(SelectedPhoto.AbsolutePath)

        If SelectedPhoto.IsVideo AndAlso IO.File.Exists(SubtitleFile) Then
            IO.File.Delete(SubtitleFile)
        End If
    End Sub

    Private Sub txtPhotoDesc_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtPhotoDesc.TextChanged
        ' The keyboard-focus check keeps text set from code, such as the empty string written by
        ' ClearPhotos, from marking the photo as changed. Only typing by the user sets Changed,
        ' which SavePhotos reads.
        If txtPhotoDesc.IsKeyboardFocused AndAlso cmbPhotoDropdown.SelectedItem IsNot Nothing Then
            CType(cmbPhotoDropdown.SelectedItem, Photo).Description = txtPhotoDesc.Text
            CType(cmbPhotoDropdown.SelectedItem, Photo).Changed = True
            DataChanged = True
        End If
    End Sub

    Private Sub txtPhotoExif_Click(sender As Object, e As RoutedEventArgs) Handles txtPhotoExif.Click
        popPhotoExif.PlacementTarget = txtPhotoExif.tbbButton
        popPhotoExif.IsOpen = True
    End Sub

    ''' <summary>
    ''' Capture the mouse when it goes down (we'll release it on mouse-up...)
    ''' </summary>
    Private Sub imgPhoto_MouseLeftButtonDown(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs) Handles imgPhoto.MouseLeftButtonDown
        imgPhoto.CaptureMouse()
    End Sub

    ''' <summary>
    ''' Release the mouse and launch a picture viewer
    ''' </summary>
    Private Sub imgPhoto_MouseLeftButtonUp(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs) Handles imgPhoto.MouseLeftButtonUp
        ' The viewer opens only when the button is released over the image after being pressed on
        ' it, because capture is taken only in the mouse-down handler.
        If imgPhoto.IsMouseCaptured Then
            imgPhoto.ReleaseMouseCapture()

            OpenPhotoInViewer(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the worker thread over a snapshot array of photos passed as the argument. It loads
    ''' each thumbnail and adds a photo bookmark to Profile1 for each local photo shot during the
    ''' dive.
    ''' </summary>
    Private Sub PhotoWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles PhotoWorker.DoWork

        For Each ThumbScan As Photo In CType(e.Argument, Photo())

            ' CancelAsync from LoadPhotos or AddPhotos stops the scan here, between items, so a
            ' fresh run can start.
            If PhotoWorker.CancellationPending Then Exit For

            ThumbScan.LoadShellThumb()

            ' Thumbnails are still loaded for online items and when photos are hidden, but no
            ' marker is placed for them.
            If Profile1.ShowPhotos = False OrElse ThumbScan.IsOnlinePhoto Then Continue For

            Dim PicTime As Date = ThumbScan.GetDate()

            ' Dive seconds come from the photo's date minus StartDate. For a 10:00 start and a
            ' 45-minute dive, a photo at 10:12:30 gets a marker at 750 s, while one at 10:50 gets
            ' none.
            If PicTime > StartDate AndAlso PicTime < EndDate Then
                Dim PicSecs = PicTime.Subtract(StartDate).TotalSeconds
                Profile1.SetMarker(New Bookmark With {.Divetime = PicSecs, .Thumbnail = ThumbScan, .BookmarkType = Bookmark.eBookmarkType.Photo})
                ' Set only when at least one marker was added; otherwise Result stays Nothing.
                e.Result = True
            End If
        Next

    End Sub

    Private Sub PhotoWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles PhotoWorker.RunWorkerCompleted
        ' A Nothing result compares as False, so profiles are redrawn only when markers were
        ' added. The wait cursor set before the run is cleared in either case.
        If e.Result = True Then RefreshProfiles()
        lstPhotoThumbs.Cursor = Nothing
    End Sub

    ''' <summary>
    ''' Polls until the cancelled worker has finished, then starts it with the photo array queued in
    ''' Tag. The timer is disabled first so the queued run starts only once.
    ''' </summary>
    Private Sub PhotoTimer_Tick(sender As Object, e As EventArgs) Handles PhotoTimer.Tick
        If PhotoWorker.IsBusy = False Then
            PhotoTimer.Enabled = False
            PhotoWorker.RunWorkerAsync(PhotoTimer.Tag)
            PhotoTimer.Tag = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Open dive pictures in default application
    ''' </summary>
    Private Sub OpenPhotoInViewer(Optional ByVal TempPhoto As Photo = Nothing)
        ' Without an explicit photo, falls back to the dropdown's selection, but only while an
        ' image is actually shown.
        If TempPhoto Is Nothing AndAlso cmbPhotoDropdown.Items.Count > 0 AndAlso imgPhoto.Source IsNot Nothing Then
            TempPhoto = cmbPhotoDropdown.SelectedItem
        End If

        If TempPhoto IsNot Nothing Then
            ' Photos and online photos go to the built-in viewer, reusing an already open one if
            ' FormIsOpen returns it. YouTube links open in the browser, and any other file opens
            ' in its default application.
            If TempPhoto.IsPhoto(True) OrElse TempPhoto.IsOnlinePhoto Then
                Dim ImageWindow As frmImageViewer = Tools.SystemTools.FormIsOpen(GetType(frmImageViewer))
                If ImageWindow Is Nothing Then ImageWindow = New frmImageViewer
                ImageWindow.Owner = Me
                ' The viewer gets a new Photo built from the path rather than the list's own item.
                ImageWindow.SetCurrentImage(New Photo(TempPhoto.AbsolutePath))
                ImageWindow.Show()
            ElseIf TempPhoto.IsYouTubeVideo Then
                Tools.Web.OpenWebsite(TempPhoto.AbsolutePath)
            Else
                Tools.File.OpenFile(TempPhoto.AbsolutePath)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a new viewer each time from every dropdown item that is a photo, a video or a YouTube
    ''' video. It is shown and started only if at least one item qualified.
    ''' </summary>
    Private Sub StartSlideShow(Inverval As Double)

        Dim ImageWindow As New frmImageViewer()

        For Each TempFoto As Photo In cmbPhotoDropdown.Items
            If TempFoto.IsPhoto(True) OrElse TempFoto.IsVideo OrElse TempFoto.IsYouTubeVideo Then
                ImageWindow.AllImages.Add(New Photo(TempFoto.AbsolutePath))
            End If
        Next

        If ImageWindow.AllImages.Count > 0 Then
            ImageWindow.Owner = Me
            ImageWindow.Show()
            ImageWindow.StartSlideshow(Inverval)
        End If

    End Sub

    Private Sub LoadPhotos()

        Try

            ' ClearPhotos sets DataChanged to True, which is reset at the end unless a new dive is
            ' being added.
            ClearPhotos()
            DeletedPhotos.Clear()

            ' The same collection instance becomes the source of both lists, so later adds and
            ' removes through either one show up in both.
            Dim PhotoArr As ObservableCollection(Of Photo) = Logbook.Collections.GetPhotoList(LogID, True)

            cmbPhotoDropdown.ItemsSource = PhotoArr

            ' The dive window must be set before the worker starts, because DoWork compares each
            ' photo's date against StartDate and EndDate. EndDate adds the profile's dive time in
            ' minutes.
            StartDate = Converter.Format.CombineDateTime(cmbDivedate.EditValue, txtEntrytime.Text)
            EndDate = StartDate.AddMinutes(ProfileB.GetDiveTime)

            If cmbPhotoDropdown.Items.Count > 0 Then
                lstPhotoThumbs.ItemsSource = PhotoArr
                lstPhotoThumbs.Cursor = Cursors.Wait

                If cmbPhotoDropdown.Items.Count > 0 Then
                    lstPhotoThumbs.SelectedIndex = 0
                    lstPhotoThumbs.ScrollIntoView(lstPhotoThumbs.Items(0))
                End If

                ' A scan still running for earlier photos is cancelled, and the new array waits in
                ' PhotoTimer.Tag until PhotoTimer_Tick can start it.
                If PhotoWorker.IsBusy Then
                    PhotoWorker.CancelAsync()
                    PhotoTimer.Tag = PhotoArr.ToArray()
                    PhotoTimer.Enabled = True
                Else
                    PhotoWorker.RunWorkerAsync(PhotoArr.ToArray())
                End If

            End If

            If NewDiveAdded = False Then DataChanged = False

        Catch ex As Exception
            If NewDiveAdded = False Then DataChanged = False
            MessageBox.Show(ex.Message, "Photos", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub AddPhotoFiles()

        ' Lets the user pick several media files at once; paths are stored relative or absolute
        ' according to UseRelativePath.
        Dim Dialog As New Microsoft.Win32.OpenFileDialog With {.Filter = Tools.Graphic.GetMediaExtensions(True), .Multiselect = True}

        If Dialog.ShowDialog Then
            AddPhotos(Dialog.FileNames, UseRelativePath)
        End If

    End Sub

    ''' <summary>
    ''' Adds a single online item entered as text. It is accepted only when Photo.IsOnlinePhoto
    ''' approves the text and the dialog returned True. URLs are never turned into relative paths.
    ''' </summary>
    Private Sub AddPhotoURL()

        Dim Dialog As New frmTaskDialog()
        Dialog.Title = lngDLL.LoadText(18032)
        Dialog.picIcon.Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Ribbon/OpenURL32x32.png")
        Dialog.Owner = Me
        Dialog.lblHeader.Text = lngDLL.LoadText(21021)
        Dialog.lblMessage.Text = lngDLL.LoadText(21022)
        Dim DialogResult = Dialog.ShowDialog

        If DialogResult.HasValue = False OrElse DialogResult Then

            If Photo.IsOnlinePhoto(Dialog.txtInput.Text) AndAlso DialogResult.HasValue Then
                AddPhotos(New String() {Dialog.txtInput.Text}, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' New items get ID -1, which marks them as not yet in the database. RemovePhotos then skips
    ''' recording them for deletion, and SavePhotos finds no row for them and inserts one.
    ''' </summary>
    Private Sub AddPhotos(PhotoArr() As String, RelativePath As Boolean)

        Dim TempPhoto As Photo
        Dim Photos = CType(cmbPhotoDropdown.ItemsSource, ObservableCollection(Of Photo))
        Dim ThumbImage As BitmapImage = Tools.SystemTools.GetImageFromResource("Controls/Images/Thumb.png")

        ' With no photos loaded yet the ItemsSource is Nothing, so a new collection is created and
        ' assigned to both lists below.
        If Photos Is Nothing Then Photos = New ObservableCollection(Of Photo)

        For Each PhotoPath As String In PhotoArr
            TempPhoto = New Photo(-1, CType(IIf(RelativePath, Photo.GetRelativePath(PhotoPath), PhotoPath), String), "", True)
            ' A placeholder image is shown until the worker loads the real thumbnail.
            TempPhoto.PhotoImage = ThumbImage
            If TempPhoto.IsYouTubeVideo Then TempPhoto.Description = Tools.Web.GetYouTubeTitle(TempPhoto.Path)
            Photos.Add(TempPhoto)
        Next

        cmbPhotoDropdown.ItemsSource = Photos
        lstPhotoThumbs.ItemsSource = Photos

        lstPhotoThumbs.SelectedIndex = lstPhotoThumbs.Items.Count - 1
        lstPhotoThumbs.ScrollIntoView(lstPhotoThumbs.Items(lstPhotoThumbs.Items.Count - 1))
        lstPhotoThumbs.Cursor = System.Windows.Input.Cursors.Wait

        If PhotoWorker.IsBusy Then
            PhotoWorker.CancelAsync()
            PhotoTimer.Tag = Photos.ToArray()
            PhotoTimer.Enabled = True
        Else
            PhotoWorker.RunWorkerAsync(Photos.ToArray())
        End If

        DataChanged = True
    End Sub

    Private Sub RemovePhotos()

        ' Removes the selected photos from the shared collection. Saved ones (ID above -1) are
        ' queued in DeletedPhotos for SavePhotos.
        Dim RemoveList As New List(Of Integer)
        Dim TempPhoto As Photo

        Dim Photos = CType(lstPhotoThumbs.ItemsSource, ObservableCollection(Of Photo))

        If cmbPhotoDropdown.Items.Count > 0 Then

            If lstPhotoThumbs.SelectedItems.Count > 1 Then

                'Remove multiple photos
                For Each TempPhoto In lstPhotoThumbs.SelectedItems
                    If TempPhoto.ID > -1 Then DeletedPhotos.Add(TempPhoto.ID)
                    RemoveList.Add(lstPhotoThumbs.Items.IndexOf(TempPhoto))
                Next

                ' Indices are removed from highest to lowest so earlier removals do not shift the
                ' ones still to come. Selected indices 1 and 3 remove 3 first, then 1.
                RemoveList.Sort()
                RemoveList.Reverse()

                For Each SelectedPhoto In RemoveList
                    Photos.RemoveAt(SelectedPhoto)
                Next
            Else

                ' With a single selection, the dropdown's selected item is the one removed.
                TempPhoto = CType(cmbPhotoDropdown.SelectedItem, Photo)

                If TempPhoto.ID > -1 Then DeletedPhotos.Add(TempPhoto.ID)

                Photos.Remove(TempPhoto)
            End If

            ' When the list becomes empty, the controls are reset; otherwise the first photo is
            ' selected.
            If cmbPhotoDropdown.Items.Count = 0 Then
                ClearPhotos()
            Else
                cmbPhotoDropdown.SelectedIndex = 0
            End If

            DataChanged = True
        End If

    End Sub

    ''' <summary>
    ''' Detaches both lists and blanks the EXIF, description and image controls, then marks the dive
    ''' as changed.
    ''' </summary>
    Private Sub ClearPhotos()

        'Remove all photos
        cmbPhotoDropdown.ItemsSource = Nothing
        lstPhotoThumbs.ItemsSource = Nothing

        txtPhotoExif.Text = ""
        txtPhotoExif2.Text = ""
        txtPhotoExif.tbbButton.IsEnabled = False

        txtPhotoDesc.Text = ""
        imgPhoto.Source = Nothing
        DataChanged = True

    End Sub

    ''' <summary>
    ''' Writes pending photo changes for a dive. Each deleted row's UUID is recorded in
    ''' DeletedRecords with a UTC timestamp before the row is removed. LogDB.DBTable holds the
    ''' result of the latest LoadData, so the table is queried again before each read.
    ''' </summary>
    Private Sub SavePhotos(ByVal DiveID As Integer)

        Dim TempRow As DataRow

        'Remove all photos
        If cmbPhotoDropdown.Items.Count = 0 Then
            LogDB.LoadData("SELECT UUID FROM Pictures WHERE LogID=" & DiveID.ToString, "Pictures")

            For Each TempRow In LogDB.DBTable.Rows
                LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')", LogDB.GetNextID("DeletedRecords"), TempRow("UUID"), DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
            Next

            LogDB.SQLQuery(String.Format("DELETE From Pictures WHERE LogID={0}", DiveID))
            Exit Sub
        End If

        'Delete others
        If DeletedPhotos.Count > 0 Then

            For Each DeleteID As Integer In DeletedPhotos
                LogDB.LoadData("SELECT UUID FROM Pictures WHERE ID=" & DeleteID.ToString, "Pictures")

                For Each TempRow In LogDB.DBTable.Rows
                    LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')", LogDB.GetNextID("DeletedRecords"), TempRow("UUID"), DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
                Next

                LogDB.SQLQuery(String.Format("DELETE From Pictures WHERE ID={0} AND LogID={1}", DeleteID, DiveID))
            Next

            ' Cleared after processing so a later save does not repeat the deletions.
            DeletedPhotos.Clear()
        End If

        For Each PhotoListItem As Photo In cmbPhotoDropdown.Items

            ' Only photos flagged Changed are written: new items added through AddPhotos and
            ' descriptions edited in txtPhotoDesc.
            If PhotoListItem.Changed Then
                LogDB.LoadData(String.Format("SELECT * From Pictures WHERE ID={0} AND LogID={1}", PhotoListItem.ID, DiveID), "Pictures")

                ' No row for this ID and dive means a new photo, which is inserted with a fresh ID
                ' and UUID. For an existing row only the description and timestamp are updated,
                ' not the path.
                If LogDB.DBTable.Rows.Count = 0 Then
                    TempRow = LogDB.DBTable.NewRow
                    TempRow("ID") = LogDB.GetNextID("Pictures")
                    TempRow("LogID") = DiveID
                    TempRow("Path") = PhotoListItem.Path
                    TempRow("Description") = PhotoListItem.Description
                    TempRow("UUID") = Guid.NewGuid
                    TempRow("Updated") = DateTime.UtcNow
                    LogDB.DBTable.Rows.Add(TempRow)
                Else
                    TempRow = LogDB.DBTable.Rows(0)
                    TempRow("Description") = PhotoListItem.Description
                    TempRow("Updated") = DateTime.UtcNow
                End If

                LogDB.UpdateData(LogDB.DBDataSet, "Pictures", LogDB.DBDataAdapterOle)
            End If
        Next

    End Sub
#End Region

#Region "Equipment"

    Private Sub lstEquipment_MenuClick(sender As Object, e As RoutedEventArgs) Handles lstEquipment.MenuClick

        ' Opens a popup listing saved equipment sets. Its height gives each row 19 units scaled by
        ' the DPI factor, plus 3. For example, 4 sets at a factor of 1.25 give 19 × 1.25 × 4 + 3 =
        ' 98.
        Dim DPIResize As System.Windows.Size = Tools.Graphic.GetDPIFactor(Me)
        lstEquipmentSet.ItemsSource = lstEquipment.GetEquipmentSetNames(True)
        lstEquipmentSet.Height = 19 * DPIResize.Height * lstEquipmentSet.Items.Count + 3

        ' The label is shown only when there are no saved sets.
        lblEquipmentSet.Visibility = Converter.Format.BooleanToVisibility(lstEquipmentSet.Items.Count = 0)

        popEquipment.PlacementTarget = lstEquipment.tbbSelectSet
        popEquipment.IsOpen = True
    End Sub

    Private Sub btnEquipmentSetNew_Click(sender As Object, e As RoutedEventArgs) Handles btnEquipmentSetNew.Click

        Dim dlgSaveEquipSet As New frmTaskDialog
        dlgSaveEquipSet.Title = lngDLL.LoadText(18726)
        dlgSaveEquipSet.picIcon.Source = Tools.SystemTools.GetImageFromResource("Images/Main/Equipment32x32.png")
        dlgSaveEquipSet.Owner = Me
        dlgSaveEquipSet.lblHeader.Text = lngDLL.LoadText(18725)
        dlgSaveEquipSet.lblMessage.Text = lngDLL.LoadText(18727)
        Dim DialogResult = dlgSaveEquipSet.ShowDialog

        If DialogResult Then

            ' A set name must be non-empty and pass Tools.File.IsValid; otherwise an error is
            ' shown and nothing is saved.
            If dlgSaveEquipSet.txtInput.Text = "" OrElse Tools.File.IsValid(dlgSaveEquipSet.txtInput.Text) = False Then
                MessageBox.Show(lngDLL.LoadText(18734), lngDLL.LoadText(18725), MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            lstEquipment.SaveEquipmentSet(dlgSaveEquipSet.txtInput.Text, "")
        End If
    End Sub

    Private Sub lstEquipmentSet_ItemClick(sender As Object, e As MouseButtonEventArgs)
        lstEquipment.LoadEquipmentSet(CType(sender, ListBoxItem).Content)
        ' Resetting the selection leaves no set highlighted after it has been loaded.
        lstEquipmentSet.SelectedIndex = -1
    End Sub

    Private Sub lstEquipmentSet_ItemDelete(sender As Object, e As MouseButtonEventArgs)
        ' The set name comes from the clicked Border's DataContext, meaning the bound list item.
        Dim SetName As String = CType(sender, Border).DataContext

        If MessageBox.Show(lngDLL.LoadText(18729, SetName), lngDLL.LoadText(18726), MessageBoxButton.YesNo, MessageBoxImage.Error, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
            lstEquipment.DeleteEquipmentSet(SetName)
        End If

        ' Marks the click handled so it goes no further up the element tree once the delete button
        ' has acted.
        e.Handled = True
    End Sub

#End Region

#Region "Signature"

    ''' <summary>
    ''' Sets up the three signature boxes for display only, with drawing off, a hand cursor and the
    ''' theme's AccentColor. Boxes 2 and 3 also get a 1.5 line thickness.
    ''' </summary>
    Private Sub SetupSignature()

        'Configure signature box 1
        Signature1.SignatureColor = System.Windows.Application.Current.Resources("AccentColor")
        Signature1.Cursor = Cursors.Hand
        Signature1.IsDrawingEnabled = False
        Signature1.Refresh(True)

        'Configure signature box 2
        Signature2.SignatureColor = System.Windows.Application.Current.Resources("AccentColor")
        Signature2.Cursor = Cursors.Hand
        Signature2.IsDrawingEnabled = False
        Signature2.SignatureThickness = 1.5
        Signature2.Refresh(True)

        'Configure signature box 3
        Signature3.SignatureColor = System.Windows.Application.Current.Resources("AccentColor")
        Signature3.Cursor = Cursors.Hand
        Signature3.IsDrawingEnabled = False
        Signature3.SignatureThickness = 1.5
        Signature3.Refresh(True)

    End Sub

    ''' <summary>
    ''' Saves the high-resolution signature from Signature1 and the stamp image into the dive's
    ''' Signature row, creating the row if needed.
    ''' </summary>
    Private Sub SaveHighResSigStamp(ByVal DiveID As Integer)
        Dim SigRow As DataRow
        Dim ResImage As System.Drawing.Image
        Dim ImageBlob As Object = Nothing

        LogDB.LoadData("SELECT * From Signature WHERE LogID=" & DiveID, "Signature")

        'Save Stamp
        If IO.File.Exists(imgStamp.ImagePath) Then

            ' The stamp is reduced to a thumbnail within 300 by 300. PNG files stay PNG and any
            ' other extension is stored as JPEG.
            ResImage = Tools.Graphic.GenerateThumbnail(imgStamp.ImagePath, 300, 300)

            If imgStamp.ImagePath.ToLower.EndsWith(".png") Then
                ImageBlob = Tools.Database.ImageToBlob(ResImage, System.Drawing.Imaging.ImageFormat.Png)
            Else
                ImageBlob = Tools.Database.ImageToBlob(ResImage, System.Drawing.Imaging.ImageFormat.Jpeg)
            End If

            ResImage.Dispose()

        ElseIf imgStamp.Source Is Nothing Then

            ImageBlob = DBNull.Value
        End If

        ' A new row is created only when there is a signature or a stamp to store, so dives
        ' without either get no Signature row.
        If LogDB.DBTable.Rows.Count = 0 AndAlso (Signature1.SignatureStringHighRes <> "" OrElse imgStamp.Source IsNot Nothing) Then

            SigRow = LogDB.DBTable.NewRow
            SigRow("ID") = LogDB.GetNextID("Signature")
            SigRow("LogID") = DiveID
            SigRow("Signature") = Signature1.SignatureStringHighRes

            If ImageBlob IsNot Nothing Then SigRow("Stamp") = ImageBlob

            SigRow("UUID") = Guid.NewGuid
            SigRow("Updated") = DateTime.UtcNow
            LogDB.DBTable.Rows.Add(SigRow)
            LogDB.UpdateData(LogDB.DBTable)
        ElseIf LogDB.DBTable.Rows.Count > 0 Then

            ' An existing row always gets the current signature string, even an empty one, and a
            ' new Updated time.
            SigRow = LogDB.DBTable.Rows(0)
            SigRow("Signature") = Signature1.SignatureStringHighRes

            If ImageBlob IsNot Nothing Then SigRow("Stamp") = ImageBlob

            SigRow("Updated") = DateTime.UtcNow
            LogDB.UpdateData(LogDB.DBTable)
        End If
    End Sub

#End Region

End Class
End Namespace
