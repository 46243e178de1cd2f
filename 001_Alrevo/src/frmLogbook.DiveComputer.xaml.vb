Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports DevExpress.Xpf.Ribbon

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DXRibbonWindow


























#Region "Dive computer"
    Private Sub cmnuComputerOpen_Click(sender As Object, e As RoutedEventArgs) Handles cmnuComputerOpen.Click
        Dim dlg As New Microsoft.Win32.OpenFileDialog With {
            .Filter = "XAML Files (*.xaml)|*.xaml"
        }
        ' ShowDialog returns a nullable Boolean, so comparing with True treats both False and
        ' Nothing as no choice.
        Dim result? As Boolean = dlg.ShowDialog()
        If result = True Then
            ' The path is stored before loading, so it stays saved even if LoadDiveComputer then
            ' reports an error.
            Settings.SaveString("Logbook", "DiveComputer", dlg.FileName)
            LoadDiveComputer(dlg.FileName)
        End If
    End Sub

    Private Sub cmnuComputerRestore_Click(sender As Object, e As RoutedEventArgs) Handles cmnuComputerRestore.Click
        Settings.SaveString("Logbook", "DiveComputer", "")
        ' Putting back DiveComputer brings back the built-in display, and the gauges are redrawn
        ' at Profile1's current cursor position.
        DiveComputerBox.Child = DiveComputer
        RefreshGauges(New System.Windows.Point(Profile1.CursorLinePosition, 0))
    End Sub

    Private Sub cmnuComputerDownload_Click(sender As Object, e As RoutedEventArgs) Handles cmnuComputerDownload.Click
        ' German selects redirect 173, and every other language selects 174.
        If Common.lngDLL.SelectedLanguage = Alrevo.Language.eLanguages.German Then
            Alrevo.Tools.Web.OpenWebsite(Alrevo.Tools.Web.GetRedirectURL(173))

        Else
            Alrevo.Tools.Web.OpenWebsite(Alrevo.Tools.Web.GetRedirectURL(174))

        End If
    End Sub

    Private Sub LoadDiveComputer(XAMLFile As String)

        Try
            ' A missing file is skipped silently, with no message.
            If Not File.Exists(XAMLFile) Then Exit Sub
            Dim ctrl As System.Windows.Controls.UserControl
            Using fs As New FileStream(XAMLFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' If the file's root element is not a UserControl, the cast throws and the Catch
                ' below shows the error.
                ctrl = DirectCast(System.Windows.Markup.XamlReader.Load(fs), System.Windows.Controls.UserControl)
            End Using
            ' A PNG with the same base name, such as a.xaml with a.png, becomes the background
            ' only when the layout names an element imgBackground.
            If File.Exists(System.IO.Path.ChangeExtension(XAMLFile, "png")) Then
                If ctrl.FindName("imgBackground") IsNot Nothing Then DirectCast(ctrl.FindName("imgBackground"), System.Windows.Controls.Image).Source = New BitmapImage(New Uri(System.IO.Path.ChangeExtension(XAMLFile, "png"), UriKind.Absolute))
            End If
            ' Child is replaced only after loading succeeded, so a failure keeps the previous
            ' display.
            DiveComputerBox.Child = ctrl
            RefreshGauges(New System.Windows.Point(Profile1.CursorLinePosition, 0))
        Catch ex As Exception
            System.Windows.MessageBox.Show("Error loading dive computer layout:" & vbCrLf & vbCrLf & ex.Message, "Dive Computer", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

#End Region
End Class
End Namespace
