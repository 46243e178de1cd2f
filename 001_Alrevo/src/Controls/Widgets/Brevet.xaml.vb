' Shows the front or back scan of one brevet, chosen from the logbook's Brevets table, as a
' removable dashboard widget. The chosen brevet ID and side are kept per widget in an XML config
' file. That file is loaded at the start of every Refresh and written by SaveSettings. Refresh
' reloads all rows, fills the combo box and shows the image of the matching row. The settings
' popup copies the combo and radio choices back into the settings, saves them, then refreshes.
' Clicking the image opens the user window with the same brevet selected.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Alrevo.Logbook
Imports Alrevo.Converter

Namespace Alrevo.Controls.Widgets
Public Class Brevet : Implements Widgets.IWidget

    ''' <summary>
    ''' Serialized to and from the widget's config file; a new instance has BrevetID 0, so no image
    ''' is shown until a row with that ID exists or one is chosen.
    ''' </summary>
    Public Class BrevetSettings
        Public Property BrevetID As Integer
        Public Property Front As Boolean = True
        Public Property Back As Boolean
    End Class

#Region "---------------------------------------------- Properties --------------------------------------------------"
    Public Event RemoveWidget As Widgets.IWidget.RemoveWidgetEventHandler Implements Widgets.IWidget.RemoveWidget
    Private WidgetID As Integer
    Public Shared Property MaxCount As Integer = 10
    Public Property WidgetSettings As BrevetSettings
#End Region

