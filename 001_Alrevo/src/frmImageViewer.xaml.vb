' Shows one photo or a list of logbook photos in a WPF window, with zoom, pan, rotate, full screen
' and a timed slideshow. ShowImage picks an entry from the list and SetImage loads its bitmap,
' resets the zoom, and fills the sidebar with file size, Exif text and, when the Exif holds GPS
' data, a map pin. The zoom slider is the single source of the display scale: mouse wheel, pinch
' and the slider all change its value, and its handler resizes the image and re-centres the scroll
' position. Mouse and touch dragging pan the ScrollViewer from a remembered start point. The
' slideshow chains timer ticks, a fade-out storyboard and a fade-in storyboard to step through the
' list until its last entry.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports DevExpress.Xpf.DocumentViewer
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsPresentation
Imports Alrevo.Common

Namespace Alrevo
Public Class frmImageViewer

    ''' <summary>
    ''' Map shown at the top of the sidebar; it is created here, then placed and configured in the
    ''' constructor and kept collapsed until a photo carries GPS coordinates.
    ''' </summary>
    Private WithEvents GMap1 As New GMapControl
    ''' <summary>
    ''' Created by StartSlideshow; Nothing until a slideshow has been started.
    ''' </summary>
    Private WithEvents SlideshowTimer As Forms.Timer
    Private WithEvents FadeOutAnimation As Media.Animation.Storyboard
    Private WithEvents FadeInAnimation As Media.Animation.Storyboard
    Private FullScreen As Boolean
    Private MouseWheelZooms As Boolean = True
    Private MouseDragStartPoint As Point
    Private MouseWasDragged As Boolean
    Private PinchIsActive As Boolean = False
    ''' <summary>
    ''' Id of the first finger that touched the image, or -1 when no finger is tracked.
    ''' </summary>
    Private FirstTouchID As Integer = -1
    ''' <summary>
    ''' Distinct ids of the fingers currently down; single-finger panning requires exactly one
    ''' entry.
    ''' </summary>
    Private TouchIDList As New List(Of Integer)
    Private ScrollStartOffset As Point
    ''' <summary>
    ''' Sidebar column width saved before the column is collapsed to zero, by both the sidebar
    ''' toggle and full screen, so it can be restored later.
    ''' </summary>
    Private SidebarWith As New GridLength(200)
    Private CurrentImage As Logbook.Photo
    ''' <summary>
    ''' Set from the current file's image DPI factor, or 1 when the file does not exist.
    ''' </summary>
    Private DPIFac As Double = 1
    ''' <summary>
    ''' Single map pin; it is created at 0,0 in SetupMap and moved to each photo's GPS position in
    ''' SetImage.
    ''' </summary>
    Private PhotoMarker As GMapMarker
    Private CurImageIndex As Integer = 0
    ''' <summary>
    ''' Current rotation in degrees, always 0, 90, 180 or 270.
    ''' </summary>
    Private RotAngle As Double = 0
    Private m_AllImages As New List(Of Logbook.Photo)

    ''' <summary>
    ''' Returns and replaces the list reference itself, so a list assigned here is the same instance
    ''' that SetCurrentImage clears and that ShowImage and the slideshow index into.
    ''' </summary>
    Public Property AllImages As List(Of Logbook.Photo)
        Get
            Return m_AllImages
        End Get
        Set(value As List(Of Logbook.Photo))
            m_AllImages = value
        End Set
    End Property

    ''' <summary>
    ''' Makes the given photo the only entry of the list and displays it.
    ''' </summary>
    Public Sub SetCurrentImage(ByVal NewPhoto As Logbook.Photo)
        m_AllImages.Clear()
        m_AllImages.Add(NewPhoto)
        ShowImage(0)
    End Sub

    ''' <summary>
    ''' An ID at or beyond the list count is ignored, leaving the current image and index unchanged.
    ''' </summary>
    Public Sub ShowImage(ByVal ID As Integer)
        If m_AllImages.Count > ID Then
            CurrentImage = m_AllImages(ID)
            CurImageIndex = ID
            SetImage()
        End If
    End Sub

    ''' <summary>
    ''' Interval is in milliseconds and is truncated to an integer for the WinForms timer.
    ''' </summary>
    Public Sub StartSlideshow(ByVal Interval As Double)
        tbbSlideshow.Visibility = Windows.Visibility.Visible
        tbbSlideshow.IsChecked = True
        ' Both storyboards must be loaded before the timer starts, because the Tick handler begins
        ' FadeOutAnimation; assigning them to WithEvents fields also hooks
        ' FadeOutAnimation_Completed.
        FadeOutAnimation = CType(Resources.Item("FadeOut"), Media.Animation.Storyboard)
        FadeInAnimation = CType(Resources.Item("FadeIn"), Media.Animation.Storyboard)
        ' The slideshow always starts in full screen from the first image in the list.
        ToggleFullscreen()
        ShowImage(0)
        SlideshowTimer = New Forms.Timer() With {.Interval = CInt(Interval)}
        SlideshowTimer.Start()
    End Sub

    Private Sub StopSlideshow()
        SlideshowTimer.Stop()
        tbbSlideshow.IsChecked = False
        ' Leaves full screen only if it is still active, so ending a slideshow after the user
        ' already left full screen does not re-enter it.
        If FullScreen Then ToggleFullscreen()
    End Sub

    Public Sub New()
        InitializeComponent()
        Dim ScreenRect As System.Drawing.Rectangle = My.Computer.Screen.WorkingArea
        ' This local Size holds the monitor DPI factor and hides the Double field of the same name
        ' inside the constructor.
        Dim DPIFac As Size = Tools.Graphic.GetDPIFactor(MainForm)
        ' Sizes the window to 80 percent of the working area in device-independent units and
        ' centres it; for example, a 1920 wide area at factor 1.25 gives a width of 1228.8 and a
        ' left edge of 768 minus 614.4, which is 153.6.
        Me.Width = ScreenRect.Width / DPIFac.Width * 0.8
        Me.Height = ScreenRect.Height / DPIFac.Height * 0.8
        Left = ScreenRect.Width / DPIFac.Width / 2 - Me.Width / 2
        Top = ScreenRect.Height / DPIFac.Height / 2 - Me.Height / 2
        GMap1.Margin = New Thickness(0, -2, 0, 6)
        GMap1.Visibility = Windows.Visibility.Collapsed
        ' Inserts the map as the first child of the sidebar grid, in row 0, whose height SetImage
        ' switches between 0 and 150.
        grdSidebar.Children.Insert(0, GMap1)
        grdSidebar.SetRow(GMap1, 0)
        SetupMap()
    End Sub

    Private Sub frmImageViewer_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Loaded
        ' Applies the sidebar border adjustment when the system is older than Vista or runs
        ' without visual themes.
        If Not Tools.SystemTools.RunsOnVista OrElse Not Tools.SystemTools.AppIsThemed Then ModifyForXP()
        Translate()
    End Sub

    Private Sub frmImageViewer_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Closed
        If SlideshowTimer IsNot Nothing Then
            SlideshowTimer.Stop()
            SlideshowTimer.Dispose()
        End If
    End Sub

    Private Sub frmImageViewer_KeyUp(ByVal sender As Object, ByVal e As Input.KeyEventArgs) Handles MyBase.KeyUp
        ' Escape leaves full screen first and closes the window only when not in full screen; F11
        ' and Enter toggle full screen independently of this.
        If FullScreen AndAlso e.Key = Input.Key.Escape Then
            ToggleFullscreen()
        ElseIf Not FullScreen AndAlso e.Key = Input.Key.Escape Then
            Me.Close()
        End If
        If e.Key = Input.Key.F11 OrElse e.Key = Key.Return Then ToggleFullscreen()
    End Sub

    Private Sub ModifyForXP()
        brdSidebar.BorderThickness = New Thickness(1, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Loads every caption and tooltip from the language library by numeric text id; the Open With
    ''' menu is expected to contain at least two MenuItem entries.
    ''' </summary>
    Private Sub Translate()
        With lngDLL
            Me.Title = .LoadText(21012)
            tbbCopy.Text = .LoadText(18096)
            tbbPrint.Text = .LoadText(2061)
            tbbSave.Text = .LoadText(21013)
            tbbFullscreen.Text = .LoadText(21014)
            tbbFullscreen.ToolTip = Tools.SystemTools.GetShortcutString(.LoadText(21014), Forms.Shortcut.F11)
            tbbSidebar.Text = .LoadText(3014)
            tbbAutosize.ToolTip = .LoadText(4524)
            tbbRotateRight.ToolTip = .LoadText(21023)
            tbbRotateLeft.ToolTip = .LoadText(21024)
            tbbShare.Text = .LoadText(18312)
            tbbOpenWith.Text = .LoadText(4557)
            tbbSlideshow.Text = .LoadText(18165)
            CType(tbbOpenWith.Items(0), MenuItem).Header = .LoadText(21004)
            CType(tbbOpenWith.Items(1), MenuItem).Header = .LoadText(21005)
        End With
    End Sub

    Private Sub SetImage()
        ' Forces a full garbage collection before the next bitmap is loaded, so memory held by the
        ' replaced image can be reclaimed first.
        GC.Collect()
        ' The scaled image source is tried first and PhotoImage is the fallback; if both are
        ' Nothing the method leaves the view and labels untouched.
        picImage.Source = CurrentImage.GetImageSource(1000)
        If picImage.Source Is Nothing Then picImage.Source = CurrentImage.PhotoImage
        If picImage.Source IsNot Nothing Then
            ' Reapplies the current autosize or actual-size layout to the new bitmap by calling
            ' the click handler directly, which resets the zoom slider to 0.
            tbbAutosize_Click(Nothing, Nothing)
            lblImagesize.Text = String.Format("{0} x {1} Pixel", CType(picImage.Source, BitmapSource).PixelWidth, CType(picImage.Source, BitmapSource).PixelHeight)
            ' The file-based details, the background button and the map are only available for a
            ' file on disk; otherwise they are cleared and the DPI factor reverts to 1.
            If IO.File.Exists(CurrentImage.AbsolutePath) Then
                tbbSetBackground.IsEnabled = True
                DPIFac = Tools.Graphic.GetImageDPIFactor(CurrentImage.AbsolutePath)
                lblFilesize.Text = Tools.File.FormatFileSize(Tools.File.GetFileSize(CurrentImage.AbsolutePath))
                ' Exif is read only for local files that count as photos; online photos and other
                ' files get no map.
                If Not CurrentImage.IsOnlinePhoto AndAlso CurrentImage.IsPhoto(True) Then
                    Using ex As New Tools.Exif(CurrentImage.AbsolutePath)
                        lblExif.Text = ex.ToString
                        ' A latitude or longitude of exactly 0 is treated as no position, so the
                        ' map stays hidden for such points.
                        If ex.IsValid AndAlso Not ex.GpsLatitude = 0 AndAlso Not ex.GpsLongitude = 0 Then
                            Me.PhotoMarker.Position = New PointLatLng(ex.GpsLatitude, ex.GpsLongitude)
                            Me.GMap1.ZoomAndCenterMarkers(0)
                            Me.GMap1.Visibility = Windows.Visibility.Visible
                            ' Row 0 of the sidebar grid holds the map, so giving it 150 units
                            ' shows the map and 0 hides it.
                            Me.grdSidebar.RowDefinitions(0).Height = New GridLength(150)
                        Else
                            Me.GMap1.Visibility = Visibility.Collapsed
                            Me.grdSidebar.RowDefinitions(0).Height = New GridLength(0)
                        End If
                    End Using
                Else
                    Me.GMap1.Visibility = Visibility.Collapsed
                    Me.grdSidebar.RowDefinitions(0).Height = New GridLength(0)
                End If
            Else
                tbbSetBackground.IsEnabled = False
                DPIFac = 1
                lblFilesize.Text = ""
                lblExif.Text = ""
                Me.GMap1.Visibility = Visibility.Collapsed
                Me.grdSidebar.RowDefinitions(0).Height = New GridLength(0)
            End If
            ' The full path is shown even when the file does not exist.
            lblFilename.Text = CurrentImage.AbsolutePath
        End If
    End Sub

    Private Sub ToggleFullscreen()
        If Not FullScreen Then
            ' The window is returned to Normal before the style change so the borderless Maximized
            ' state is applied fresh rather than on an already maximized bordered window.
            Me.WindowState = Windows.WindowState.Normal
            Me.WindowStyle = Windows.WindowStyle.None
            Me.WindowState = Windows.WindowState.Maximized
            Me.ResizeMode = Windows.ResizeMode.NoResize
            Me.Background = New Media.SolidColorBrush(Media.Colors.Black)
            ' The cursor is hidden only in autosize mode, and the exit branch shows it under the
            ' same condition, so Hide and Show stay paired as long as autosize is not toggled in
            ' between.
            If tbbAutosize.IsChecked Then Forms.Cursor.Hide()
            brdToolbar.Visibility = Visibility.Collapsed
            StatusBar1.Visibility = Visibility.Collapsed
            ' Saves the sidebar width before collapsing it, so the exit branch can restore the
            ' same width.
            If tbbSidebar.IsChecked Then
                SidebarWith = grdMain.ColumnDefinitions(1).Width
                grdMain.ColumnDefinitions(1).Width = New GridLength(0)
            End If
            FullScreen = True
        Else
            Me.WindowStyle = Windows.WindowStyle.SingleBorderWindow
            Me.WindowState = Windows.WindowState.Normal
            Me.ResizeMode = Windows.ResizeMode.CanResize
            Me.Background = CType(Windows.Application.Current.Resources("WindowBackground1"), Media.Brush)
            If tbbAutosize.IsChecked Then Forms.Cursor.Show()
            ' The exit button is collapsed on leaving full screen; TouchUp toggles its visibility
            ' while in full screen.
            btnExitFullscreen.Visibility = Visibility.Collapsed
            brdToolbar.Visibility = Visibility.Visible
            StatusBar1.Visibility = Visibility.Visible
            If tbbSidebar.IsChecked Then grdMain.ColumnDefinitions(1).Width = SidebarWith
            FullScreen = False
        End If
    End Sub

    ''' <summary>
    ''' Configures the OpenStreetMap provider, left-button dragging, zoom from 1 to 17 starting at
    ''' 15, and one pin marker; any exception is shown in a message box instead of stopping
    ''' construction.
    ''' </summary>
    Private Sub SetupMap()
        Try
            Dim PinPoint As New PointLatLng(0, 0)
            Dim PinPoint1 As New Image
            Me.GMap1.MapProvider = GMapProviders.OpenStreetMap
            Me.GMap1.DragButton = Input.MouseButton.Left
            Me.GMap1.MouseWheelZoomType = MouseWheelZoomType.MousePositionWithoutCenter
            Me.GMap1.IgnoreMarkerOnMouseWheel = True
            Me.GMap1.MinZoom = 1
            Me.GMap1.MaxZoom = 17
            Me.GMap1.Zoom = 15
            Me.GMap1.ShowCenter = False
            PinPoint1.Stretch = Media.Stretch.None
            PinPoint1.Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinSearch1.png")
            Me.PhotoMarker = New GMapMarker(PinPoint)
            PhotoMarker.Shape = PinPoint1
            ' Shifts the pin image up by 24 units relative to the marker position.
            Me.PhotoMarker.Offset = New Point(0, -24)
            Me.GMap1.Markers.Add(Me.PhotoMarker)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

