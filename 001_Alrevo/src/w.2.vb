Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports DevExpress.Xpf.Ribbon

Namespace Alrevo
Partial Public Class w
    Inherits DXRibbonWindow

    Friend WithEvents frmLogbook As w

    Friend WithEvents tbbDiveFirst As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbDivePrevious As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbDiveNext As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbDiveLast As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents LayoutCtrl As DevExpress.Xpf.LayoutControl.LayoutControl

    Friend WithEvents liExittime As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtExittime As System.Windows.Controls.TextBox

    Friend WithEvents liCumDivetime As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtCumDivetime As System.Windows.Controls.TextBox

    Friend WithEvents liConsumption As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtConsumption As System.Windows.Controls.TextBox

    Friend WithEvents liSAC As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtSAC As System.Windows.Controls.TextBox

    Friend WithEvents liPresW As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbPresW As Alrevo.Controls.EditableComboBox

    Friend WithEvents liO2 As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbO2 As Alrevo.Controls.EditableComboBox

    Friend WithEvents liHe As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbHe As Alrevo.Controls.EditableComboBox

    Friend WithEvents liMinPPO2 As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbMinPPO2 As Alrevo.Controls.EditableComboBox

    Friend WithEvents liMaxPPO2 As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbMaxPPO2 As Alrevo.Controls.EditableComboBox

    Friend WithEvents liPGStart As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbPGStart As System.Windows.Controls.ComboBox

    Friend WithEvents liPGEnd As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbPGEnd As System.Windows.Controls.ComboBox

    Friend WithEvents liCNS As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtCNS As System.Windows.Controls.TextBox

    Friend WithEvents liDesaturationTime As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtDesaturationTime As System.Windows.Controls.TextBox

    Friend WithEvents liNoFlyTime As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtNoFlyTime As System.Windows.Controls.TextBox

    Friend WithEvents liScrubberTime As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtScrubberTime As System.Windows.Controls.TextBox

    Friend WithEvents liGasDetails As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtGasDetails As System.Windows.Controls.TextBox

    Friend WithEvents liDecoDetails As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtDecoDetails As System.Windows.Controls.TextBox

    Friend WithEvents liRepNumber As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtRepNumber As System.Windows.Controls.TextBox

    Friend WithEvents liDepthAvg As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtDepthAvg As System.Windows.Controls.TextBox

    Friend WithEvents tabSignature As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents Signature1 As Alrevo.Controls.Signature

    Friend WithEvents CompassGauge As Alrevo.Controls.i

    Friend WithEvents imgStamp As Alrevo.Controls.ImagePanel1

    Friend WithEvents DiveComputerBox As System.Windows.Controls.Viewbox
    Friend WithEvents cMenuDiveComputer As System.Windows.Controls.ContextMenu
    Friend WithEvents cmnuComputerOpen As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuComputerRestore As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuComputerDownload As System.Windows.Controls.MenuItem
    Friend WithEvents DiveComputer As Alrevo.Controls.DiveComputer

#Region "Dive computer"
    Private Sub cmnuComputerOpen_Click(sender As Object, e As RoutedEventArgs) Handles cmnuComputerOpen.Click
        Dim dlg As New Microsoft.Win32.OpenFileDialog With {
            .Filter = "XAML Files (*.xaml)|*.xaml"
        }
        Dim result? As Boolean = dlg.ShowDialog()
        If result = True Then
            Settings.SaveString("Logbook", "DiveComputer", dlg.FileName)
            LoadDiveComputer(dlg.FileName)
        End If
    End Sub

    Private Sub cmnuComputerRestore_Click(sender As Object, e As RoutedEventArgs) Handles cmnuComputerRestore.Click
        Settings.SaveString("Logbook", "DiveComputer", "")
        DiveComputerBox.Child = DiveComputer
        RefreshGauges(New System.Windows.Point(Profile1.CursorLinePosition, 0))
    End Sub

    Private Sub cmnuComputerDownload_Click(sender As Object, e As RoutedEventArgs) Handles cmnuComputerDownload.Click
        If Common.lngDLL.SelectedLanguage = Language.eLanguages.German Then
            Alrevo.Tools.Web.OpenWebsite(Alrevo.Tools.Web.GetRedirectURL(173))

        Else
            Alrevo.Tools.Web.OpenWebsite(Alrevo.Tools.Web.GetRedirectURL(174))

        End If
    End Sub

    Private Sub LoadDiveComputer(XAMLFile As String)

        Try
            If Not File.Exists(XAMLFile) Then Exit Sub
            Dim ctrl As System.Windows.Controls.UserControl
            Using fs As New FileStream(XAMLFile, FileMode.Open)
                ctrl = DirectCast(System.Windows.Markup.XamlReader.Load(fs), System.Windows.Controls.UserControl)
            End Using
            If File.Exists(System.IO.Path.ChangeExtension(XAMLFile, "png")) Then
                If ctrl.FindName("imgBackground") IsNot Nothing Then DirectCast(ctrl.FindName("imgBackground"), System.Windows.Controls.Image).Source = New BitmapImage(New Uri(System.IO.Path.ChangeExtension(XAMLFile, "png"), UriKind.Absolute))
            End If
            DiveComputerBox.Child = ctrl
            RefreshGauges(New System.Windows.Point(Profile1.CursorLinePosition, 0))
        Catch ex As Exception
            System.Windows.MessageBox.Show("Error loading dive computer layout:" & vbCrLf & vbCrLf & ex.Message, "Dive Computer", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

#End Region
End Class
End Namespace
