' Builds a shareable image from the dive profiles and the photos the user picks, and hands it to
' the system share UI. Both Profiles and Photos must be set before the window loads, because
' Loaded reads them directly. Loaded creates the ShareDive renderer first, so that RefreshPreview
' and the later send step have an instance to use. Every change to the photo selection re-renders
' the preview. Send then renders the same image again, writes it to a PNG in the cache folder and
' passes that path to Tools.Share.
Imports System.Drawing.Imaging
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop

Namespace Alrevo
Public Class frmShareDive
    Private WithEvents clsShareDive As Tools.ShareDive
    Public Property Profiles As List(Of Controls.Profile)
    Public Property Photos As ObjectModel.ObservableCollection(Of Logbook.Photo)

    ''' <summary>
    ''' Sets up the frmShareDive and loads the translation
    ''' </summary>
    Private Sub frmShareDive_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Tools.WindowCustomizer.SetCanMaximize(Me, False)
        Tools.WindowCustomizer.SetCanMinimize(Me, False)

        clsShareDive = New Tools.ShareDive With {.IncludeWebsite = True}
        Translate()
        ' The list is still empty at this point, so the first preview is rendered from the
        ' profiles with no photos.
        RefreshPreview()

        Me.LoadPhotos()
    End Sub

    Private Sub Translate()
        Dim lngDLL As Language = Common.lngDLL
        Title = lngDLL.LoadText(18312) ' Share Dive
        lblMessage.Text = lngDLL.LoadText(18314) ' Add a message to your post
        lblPreview.Text = lngDLL.LoadText(7010) & ":" ' Preview
        lblPhotos.Text = lngDLL.LoadText(18242) ' Photos
        btnCancel.Content = lngDLL.LoadText(20047) ' Cancel
        btnSend.Content = lngDLL.LoadText(18312) ' Share Dive
        lngDLL = Nothing
    End Sub

    Private Sub LoadPhotos()
        lstPhotos.Items.Clear()

        For Each p As Logbook.Photo In Photos
            ' Online photos and non-photo entries are left out, so only local photos can be
            ' offered for the share image.
            If p.IsPhoto(False) AndAlso Not p.IsOnlinePhoto() Then
                lstPhotos.Items.Add(p)
            End If
        Next
    End Sub

    Private Sub RefreshPreview()
        Dim strPhotos As New List(Of String)
        For Each p As Logbook.Photo In lstPhotos.SelectedItems
            strPhotos.Add(p.AbsolutePath)
        Next

        imgPreview.Source = clsShareDive.GetImageSource(Profiles, strPhotos)
    End Sub

    Private Sub btnSend_Click(sender As Object, e As RoutedEventArgs) Handles btnSend.Click
        ' Math.Min keeps Substring in range: a 250-character message gives its first 100
        ' characters, and "hi" gives Substring(0, 2).
        Dim clsShare = New Tools.Share(New WindowInteropHelper(Me).Handle, txtMessage.Text.Substring(0, Math.Min(txtMessage.Text.Length, 100)))

        'save preview image to temp file to have a location to get it from
        Dim filePath As String = AppCachePath & "ShareImage.png"
        Dim strPhotos As New List(Of String)
        For Each p As Logbook.Photo In lstPhotos.SelectedItems
            strPhotos.Add(p.AbsolutePath)
        Next
        ' The bitmap is disposed after saving, and every send overwrites the same ShareImage.png.
        Using ShareBitmap = clsShareDive.GetBitmap(Profiles, strPhotos)
            ShareBitmap.Save(filePath, ImageFormat.Png)
        End Using

        clsShare.SharedText = txtMessage.Text
        clsShare.SharedBitmapPath = filePath
        clsShare.SharedFilePath = filePath
        clsShare.ShowShareUI()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' WPF only accepts a DialogResult on a window shown with ShowDialog, and setting it closes
        ' that window; a modeless window is closed directly instead.
        If ComponentDispatcher.IsThreadModal Then
            DialogResult = False
        Else
            Close()
        End If
    End Sub

    Private Sub lstPhotos_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstPhotos.SelectionChanged
        RefreshPreview()
    End Sub
End Class
End Namespace
