' Backup settings dialog: on load it adapts the window chrome to the Windows version and theme,
' sets captions from the language resource, then fills the check boxes, history count and folder
' link from the Backup settings section. The folder link holds either a real path or placeholder
' text, and saving stores it only when it names an existing folder. Backup and OK both save
' settings first; a successful backup raises DataHasChanged.
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports System.Windows.Interop
Imports Microsoft.VisualBasic.ApplicationServices
Imports Alrevo.Controls


Namespace Alrevo

Public Class frmBackup

#Region " Declarations "

    ''' <summary>
    ''' Raised only after a successful backup, passing this window as the source.
    ''' </summary>
    Public Event DataHasChanged(ByVal SourceForm As Window)

    ''' <summary>
    ''' Height of the top glass band; ModifyForXP and ModifyFor10 zero it after using it to shrink
    ''' the window.
    ''' </summary>
    Dim GlassSizeTop As Integer = 30

#End Region

#Region " Form load, activate, Deactivate and MouseLeftButtonDown "

    Private Sub frmBackup_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Check Aero Glass
        If Not Tools.SystemTools.RunsOnVista() OrElse Not Tools.SystemTools.AppIsThemed() Then ModifyForXP()
        If Tools.SystemTools.RunsOnWin10() AndAlso Tools.SystemTools.AppIsThemed() Then ModifyFor10()

        Translate()
        LoadSettings()

    End Sub

    Private Sub frmBackup_SourceInitialized(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SourceInitialized

        ' Glass extends only with composition on, using GlassSizeTop as the top thickness.
        If Tools.AeroGlass.IsCompositionEnabled Then Tools.AeroGlass.ExtendGlass(Me, New Thickness(0, GlassSizeTop, 0, 0))

    End Sub

    Private Sub frmBackup_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        ModifyForAeroBasic(True)

    End Sub

    Private Sub frmBackup_Deactivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivated

        ModifyForAeroBasic(False)

    End Sub

    Private Sub frmBackup_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Drag the form by clicking anywhere
        If TypeOf e.Source Is Window And e.Source.Name = "frmBackup" Then
            ' Only clicks whose source is the window itself start a drag, so child controls keep
            ' their own click behaviour.
            DragMove()
        End If
    End Sub

#End Region

#Region " Check Aero Glass "

    Private Sub ModifyForXP()

        Dim BackupHeight As Integer = GlassSizeTop

        GlassSizeTop = 0

        ' Remove Glass area
        grdMain.RowDefinitions(0).Height = New GridLength(0)

        ' Set BackupPanel
        panBackup.Background = SystemColors.ControlBrush

        ' Recaluclate size
        Height -= BackupHeight
        ' With the default 30 the window loses 30 in height and 45 in width, since width shrinks
        ' by one and a half times the band.
        Width -= BackupHeight * 1.5

    End Sub

    Private Sub ModifyFor10()

        Dim BackupHeight As Integer = GlassSizeTop

        GlassSizeTop = 0

        ' Remove Glass area
        grdMain.RowDefinitions(0).Height = New GridLength(0)

        ' Recaluclate size
        Height -= BackupHeight
        ' Here width shrinks by the same amount as height, and the panel keeps its background.
        Width -= BackupHeight

    End Sub

    Private Sub ModifyForAeroBasic(ByVal HasFocus As Boolean)

        If Not Tools.AeroGlass.IsCompositionEnabled AndAlso
           Tools.SystemTools.AppIsThemed AndAlso
           Tools.SystemTools.RunsOnVista Then
            If HasFocus Then
                ' Without composition on a themed system the window paints the caption gradient
                ' itself, switching colours as Activated and Deactivated report focus.
                Background = SystemColors.GradientActiveCaptionBrush
            Else
                Background = SystemColors.GradientInactiveCaptionBrush
            End If
        End If
    End Sub

#End Region

#Region " Translate "

    Private Sub Translate()

        Dim lngDLL As Language = Common.lngDLL
        With lngDLL

            Title = .LoadText(13220)
            lblInfo.Text = .LoadText(13221)

            btnOK.Content = Common.lngDLL.LoadText(7065)
            btnCancel.Content = .LoadText(7066)

            btnBackup.Content = .LoadText(13227)
            lblCount.Text = .LoadText(13223)
            chkOptStart.Content = .LoadText(13224)
            chkOptClose.Content = .LoadText(13225)
            chkOptZip.Content = .LoadText(13226)

        End With

    End Sub

#End Region

#Region " Load / Save settings "

    Private Sub LoadSettings()

        ' Flags are stored as "1" or "0" strings with "0" passed as the default, leaving the box
        ' unchecked when nothing is stored, and history defaults to five.
        chkOptStart.IsChecked = Converter.Format.ToBoolean(Settings.GetString("Backup", "OnStart", "0"))
        chkOptClose.IsChecked = Converter.Format.ToBoolean(Settings.GetString("Backup", "OnClose", "0"))
        chkOptZip.IsChecked = Converter.Format.ToBoolean(Settings.GetString("Backup", "Zip", "0"))
        txtCount.Value = CInt(Settings.GetString("Backup", "History", "5"))

        Dim BackupFolder As String = Settings.GetString("Backup", "Location", "")
        If Not Directory.Exists(BackupFolder) Then
            ' A missing folder shows placeholder text and disables Backup until one is chosen.
            lnkLocation.Text = Common.lngDLL.LoadText(13222)
            btnBackup.IsEnabled = False
        Else
            lnkLocation.Text = BackupFolder
            btnBackup.IsEnabled = True
        End If

    End Sub

    Private Sub SaveSettings()

        Settings.SaveString("Backup", "OnStart", Converter.Format.ToBooleanString(chkOptStart.IsChecked, "1", "0"))
        Settings.SaveString("Backup", "OnClose", Converter.Format.ToBooleanString(chkOptClose.IsChecked, "1", "0"))
        Settings.SaveString("Backup", "Zip", Converter.Format.ToBooleanString(chkOptZip.IsChecked, "1", "0"))
        Settings.SaveString("Backup", "History", txtCount.Value.ToString)

        ' The link may hold the placeholder caption rather than a path; the existence check saves
        ' an empty location instead of that caption.
        If Not Directory.Exists(lnkLocation.Text) Then
            Settings.SaveString("Backup", "Location", "")
        Else
            Settings.SaveString("Backup", "Location", lnkLocation.Text)
        End If

    End Sub

#End Region

#Region " Backup "

    Private Sub lnkLocation_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles lnkLocation.Click

        Dim fbdBackup As New FolderBrowserDialog
        fbdBackup.Description = ""
        ' The dialog starts at the current folder only when the link holds a real path.
        If Directory.Exists(lnkLocation.Text) Then
            fbdBackup.SelectedPath = lnkLocation.Text
        End If
        If fbdBackup.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            lnkLocation.Text = fbdBackup.SelectedPath
            btnBackup.IsEnabled = True
        End If

    End Sub

    Private Sub btnBackup_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnBackup.Click
        ' Backup the data

        SaveSettings()

        ' Saving first stores the on-screen values, including the chosen folder, before
        ' PerformBackup runs.
        If Tools.Backup.PerformBackup Then
            ' Raise datachanged
            RaiseEvent DataHasChanged(Me)
            System.Windows.MessageBox.Show(Common.lngDLL.LoadText(13228), Title, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Information)
        End If

    End Sub

#End Region

#Region " OK / Cancel "

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        ' Save settings

        SaveSettings()

        ' Setting DialogResult closes a window shown with ShowDialog but throws on a modeless one,
        ' so the thread's modal state picks between it and Close.
        If ComponentDispatcher.IsThreadModal = True Then
            DialogResult = True
        Else
            Close()
        End If

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        ' Nothing was done else, so just cancel

        If ComponentDispatcher.IsThreadModal = True Then
            ' Cancel saves nothing, so changes since the last save are dropped.
            DialogResult = False
        Else
            Close()
        End If

    End Sub

#End Region

End Class


End Namespace
