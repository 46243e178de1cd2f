' Shows a randomly chosen photo from the logbook's dive pictures, place maps and fish photos, and
' changes it at a set interval. Refresh stops the timer, rebuilds the photo list from the database
' according to the settings, and restarts the slideshow only when at least one usable photo was
' found. Each timer tick starts a fade-out storyboard, and when it completes the image is swapped
' and the fade-in starts, so the picture changes while hidden. Settings are loaded from and saved
' to an XML file, edited in a popup, and applied by saving and calling Refresh again.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Namespace Alrevo.Controls.Widgets
''' <summary>
''' Interaction logic for Slideshow.xaml
''' </summary>
Partial Public Class Slideshow
  Implements IWidget

  ''' <summary>
  ''' Persisted widget options: RefreshRate is in milliseconds, and the three flags choose which
  ''' photo sources Refresh reads.
  ''' </summary>
  Public Class SlideshowSettings
    Public Property RefreshRate() As Integer = RefreshRate
    Public Property DivePhotos() As Boolean = True
    Public Property PlacePhotos() As Boolean = True
    Public Property FishPhotos() As Boolean = True
  End Class

  Public Event RemoveWidget(ByVal webcontrol As Object) Implements IWidget.RemoveWidget

  Private m_AllImages As New List(Of Logbook.Photo)
  Private CurrentImage As Logbook.Photo
  Private rnd As New Random
  ''' <summary>
  ''' Default interval in milliseconds, used whenever a loaded or entered interval is unusable.
  ''' </summary>
  Private RefreshRate As Integer = 10000
  Private WithEvents SlideshowTimer As New Forms.Timer
  Private WithEvents FadeOutAnimation As Storyboard
  Private WithEvents FadeInAnimation As Storyboard
  Public Shared Property MaxCount As Integer = 1

  Public Property WidgetSettings As SlideshowSettings

  Public Sub New()
    InitializeComponent()
    WidgetSettings = New SlideshowSettings
    Settings.LoadConfigFile(WidgetSettings, GetType(SlideshowSettings), "WidgetSlideshow.xml")
    ' A stored interval of 0 falls back to the 10000 ms default, so the timer does not get a zero
    ' interval.
    If WidgetSettings.RefreshRate = 0 Then WidgetSettings.RefreshRate = RefreshRate
    ' Refresh runs after the settings are loaded because it reads the source flags and the
    ' interval.
    Refresh()

    chkDives.Content = lngDLL.LoadText(2114)
    chkPlace.Content = lngDLL.LoadText(2125)
    chkFish.Content = lngDLL.LoadText(4594)
    lblInterval.Text = lngDLL.LoadText(18539) & " [s]:"
    btnOK.Content = lngDLL.LoadText(7065)
    lblNoData.Text = lngDLL.LoadText(18165)
  End Sub

  Public Sub Refresh() Implements IWidget.Refresh
    ' Stopping first keeps ticks from firing while the list is cleared and rebuilt.
    StopSlideshow()
    m_AllImages.Clear()
    Dim strFile As String
    Dim newPhoto As Logbook.Photo

    If WidgetSettings.DivePhotos Then
      ' Each LoadData call replaces LogDB.DBTable, so each loop reads the table loaded just before
      ' it.
      LogDB.LoadData("Select * From Pictures", "Pictures")
      For Each objrow As DataRow In LogDB.DBTable.Rows
        strFile = Converter.Format.ToNormalString(objrow("Path"))
        ' A row is kept only if its file exists and IsPhoto(True) accepts it; place and fish
        ' entries get an empty description.
        If Logbook.Photo.Exists(strFile) Then
          newPhoto = New Logbook.Photo(objrow("ID"), strFile, Converter.Format.ToNormalString(objrow("Description")))
          If newPhoto.IsPhoto(True) Then m_AllImages.Add(newPhoto)
        End If
      Next
    End If

    If WidgetSettings.PlacePhotos Then
      LogDB.LoadData("Select ID, MapPath From Place", "Place")
      For Each objrow As DataRow In LogDB.DBTable.Rows
        strFile = Converter.Format.ToNormalString(objrow("MapPath"))
        If Logbook.Photo.Exists(strFile) Then
          newPhoto = New Logbook.Photo(objrow("ID"), strFile, "")
          If newPhoto.IsPhoto(True) Then m_AllImages.Add(newPhoto)
        End If
      Next
    End If

    If WidgetSettings.FishPhotos Then
      LogDB.LoadData("Select ID, PhotoPath From Fish", "Fish")
      For Each objrow As DataRow In LogDB.DBTable.Rows
        strFile = Converter.Format.ToNormalString(objrow("PhotoPath"))
        If Logbook.Photo.Exists(strFile) Then
          newPhoto = New Logbook.Photo(objrow("ID"), strFile, "")
          If newPhoto.IsPhoto(True) Then m_AllImages.Add(newPhoto)
        End If
      Next
    End If

    ' With no photos the timer stays stopped and the no-data label is shown instead of the image.
    If m_AllImages.Count > 0 Then
      lblNoData.Visibility = Visibility.Collapsed
      picImage.Visibility = Visibility.Visible
      StartSlideshow()
    Else
      lblNoData.Visibility = Visibility.Visible
      picImage.Visibility = Visibility.Collapsed
    End If
  End Sub

  Public Sub SaveSettings() Implements IWidget.SaveSettings
    Settings.SaveConfigFile(WidgetSettings, GetType(SlideshowSettings), "WidgetSlideshow.xml")
  End Sub

  Private Sub StartSlideshow()
    ' The storyboards are fetched before the timer starts because the tick and completion handlers
    ' call Begin on them.
    FadeOutAnimation = Resources.Item("FadeOut")
    FadeInAnimation = Resources.Item("FadeIn")
    ' The first image appears at once rather than after one full interval.
    ShowImage()
    SlideshowTimer = New Forms.Timer
    SlideshowTimer.Interval = WidgetSettings.RefreshRate
    SlideshowTimer.Start()
  End Sub

  Private Sub StopSlideshow()
    SlideshowTimer.Stop()
  End Sub

  Private Sub ShowImage()
    Try
      GC.Collect()
      ' Next(Count) returns an index from 0 to Count - 1; with 3 photos that is 0, 1 or 2, so the
      ' same photo can come up twice in a row.
      CurrentImage = m_AllImages(rnd.Next(m_AllImages.Count))
      picImage.Source = CurrentImage.GetImageSource(1000)
      ' Falls back to the photo's full image when GetImageSource yields nothing; exceptions are
      ' caught and ignored, and the slideshow keeps running.
      If picImage.Source Is Nothing Then picImage.Source = CurrentImage.PhotoImage
    Catch ex As Exception
    End Try
  End Sub

  Private Sub SlideshowTimer_Tick(sender As Object, e As EventArgs) Handles SlideshowTimer.Tick
    ' Only fades out here; the image swap waits for FadeOutAnimation_Completed.
    FadeOutAnimation.Begin()
  End Sub


  Private Sub FadeOutAnimation_Completed(sender As Object, e As EventArgs) Handles FadeOutAnimation.Completed
    ShowImage()
    FadeInAnimation.Begin()
  End Sub

  Private Sub Weather_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
    stkButtons.Visibility = Visibility.Visible
  End Sub

  Private Sub Weather_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
    stkButtons.Visibility = Visibility.Collapsed
  End Sub

  Private Sub btnSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnSettings.Click
    chkDives.IsChecked = WidgetSettings.DivePhotos
    chkPlace.IsChecked = WidgetSettings.PlacePhotos
    chkFish.IsChecked = WidgetSettings.FishPhotos
    ' Shown in seconds, so 10000 ms appears as 10.
    txtInterval.Text = WidgetSettings.RefreshRate / 1000
    popSettings.PlacementTarget = Me
    popSettings.Placement = Primitives.PlacementMode.Bottom
    popSettings.IsOpen = True
  End Sub

  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
    WidgetSettings.DivePhotos = chkDives.IsChecked
    WidgetSettings.PlacePhotos = chkPlace.IsChecked
    WidgetSettings.FishPhotos = chkFish.IsChecked
    ' An entry of 5 becomes 5000 ms; any entry not greater than zero restores the 10000 ms
    ' default.
    WidgetSettings.RefreshRate = If(Converter.Format.ToNumericInt(txtInterval.Text) > 0, CInt(txtInterval.Text) * 1000, RefreshRate)
    popSettings.IsOpen = False
    ' Saving before Refresh persists the new flags and interval and then applies them.
    SaveSettings()
    Refresh()
  End Sub

  Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
    ' The host does the removal; the widget only passes itself in the event.
    RaiseEvent RemoveWidget(Me)
  End Sub

  ' The widget is unloaded when it is closed and when the main window reloads its widgets.
  Private Sub Slideshow_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
    StopSlideshow()
    SlideshowTimer.Dispose()
  End Sub

  Private Sub picImage_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles picImage.MouseLeftButtonUp
    ' An already open viewer is reused, otherwise a new one is created; either way it shows the
    ' photo currently on screen.
    Dim frmImage As frmImageViewer = Tools.SystemTools.FormIsOpen(GetType(frmImageViewer))
    If frmImage Is Nothing Then frmImage = New frmImageViewer
    frmImage.Owner = Common.MainForm
    frmImage.SetCurrentImage(CurrentImage)
    frmImage.Show()
  End Sub

End Class
End Namespace