#Region "Events"

    Private Sub tbbCopy_Click(sender As Object, e As RoutedEventArgs) Handles tbbCopy.Click
        If picImage.Source Is Nothing Then Exit Sub
        Clipboard.SetImage(picImage.Source)
    End Sub

    Private Sub tbbPrint_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles tbbPrint.Click
        If picImage.Source Is Nothing Then Exit Sub
        ' Prints the displayed source converted to a GDI bitmap, using the photo description.
        Printing.Print.Image(Tools.Graphic.BitmapSourceToBitmap(picImage.Source), CurrentImage.Description)
    End Sub

    Private Sub tbbSave_Click(sender As Object, e As RoutedEventArgs) Handles tbbSave.Click
        If picImage.Source Is Nothing Then Exit Sub
        Tools.Graphic.SaveImage(picImage.Source)
    End Sub

    Private Sub tbbFullscreen_Click(sender As Object, e As RoutedEventArgs) Handles tbbFullscreen.Click
        ToggleFullscreen()
    End Sub

    ''' <summary>
    ''' Also called from SetImage with Nothing arguments; both branches depend only on the checkbox
    ''' state. Checked fits the image to the viewport, never larger than its pixel size, with
    ''' scrollbars and the slider disabled; unchecked shows actual pixel size with scrollbars and
    ''' the slider enabled.
    ''' </summary>
    Private Sub tbbAutosize_Click(sender As Object, e As RoutedEventArgs) Handles tbbAutosize.Click
        If tbbAutosize.IsChecked Then
            ' The slider is reset before it is disabled, so its ValueChanged handler still sees a
            ' consistent value.
            sldZoom.Value = 0
            picImage.Width = Double.NaN
            picImage.Height = Double.NaN
            If picImage.Source IsNot Nothing Then picImage.MaxWidth = CType(picImage.Source, BitmapSource).PixelWidth
            If picImage.Source IsNot Nothing Then picImage.MaxHeight = CType(picImage.Source, BitmapSource).PixelHeight
            picImage.HorizontalAlignment = HorizontalAlignment.Stretch
            picImage.VerticalAlignment = VerticalAlignment.Stretch
            scrImage.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
            scrImage.VerticalScrollBarVisibility = ScrollBarVisibility.Disabled
            sldZoom.IsEnabled = False
        Else
            If picImage.Source IsNot Nothing Then picImage.Width = CType(picImage.Source, BitmapSource).PixelWidth
            If picImage.Source IsNot Nothing Then picImage.Height = CType(picImage.Source, BitmapSource).PixelHeight
            picImage.MaxWidth = Double.PositiveInfinity
            picImage.MaxHeight = Double.PositiveInfinity
            picImage.HorizontalAlignment = HorizontalAlignment.Center
            picImage.VerticalAlignment = VerticalAlignment.Center
            scrImage.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
            scrImage.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
            sldZoom.IsEnabled = True
            sldZoom.Value = 0
        End If
    End Sub

    ''' <summary>
    ''' Steps clockwise through 0, 90, 180, 270 and wraps from 270 back to 0; a LayoutTransform is
    ''' used so the layout accounts for the rotated size.
    ''' </summary>
    Private Sub tbbRotateRight_Click(sender As Object, e As RoutedEventArgs) Handles tbbRotateRight.Click
        Dim NewRot As Media.RotateTransform
        If RotAngle < 270 Then
            RotAngle += 90
        Else
            RotAngle = 0
        End If
        NewRot = New Media.RotateTransform(RotAngle)
        picImage.LayoutTransform = NewRot
    End Sub

    ''' <summary>
    ''' Steps the other way and wraps from 0 to 270.
    ''' </summary>
    Private Sub tbbRotateLeft_Click(sender As Object, e As RoutedEventArgs) Handles tbbRotateLeft.Click
        Dim NewRot As Media.RotateTransform
        If RotAngle > 0 Then
            RotAngle -= 90
        Else
            RotAngle = 270
        End If
        NewRot = New Media.RotateTransform(RotAngle)
        picImage.LayoutTransform = NewRot
    End Sub

    ''' <summary>
    ''' Runs after the toggle button has changed its state, so unchecked means the sidebar is being
    ''' hidden and its current width must be saved.
    ''' </summary>
    Private Sub tbbSidebar_Click(sender As Object, e As RoutedEventArgs) Handles tbbSidebar.Click
        If Not tbbSidebar.IsChecked Then
            SidebarWith = grdMain.ColumnDefinitions(1).Width
            grdMain.ColumnDefinitions(1).Width = New GridLength(0)
        Else
            grdMain.ColumnDefinitions(1).Width = SidebarWith
        End If
    End Sub

    Private Sub tbbSetBackground_Click(sender As Object, e As RoutedEventArgs) Handles tbbSetBackground.Click
        If Not CurrentImage.Exists Then Exit Sub
        ' Uses the photo file as the main window background, filling it uniformly and cropping any
        ' excess, and stores both the background mode and the image path in the settings so the
        ' choice persists.
        MainForm.brdBackground.Background = New Media.ImageBrush(New Media.Imaging.BitmapImage(New Uri(CurrentImage.AbsolutePath))) With {
                .Stretch = Media.Stretch.UniformToFill
            }
        Settings.SaveString("Mainwindow", "Background", "4")
        Settings.SaveString("Mainwindow", "BackgroundImage", CurrentImage.AbsolutePath)
    End Sub

    ''' <summary>
    ''' Online photos are shared by URI and link, local photos that exist on disk by bitmap and file
    ''' path; any other image is shared with its path as description only.
    ''' </summary>
    Private Sub tbbShare_Click(sender As Object, e As RoutedEventArgs) Handles tbbShare.Click
        If Tools.Share.IsSupported Then
            Dim shr As New Tools.Share(New Interop.WindowInteropHelper(Me).Handle, ProgramTitle)
            shr.Description = CurrentImage.AbsolutePath
            If CurrentImage.IsOnlinePhoto Then
                shr.SharedBitmapUri = New Uri(CurrentImage.AbsolutePath)
                shr.SharedLink = CurrentImage.AbsolutePath
            ElseIf CurrentImage.IsPhoto(True) AndAlso IO.File.Exists(CurrentImage.AbsolutePath) Then
                shr.SharedBitmapPath = CurrentImage.AbsolutePath
                shr.SharedFilePath = CurrentImage.AbsolutePath
            End If
            shr.ShowShareUI()
        Else
            MessageBox.Show("Sharing is only supported on Windows 8 or higher.", "Share", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub tbbOpenWith_MenuItemClick(sender As Object, e As RoutedEventArgs) Handles tbbOpenWith.MenuItemClick
        ' The selected menu item is identified by its Tag string.
        Select Case CType(sender, MenuItem).Tag.ToString
            Case "mnuOpenDefault"
                ' Online photos open as web pages; local ones open with the default file handler.
                If CurrentImage.IsOnlinePhoto Then
                    Tools.Web.OpenWebsite(CurrentImage.AbsolutePath)
                Else
                    Tools.File.OpenFile(CurrentImage.AbsolutePath)
                End If
                Exit Select
            Case "mnuOpenFolder"
                Tools.File.OpenFolder(CurrentImage.AbsolutePath)
                Exit Select
        End Select
    End Sub

    Private Sub tbbSlideshow_Click(sender As Object, e As RoutedEventArgs) Handles tbbSlideshow.Click
        If tbbSlideshow.IsChecked Then
            StopSlideshow()
        Else
            StartSlideshow(SlideshowTimer.Interval)
        End If
    End Sub

    Private Sub btnExitFullscreen_Click(sender As Object, e As RoutedEventArgs) Handles btnExitFullscreen.Click
        ToggleFullscreen()
    End Sub

    ''' <summary>
    ''' Slider values above 1 are a magnification factor, below -1 a reduction of 1 over the negated
    ''' value, and values from -1 to 1 mean actual size; for example 3 gives three times the pixel
    ''' width and -4 gives a quarter.
    ''' </summary>
    Private Sub sldZoom_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldZoom.ValueChanged
        If CurrentImage Is Nothing Then Exit Sub
        Dim NewFactor, OldFactor As Double
        If sldZoom.Value > 1 Then
            NewFactor = sldZoom.Value
            If picImage.Source IsNot Nothing Then picImage.Width = CType(picImage.Source, BitmapSource).PixelWidth * NewFactor
            If picImage.Source IsNot Nothing Then picImage.Height = CType(picImage.Source, BitmapSource).PixelHeight * NewFactor
            ' OldFactor is the ratio of the new to the old effective scale, used below to keep the
            ' same image point at the viewport centre.
            OldFactor = ZoomFactor(e.NewValue) / ZoomFactor(e.OldValue)
        ElseIf sldZoom.Value < -1 Then
            NewFactor = 1 / -sldZoom.Value
            If picImage.Source IsNot Nothing Then picImage.Width = CType(picImage.Source, BitmapSource).PixelWidth * NewFactor
            If picImage.Source IsNot Nothing Then picImage.Height = CType(picImage.Source, BitmapSource).PixelHeight * NewFactor
            OldFactor = ZoomFactor(e.NewValue) / ZoomFactor(e.OldValue)
        Else
            NewFactor = 1
            If picImage.Source IsNot Nothing Then picImage.Width = CType(picImage.Source, BitmapSource).PixelWidth
            If picImage.Source IsNot Nothing Then picImage.Height = CType(picImage.Source, BitmapSource).PixelHeight
            If e.OldValue > 1 Then
                OldFactor = ZoomFactor(e.NewValue) / ZoomFactor(e.OldValue)
            ElseIf e.OldValue < -1 Then
                OldFactor = ZoomFactor(e.NewValue) / ZoomFactor(e.OldValue)
            Else
                OldFactor = 1
            End If
        End If
        ' Scales the distance to the viewport centre and subtracts half the viewport again; for
        ' example, a 400 high viewport at offset 100 zoomed from 2 to 4 gives (100 + 200) * 2 -
        ' 200 = 400.
        Dim Center As Double = scrImage.ViewportHeight / 2
        Dim NewOffset As Double = (scrImage.VerticalOffset + Center) * OldFactor - Center
        scrImage.ScrollToVerticalOffset(NewOffset)
        Center = scrImage.ViewportWidth / 2
        NewOffset = (scrImage.HorizontalOffset + Center) * OldFactor - Center
        scrImage.ScrollToHorizontalOffset(NewOffset)
    End Sub

    ''' <summary>
    ''' Maps a slider value to the effective scale used for the image size, mirroring the three
    ''' ranges of the ValueChanged handler.
    ''' </summary>
    Private Function ZoomFactor(ByVal Value As Double) As Double
        If Value > 1 Then Return Value
        If Value < -1 Then Return 1 / -Value
        Return 1
    End Function

    Private Sub picImage_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles picImage.MouseLeftButtonUp
        If MouseWasDragged Then MouseWasDragged = False
    End Sub

    ''' <summary>
    ''' Handled in the preview phase and marked handled so the wheel changes the zoom by one slider
    ''' step instead of scrolling, but only while the slider is enabled.
    ''' </summary>
    Private Sub scrImage_PreviewMouseWheel(sender As Object, e As Input.MouseWheelEventArgs) Handles scrImage.PreviewMouseWheel
        If MouseWheelZooms AndAlso sldZoom.IsEnabled Then
            If e.Delta > 0 Then
                If sldZoom.Value < sldZoom.Maximum Then sldZoom.Value += 1
            Else
                If sldZoom.Value > sldZoom.Minimum Then sldZoom.Value -= 1
            End If
            e.Handled = True
        End If
    End Sub

    Private Sub scrImage_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles scrImage.MouseDoubleClick
        ToggleFullscreen()
    End Sub

    ''' <summary>
    ''' A press on or past the viewport's right or bottom edge starts no drag, so the scrollbars
    ''' keep working.
    ''' </summary>
    Private Sub scrImage_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles scrImage.PreviewMouseLeftButtonDown
        MouseDragStartPoint = e.GetPosition(scrImage)
        If MouseDragStartPoint.X > scrImage.ViewportWidth OrElse MouseDragStartPoint.Y >= scrImage.ViewportHeight Then Exit Sub
        ScrollStartOffset.X = scrImage.HorizontalOffset
        ScrollStartOffset.Y = scrImage.VerticalOffset
        ' The move cursor appears only when the image is larger than the viewport and can actually
        ' be panned.
        If scrImage.ExtentWidth > scrImage.ViewportWidth OrElse scrImage.ExtentHeight > scrImage.ViewportHeight Then
            scrImage.Cursor = Input.Cursors.SizeAll
        Else
            scrImage.Cursor = Input.Cursors.Arrow
        End If
        ' Capturing the mouse keeps move events flowing to the viewer while dragging outside it;
        ' PreviewMouseMove uses the capture as its drag-in-progress flag.
        scrImage.CaptureMouse()
    End Sub

    Private Sub scrImage_PreviewMouseMove(sender As Object, e As Input.MouseEventArgs) Handles scrImage.PreviewMouseMove
        If Not scrImage.IsMouseCaptured Then Exit Sub
        Dim currentPoint As Point = e.GetPosition(scrImage)
        Dim delta As Point
        ' Every branch yields start minus current on both axes, so the content follows the
        ' pointer: dragging 30 units right gives delta.X = -30 and scrolls left by 30 from the
        ' start offset.
        If currentPoint.X > MouseDragStartPoint.X Then
            If currentPoint.Y > MouseDragStartPoint.Y Then
                delta = New Point(-(currentPoint.X - MouseDragStartPoint.X), -(currentPoint.Y - MouseDragStartPoint.Y))
            Else
                delta = New Point(-(currentPoint.X - MouseDragStartPoint.X), MouseDragStartPoint.Y - currentPoint.Y)
            End If
        Else
            If currentPoint.Y > MouseDragStartPoint.Y Then
                delta = New Point(MouseDragStartPoint.X - currentPoint.X, -(currentPoint.Y - MouseDragStartPoint.Y))
            Else
                delta = New Point(MouseDragStartPoint.X - currentPoint.X, MouseDragStartPoint.Y - currentPoint.Y)
            End If
        End If
        If delta.X <> 0 OrElse delta.Y <> 0 Then MouseWasDragged = True
        scrImage.ScrollToHorizontalOffset(ScrollStartOffset.X + delta.X)
        scrImage.ScrollToVerticalOffset(ScrollStartOffset.Y + delta.Y)
    End Sub

    Private Sub scrImage_PreviewMouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles scrImage.PreviewMouseLeftButtonUp
        If scrImage.IsMouseCaptured Then
            scrImage.Cursor = Input.Cursors.Arrow
            scrImage.ReleaseMouseCapture()
        End If
    End Sub

    ''' <summary>
    ''' Pinch zoom is applied only while the slider is enabled, i.e. outside autosize mode.
    ''' </summary>
    Private Sub scrImage_ManipulationDelta(sender As Object, e As Input.ManipulationDeltaEventArgs) Handles scrImage.ManipulationDelta
        If Not sldZoom.IsEnabled Then Exit Sub
        ' The larger axis scale of this delta decides the direction; 1 means no pinch, which also
        ' ends the pinch state that blocks touch panning.
        Dim Scale As Double = Math.Max(e.DeltaManipulation.Scale.X, e.DeltaManipulation.Scale.Y)
        If Scale <> 1 Then
            PinchIsActive = True
            ' Negative slider values are reductions, so dividing moves toward actual size when
            ' spreading: -4 with a scale of 1.25 becomes -3.2, while 2 with 1.25 becomes 2.5.
            If sldZoom.Value < -1 Then
                Scale = sldZoom.Value / Scale
            ElseIf sldZoom.Value > 1 Then
                Scale = sldZoom.Value * Scale
            ElseIf Scale > 1 Then
                Scale = 1.1
            Else
                Scale = -1.1
            End If
            ' Values outside the slider range are dropped and the event stays unhandled.
            If Scale <= sldZoom.Maximum AndAlso Scale >= sldZoom.Minimum Then
                sldZoom.Value = Scale
                e.Handled = True
            End If
        Else
            PinchIsActive = False
        End If
    End Sub

    Private Sub scrImage_ManipulationBoundaryFeedback(sender As Object, e As Input.ManipulationBoundaryFeedbackEventArgs) Handles scrImage.ManipulationBoundaryFeedback
        ' Marking boundary feedback handled stops WPF from shifting the whole window when a touch
        ' pan reaches the scroll limit.
        e.Handled = True
    End Sub

    Private Sub scrImage_TouchDown(sender As Object, e As Input.TouchEventArgs) Handles scrImage.TouchDown
        ' Only the first finger down is remembered as the panning finger, and the start point is
        ' taken from the latest finger to touch.
        If FirstTouchID = -1 Then FirstTouchID = e.TouchDevice.Id
        If Not TouchIDList.Contains(e.TouchDevice.Id) Then TouchIDList.Add(e.TouchDevice.Id)
        MouseDragStartPoint = e.GetTouchPoint(scrImage).Position
        ' As with the mouse, a touch on or past the viewport edge is not captured and starts no
        ' pan.
        If MouseDragStartPoint.X > scrImage.ViewportWidth OrElse MouseDragStartPoint.Y >= scrImage.ViewportHeight Then Exit Sub
        ScrollStartOffset.X = scrImage.HorizontalOffset
        ScrollStartOffset.Y = scrImage.VerticalOffset
        e.TouchDevice.Capture(scrImage)
    End Sub

    Private Sub scrImage_TouchMove(sender As Object, e As Input.TouchEventArgs) Handles scrImage.TouchMove
        ' Pans only for the captured first finger while it is the sole finger down and no pinch is
        ' in progress, using the same start-minus-current delta as the mouse drag.
        If e.TouchDevice.Captured Is scrImage AndAlso Not PinchIsActive AndAlso e.TouchDevice.Id = FirstTouchID AndAlso TouchIDList.Count = 1 Then
            Dim currentPoint As Point = e.GetTouchPoint(scrImage).Position
            Dim delta As Point
            If currentPoint.X > MouseDragStartPoint.X Then
                If currentPoint.Y > MouseDragStartPoint.Y Then
                    delta = New Point(-(currentPoint.X - MouseDragStartPoint.X), -(currentPoint.Y - MouseDragStartPoint.Y))
                Else
                    delta = New Point(-(currentPoint.X - MouseDragStartPoint.X), MouseDragStartPoint.Y - currentPoint.Y)
                End If
            Else
                If currentPoint.Y > MouseDragStartPoint.Y Then
                    delta = New Point(MouseDragStartPoint.X - currentPoint.X, -(currentPoint.Y - MouseDragStartPoint.Y))
                Else
                    delta = New Point(MouseDragStartPoint.X - currentPoint.X, MouseDragStartPoint.Y - currentPoint.Y)
                End If
            End If
            If delta.X <> 0 OrElse delta.Y <> 0 Then MouseWasDragged = True
            scrImage.ScrollToHorizontalOffset(ScrollStartOffset.X + delta.X)
            scrImage.ScrollToVerticalOffset(ScrollStartOffset.Y + delta.Y)
        End If
    End Sub

    Private Sub scrImage_TouchUp(sender As Object, e As Input.TouchEventArgs) Handles scrImage.TouchUp
        If e.TouchDevice.Captured Is scrImage Then scrImage.ReleaseTouchCapture(e.TouchDevice)
        ' Lifting any finger clears the first-finger id, so panning does not resume until a fresh
        ' single touch begins.
        FirstTouchID = -1
        If TouchIDList.Contains(e.TouchDevice.Id) Then TouchIDList.Remove(e.TouchDevice.Id)
        ' In full screen each finger lift toggles the exit button, so a tap shows it and the next
        ' tap hides it again.
        If FullScreen AndAlso Me.btnExitFullscreen.Visibility = Visibility.Visible Then
            btnExitFullscreen.Visibility = Visibility.Collapsed
        ElseIf FullScreen Then
            btnExitFullscreen.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' On the last list index the slideshow stops; otherwise the fade-out starts, and the image
    ''' only advances once that storyboard completes.
    ''' </summary>
    Private Sub SlideshowTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles SlideshowTimer.Tick
        If CurImageIndex >= m_AllImages.Count - 1 Then
            StopSlideshow()
        Else
            FadeOutAnimation.Begin()
        End If
    End Sub

    ''' <summary>
    ''' Runs when the fade-out finishes: switches to the next image while it is hidden, then fades
    ''' it in.
    ''' </summary>
    Private Sub FadeOutAnimation_Completed(ByVal sender As Object, ByVal e As EventArgs) Handles FadeOutAnimation.Completed
        ShowImage(CurImageIndex + 1)
        FadeInAnimation.Begin()
    End Sub

#End Region

End Class
End Namespace