#Region "---------------------------------------------- Source Code -------------------------------------------------"
    Public Sub New(ID As Integer)
        InitializeComponent()
        ' WidgetID and WidgetSettings must both be set before Refresh, because Refresh builds the
        ' config file name from WidgetID and loads into WidgetSettings.
        WidgetID = ID
        WidgetSettings = New BrevetSettings
        Refresh()
        Me.lblBrevets.Text = lngDLL.LoadText(13040)
        Me.optFront.Content = lngDLL.LoadText(13017, True)
        Me.optBack.Content = lngDLL.LoadText(13018, True)
        Me.btnOK.Content = lngDLL.LoadText(7065)
        Me.lblNoData.Text = lngDLL.LoadText(13040, True)
    End Sub

    Public Sub Refresh() Implements Widgets.IWidget.Refresh
        ' The file name joins the log file name and the widget ID, so e.g. widget 3 keeps separate
        ' settings for each logbook.
        Call Settings.LoadConfigFile(WidgetSettings, GetType(BrevetSettings), "WidgetBrevet" & Tools.File.FileOnly(LogFile, True) & WidgetID.ToString & ".xml")

        Dim SortOrder As String = Settings.GetString("User", "BrevetSort", "CertDate DESC")
        ' The stored sort text is spliced straight into the SQL, so only word characters,
        ' whitespace, commas, dots and brackets are accepted; "CertDate DESC, Brevet" passes,
        ' while anything with a semicolon or quote falls back to the default.
        If SortOrder Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(SortOrder, "^[\w\s,\.\[\]]+$") Then
            SortOrder = "CertDate DESC"
        End If
        Dim Query As String = "SELECT * FROM Brevets ORDER BY " & SortOrder

        LogDB.LoadData(Query, "Brevets")

        Me.cmbBrevets.Items.Clear()
        ' Clearing the image first means it stays Nothing when no row matches BrevetID, which
        ' selects the no-data branch below.
        Me.picImage.Source = Nothing
        For Each Item As DataRow In LogDB.DBTable.Rows
            Dim Brevet As New Logbook.Brevet(Format.ToNumericInt(Item("ID")), Format.ToNormalString(Item("Brevet")))
            Me.cmbBrevets.Items.Add(Brevet)
            If Brevet.ID = WidgetSettings.BrevetID Then
                Me.cmbBrevets.SelectedItem = Brevet
                ' Back takes priority; whenever Back is False the front scan (Scan1) is shown,
                ' whatever Front holds.
                If WidgetSettings.Back Then
                    ShowImage(Format.ToNormalString(Item("Scan2Path")), Tools.Database.ImageFromBlob(Item("Scan2")))
                Else
                    ShowImage(Format.ToNormalString(Item("Scan1Path")), Tools.Database.ImageFromBlob(Item("Scan1")))
                End If
            End If
        Next
        If Me.picImage.Source Is Nothing Then
            Me.brdBackground.Background = Application.Current.Resources("WidgetBackground")
            Me.picImage.Visibility = Visibility.Collapsed
            Me.lblNoData.Visibility = Visibility.Visible
        Else
            Me.brdBackground.Background = Brushes.Transparent
            Me.picImage.Visibility = Visibility.Visible
            Me.lblNoData.Visibility = Visibility.Collapsed
        End If
    End Sub

    Public Sub SaveSettings() Implements Widgets.IWidget.SaveSettings
        Call Settings.SaveConfigFile(WidgetSettings, GetType(BrevetSettings), "WidgetBrevet" & Tools.File.FileOnly(LogFile, True) & WidgetID.ToString & ".xml")
    End Sub

    Private Sub ShowImage(ImagePath As String, BlobImage As BitmapImage)
        ' Relative paths are resolved first so the existence check looks at the real file.
        If Logbook.Photo.IsRelativePath(ImagePath) Then
            ImagePath = Logbook.Photo.GetAbsolutePath(ImagePath)
        End If
        ' A scan file on disk is preferred; the image stored in the database row is used only when
        ' that file is missing.
        If Logbook.Photo.Exists(ImagePath) Then
            Me.picImage.Source = Tools.SystemTools.GetImageFromFile(ImagePath)
        Else
            Me.picImage.Source = BlobImage
        End If
    End Sub

    Private Sub Weather_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        Me.stkButtons.Visibility = Visibility.Visible
    End Sub

    Private Sub Weather_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Me.stkButtons.Visibility = Visibility.Collapsed
    End Sub

    Private Sub btnSettings_Click(sender As Object, e As RoutedEventArgs) Handles btnSettings.Click
        ' Reloading first makes the combo box list the current rows and preselect the saved
        ' brevet.
        Refresh()
        Me.optFront.IsChecked = WidgetSettings.Front
        Me.optBack.IsChecked = WidgetSettings.Back
        Me.popSettings.PlacementTarget = Me
        Me.popSettings.Placement = Primitives.PlacementMode.Bottom
        Me.popSettings.IsOpen = True
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        ' With nothing selected, the previous BrevetID is kept rather than reset.
        If Me.cmbBrevets.SelectedItem IsNot Nothing Then
            WidgetSettings.BrevetID = CType(Me.cmbBrevets.SelectedItem, Logbook.Brevet).ID
        End If
        WidgetSettings.Front = Me.optFront.IsChecked
        WidgetSettings.Back = Me.optBack.IsChecked
        Me.popSettings.IsOpen = False
        ' Saving before Refresh matters, because Refresh reloads the settings from the file and
        ' would otherwise undo the new choices.
        SaveSettings()
        Refresh()
    End Sub

    Private Sub btnClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        RaiseEvent RemoveWidget(Me)
    End Sub

    Private Sub picImage_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles picImage.MouseLeftButtonUp
        ' An already open user window is reused and brought up on navigation entry 2 with this
        ' widget's brevet selected.
        Dim UserWin = CType(Tools.SystemTools.FormIsOpen(GetType(frmUser)), frmUser)
        If UserWin Is Nothing Then UserWin = New frmUser
        UserWin.Owner = MainForm
        UserWin.Show()
        UserWin.lstNav.SelectedIndex = 2
        UserWin.lstBrevets.SelectedItem = Me.cmbBrevets.SelectedItem
    End Sub

#End Region

End Class
End Namespace
