' Partial code for the details window that manages a map of places, a buddy page with photo,
' QR-code and vCard import features, and parts of an equipment page. LoadMap builds one marker per
' stored place, and keeps them in PushPinDict keyed by place ID, which MapShowPlace later uses to
' highlight one place as CurPushPin. A right-click stores the clicked coordinate in CurMapPos, and
' the "set" context menu then writes it to the place and moves a pin there. The buddy and
' equipment photo handlers pass the target image to the shared image popup and button handlers
' through popImage.Tag. The QR popup keeps the raw text behind its code in picQR.Tag for the call,
' mail, web, map and print buttons.
Imports System.Runtime.InteropServices
Imports Microsoft.Toolkit.Uwp.Notifications
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsPresentation
Imports ThoughtWorks.QRCode.Codec
Imports Ionic.Zip
Imports Xceed.Wpf.Toolkit.PropertyGrid
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports Alrevo.Logbook
Imports Alrevo.Controls
Imports Alrevo.Printing
Imports Alrevo.Common
Imports vCard = Fonlow.VCard
' system
Imports System.IO
Imports System.Web
Imports System.Collections.Generic
Imports System.Security
Imports System.Security.Cryptography
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls
Imports System.Math

Namespace Alrevo
Partial Public Class frmDetails
    Inherits Window

    '' Map Section
#Region "Map Section"
    ''' <summary>
    ''' Rebuilds every place marker from the Place table and prepares the unplaced NewPushPin, so it
    ''' must run before MapShowPlace or cmnuMapSet_Click use PushPinDict or NewPushPin. AlphaFlag
    ''' picks the image set, and pins 4/2 are the normal look while pins 3/blank are the highlighted
    ''' look used elsewhere.
    ''' </summary>
    Private Sub LoadMap()
        Dim img As System.Windows.Controls.Image
        Dim pin As GMap.NET.WindowsPresentation.GMapMarker
        Dim loc As Logbook.Place
        Dim lat As Double
        Dim lng As Double
        Dim coor As GMap.NET.PointLatLng
        Dim dr As DataRow
        Dim bim As BitmapImage

        If AlphaFlag = True Then
            bim = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace4.png")
        Else
            bim = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace2.png")
        End If

        ' Markers and dictionary are cleared together so PushPinDict holds only markers that are
        ' on the map.
        GMap1.Markers.Clear()
        PushPinDict.Clear()

        ' load all places with coordinates 
        Common.LogDB.LoadData("SELECT ID, Place, Lat, Lon FROM Place WHERE Lat <> '' AND Lon <> '' ORDER BY Place", "Place")

        ' With no placed rows the map zooms out to 1 to show the whole world; otherwise the zoom
        ' is left as it is.
        If Common.LogDB.DBTable.Rows.Count = 0 Then
            GMap1.Zoom = 1
        Else
            For Each dr In Common.LogDB.DBTable.Rows
                ' Stored coordinate text is converted to decimal degrees; the same raw strings are
                ' also kept on the Place object below.
                lat = Converter.Geo.WG84ToDouble(Converter.Format.ToNormalString(dr("Lat")))
                lng = Converter.Geo.WG84ToDouble(Converter.Format.ToNormalString(dr("Lon")))
                coor = New GMap.NET.PointLatLng(lat, lng)
                ' add location
                loc = New Logbook.Place(dr("ID"), Converter.Format.ToNormalString(dr("Place")), True)
                loc.Lat = Converter.Format.ToNormalString(dr("Lat"))
                loc.Lon = Converter.Format.ToNormalString(dr("Lon"))
                ' The Place carries its coordinate in Tag, and the image carries the Place in its
                ' Tag, so a clicked marker shape leads back to its place and position.
                loc.Tag = coor

                ' add shape
                img = New Image
                img.Stretch = Media.Stretch.None
                img.Source = bim
                img.ToolTip = loc.LocationName
                img.Tag = loc
                pin = New GMapMarker(coor)
                pin.Shape = img
                ' Lifts the pin image 32 pixels above the coordinate so the image stands over the
                ' point instead of being centered on it.
                pin.Offset = New Point(0, -32)

                ' add overlapping
                GMap1.Markers.Add(pin)
                ' The place ID is the key that MapShowPlace looks up to find this marker.
                PushPinDict.Add(dr("ID"), pin)
            Next
        End If

        ' create the new location pushpin
        img = New Image
        img.Stretch = Media.Stretch.None

        If AlphaFlag = True Then
            img.Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace3.png")
        Else
            img.Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace.png")
        End If
        ' Starts at 0,0 and is not added to the map here; cmnuMapSet_Click positions and adds it
        ' when a place has no marker yet.
        NewPushPin = New GMapMarker(New PointLatLng(0, 0))
        NewPushPin.Shape = img
        NewPushPin.Offset = New Point(0, -32)

    End Sub

    ''' <summary>
    ''' Switches the highlight from the previous place to PlaceID and centers the map on it. An ID
    ''' with no marker, such as a place without coordinates, only clears the old highlight and
    ''' leaves the map where it is.
    ''' </summary>
    Private Sub MapShowPlace(PlaceID As Integer)
        ' reset last marker
        If CurPushPin IsNot Nothing Then
            If AlphaFlag = True Then
                CType(CurPushPin.Shape, Image).Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace4.png")
            Else
                CType(CurPushPin.Shape, Image).Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace2.png")
            End If
            ' The old pin goes back to the normal image and to ZIndex 0, so only one pin is
            ' highlighted at a time.
            CurPushPin.ZIndex = 0
            CurPushPin = Nothing
        End If

        ' set position and marker
        If PushPinDict.ContainsKey(PlaceID) Then
            ' set zoom level if map has no position
            If GMap1.Position = New GMap.NET.PointLatLng(0, 0) Then
                ' Zoom 12 is applied only when the map still sits at 0,0, so a zoom the user
                ' already chose is kept when moving between places.
                GMap1.Zoom = 12
            End If
            ' switch the marker
            CurPushPin = PushPinDict(PlaceID)
            If AlphaFlag = True Then
                CType(CurPushPin.Shape, Image).Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace3.png")
            Else
                CType(CurPushPin.Shape, Image).Source = Tools.SystemTools.GetImageFromResource("Logbook/Images/Map/MapPinPlace.png")
            End If
            ' ZIndex of Count+1 is above every other marker's, so with 50 pins the selected one
            ' gets 51 and draws on top.
            CurPushPin.ZIndex = PushPinDict.Count + 1
            GMap1.Position = CurPushPin.Position
        End If

        ' remove new pin
        If GMap1.Markers.Contains(NewPushPin) Then GMap1.Markers.Remove(NewPushPin)

    End Sub

    ''' <summary>
    ''' Records the geographic point under the cursor on right-button down, which happens before the
    ''' context menu opens, so cmnuMapSet_Click sees the spot that was clicked.
    ''' </summary>
    Private Sub GMap1_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles GMap1.MouseRightButtonDown
        ' get mouse position
        Dim p As Point = e.GetPosition(GMap1)
        CurMapPos = GMap1.FromLocalToLatLng(p.X, p.Y)
    End Sub

    Private Sub GMap1_OnMapZoomChanged() Handles GMap1.OnMapZoomChanged
        ' Re-centers on the selected pin after every zoom change so zooming keeps the current
        ' place in view.
        If CurPushPin Is Nothing = False Then
            GMap1.Position = CurPushPin.Position
        End If
    End Sub

    ''' <summary>
    ''' Writes the right-clicked coordinate into the place and marks the form as changed. A place
    ''' that already has a marker has that marker moved; otherwise the spare NewPushPin is shown
    ''' there, named after the place name text.
    ''' </summary>
    Private Sub cmnuMapSet_Click(sender As Object, e As RoutedEventArgs) Handles cmnuMapSet.Click
        ' set coordinates to map position
        If CurMapPos = Nothing = False Then
            SetCoordinates(CurMapPos.Lat, CurMapPos.Lng)
            DataChanged = True

            ' change pin
            If CurPushPin IsNot Nothing Then
                CurPushPin.Position = CurMapPos
            Else
                NewPushPin.Position = CurMapPos
                CType(NewPushPin.Shape, Image).ToolTip = txtPlaceName.Text
                ' The contains check prevents adding NewPushPin twice when the position is set
                ' repeatedly.
                If Not GMap1.Markers.Contains(NewPushPin) Then GMap1.Markers.Add(NewPushPin)
            End If
        End If
    End Sub

    ''' <summary>
    ''' All provider menu items share this handler; the sender's Name picks the provider, and
    ''' exactly one item ends up checked.
    ''' </summary>
    Private Sub cmnuMapProvider_Click(sender As Object, e As RoutedEventArgs) Handles _
    cmnuMapProviderOSM.Click, _
    cmnuMapProviderBingStr.Click, _
    cmnuMapProviderBingSat.Click, _
    cmnuMapProviderBingHyb.Click, _
    cmnuMapProviderGoogleStr.Click, _
    cmnuMapProviderGoogleSat.Click, _
    cmnuMapProviderGoogleHyb.Click
        Dim mnu As MenuItem = sender

        ' uncheck all
        cmnuMapProviderOSM.IsChecked = False
        cmnuMapProviderBingStr.IsChecked = False
        cmnuMapProviderBingSat.IsChecked = False
        cmnuMapProviderBingHyb.IsChecked = False
        cmnuMapProviderGoogleStr.IsChecked = False
        cmnuMapProviderGoogleSat.IsChecked = False
        cmnuMapProviderGoogleHyb.IsChecked = False

        Select Case mnu.Name
            Case "cmnuMapProviderOSM"
                GMap1.MapProvider = GMapProviders.OpenStreetMap
                cmnuMapProviderOSM.IsChecked = True
            Case "cmnuMapProviderBingStr"
                GMap1.MapProvider = GMapProviders.BingMap
                cmnuMapProviderBingStr.IsChecked = True
            Case "cmnuMapProviderBingSat"
                GMap1.MapProvider = GMapProviders.BingSatelliteMap
                cmnuMapProviderBingSat.IsChecked = True
            Case "cmnuMapProviderBingHyb"
                GMap1.MapProvider = GMapProviders.BingHybridMap
                cmnuMapProviderBingHyb.IsChecked = True
            Case "cmnuMapProviderGoogleStr"
                GMap1.MapProvider = GMapProviders.GoogleMap
                cmnuMapProviderGoogleStr.IsChecked = True
            Case "cmnuMapProviderGoogleSat"
                GMap1.MapProvider = GMapProviders.GoogleSatelliteMap
                cmnuMapProviderGoogleSat.IsChecked = True
            Case "cmnuMapProviderGoogleHyb"
                GMap1.MapProvider = GMapProviders.GoogleHybridMap
                cmnuMapProviderGoogleHyb.IsChecked = True
        End Select

        ' The chosen provider's Id is saved under Map/MapProvider2 so the choice is persisted.
        Settings.SaveString("Map", "MapProvider2", GMap1.MapProvider.Id.ToString)
    End Sub
#End Region

    '' Buddypage functions
#Region "Buddypage functions"
    ''' <summary>
    ''' Capturing on press lets the release handler confirm that press and release both happened on
    ''' the photo border, so it acts as a click.
    ''' </summary>
    Private Sub brdBuddyPhoto_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles brdBuddyPhoto.MouseLeftButtonDown
        brdBuddyPhoto.CaptureMouse()
    End Sub

    Private Sub brdBuddyPhoto_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles brdBuddyPhoto.MouseLeftButtonUp
        If brdBuddyPhoto.IsMouseCaptured = True Then
            brdBuddyPhoto.ReleaseMouseCapture()

            ' popImage.Tag tells the shared image handlers which Image control to work on; the
            ' equipment page sets it to picEquipPhoto instead.
            popImage.Tag = picBuddyPhoto
            popImage.PlacementTarget = brdBuddyPhoto
            popImage.Placement = Primitives.PlacementMode.Bottom
            DirectCast(popImage.Child, PopupContentControl).SetupLayout()
            ' Without a photo the click goes straight to adding one; with a photo it opens the
            ' popup below the border.
            If picBuddyPhoto.Source Is Nothing Then
                btnImageAdd_Click(Nothing, Nothing)
                ToggleBuddyPhoto()
            Else
                popImage.IsOpen = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accepts file drops and HTML fragments, such as an image dragged from a web page, and refuses
    ''' everything else.
    ''' </summary>
    Private Sub brdBuddyPhoto_PreviewDragOver(sender As Object, e As DragEventArgs) Handles brdBuddyPhoto.PreviewDragOver
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True _
        OrElse e.Data.GetDataPresent("text/html") Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' An HTML drop takes the image source found in the fragment, and a file drop takes only the
    ''' first file. An empty path, from no match or no file, leaves the photo untouched.
    ''' </summary>
    Private Sub brdBuddyPhoto_Drop(sender As Object, e As DragEventArgs) Handles brdBuddyPhoto.Drop
        Dim strPath As String = ""

        ' drop images from web pages
        If e.Data.GetDataPresent("text/html") Then
            strPath = Tools.Web.GetImageSource(e.Data.GetData("text/html"))
        ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
            ' dropping single/multiple files in single/multiple selection mode
            strPath = CType(e.Data.GetData(DataFormats.FileDrop), String()).FirstOrDefault
        End If
        If Not strPath = "" Then
            Dim P As New Photo()
            P.Path = strPath
            picBuddyPhoto.Source = P.GetImageSource(1000)
            ' The path is kept in Tag beside the loaded image, and IsRelativePath takes the
            ' current UseRelativePath setting for this new photo.
            picBuddyPhoto.Tag = strPath
            DataChanged = True
            IsRelativePath = UseRelativePath
            ToggleBuddyPhoto()
        End If
    End Sub

    Private Sub btnBuddyURL_Click(sender As Object, e As RoutedEventArgs) Handles btnBuddyURL.Click
        popImage.Tag = picBuddyPhoto
        btnImageAddURL_Click(Nothing, Nothing)
        ToggleBuddyPhoto()
    End Sub

    ''' <summary>
    ''' Builds a QR code for the clicked contact field and shows only the action button that fits
    ''' it: map for address, call for the phone numbers, mail for email, and website for URL.
    ''' picQR.Tag receives the raw field text those buttons and printing use.
    ''' </summary>
    Private Sub btnPopBuddy_Click(sender As Object, e As RoutedEventArgs) Handles _
    btnPopBuddyAddress.Click,
    btnPopBuddyPhone.Click,
    btnPopBuddyMobile.Click,
    btnPopBuddyFax.Click,
    btnPopBuddyEmail.Click,
    btnPopBuddyUrl.Click
        Dim strName As String
        Dim strAddress As String
        picQR.Tag = ""
        Select Case CType(sender, Button).Name
            Case "btnPopBuddyAddress"
                ' An address code needs a first name; without one the image and Tag are cleared
                ' and no popup opens. The address text is street, city and zip joined with ", ".
                If txtBuddyFirstname.Text <> "" Then
                    strName = Buddy.BuddyToString(txtBuddyFirstname.Text, txtBuddyLastname.Text)
                    strAddress = Converter.Format.ToNormalString(txtBuddyStreet.Text & ", " & txtBuddyCity.Text & ", " & txtBuddyZip.Text)

                    btnQREmail.Visibility = Visibility.Hidden
                    btnQRWebsite.Visibility = Visibility.Hidden
                    btnQRSkype.Visibility = Visibility.Hidden
                    btnQRMap.Visibility = Visibility.Visible

                    picQR.Source = Tools.Graphic.Bitmap2BitmapImage(Tools.Graphic.GetQRContact(strName, strAddress, txtBuddyPhone.Text, txtBuddyEmail.Text))
                    picQR.Tag = strAddress
                Else
                    picQR.Source = Nothing
                    picQR.Tag = ""
                End If
            Case "btnPopBuddyPhone"
                btnQREmail.Visibility = Visibility.Hidden
                btnQRWebsite.Visibility = Visibility.Hidden
                btnQRSkype.Visibility = Visibility.Visible
                btnQRMap.Visibility = Visibility.Hidden

                picQR.Source = Tools.Graphic.Bitmap2BitmapImage(Tools.Graphic.GetQRPhone(txtBuddyPhone.Text))
                picQR.Tag = txtBuddyPhone.Text
            Case "btnPopBuddyMobile"
                btnQREmail.Visibility = Visibility.Hidden
                btnQRWebsite.Visibility = Visibility.Hidden
                btnQRSkype.Visibility = Visibility.Visible
                btnQRMap.Visibility = Visibility.Hidden

                picQR.Source = Tools.Graphic.Bitmap2BitmapImage(Tools.Graphic.GetQRPhone(txtBuddyMobile.Text))
                picQR.Tag = txtBuddyMobile.Text
            Case "btnPopBuddyFax"
                btnQREmail.Visibility = Visibility.Hidden
                btnQRWebsite.Visibility = Visibility.Hidden
                btnQRSkype.Visibility = Visibility.Visible
                btnQRMap.Visibility = Visibility.Hidden

                picQR.Source = Tools.Graphic.Bitmap2BitmapImage(Tools.Graphic.GetQRPhone(txtBuddyFax.Text))
                picQR.Tag = txtBuddyFax.Text
            Case "btnPopBuddyEmail"
                btnQREmail.Visibility = Visibility.Visible
                btnQRWebsite.Visibility = Visibility.Hidden
                btnQRSkype.Visibility = Visibility.Hidden
                btnQRMap.Visibility = Visibility.Hidden

                picQR.Source = Tools.Graphic.Bitmap2BitmapImage(Tools.Graphic.GetQREmail(txtBuddyEmail.Text))
                picQR.Tag = txtBuddyEmail.Text
            Case "btnPopBuddyUrl"
                btnQREmail.Visibility = Visibility.Hidden
                btnQRWebsite.Visibility = Visibility.Visible
                btnQRSkype.Visibility = Visibility.Hidden
                btnQRMap.Visibility = Visibility.Hidden

                picQR.Source = Tools.Graphic.Bitmap2BitmapImage(Tools.Graphic.GetQRWebsite(txtBuddyUrl.Text))
                picQR.Tag = txtBuddyUrl.Text
        End Select

        ' The popup opens only for non-empty text, so an empty phone field produces a code image
        ' but leaves the popup closed because Tag is "".
        If picQR.Tag <> "" Then
            popQR.PlacementTarget = sender
            popQR.IsOpen = True
        End If
    End Sub

    ''' <summary>
    ''' Imports one vCard file as a new Buddy row, saves it to the database and refreshes the view.
    ''' Any parse or database error is shown in a message box; an error before UpdateData leaves
    ''' nothing written.
    ''' </summary>
    Private Sub mnuImpvCard_Click(sender As Object, e As RoutedEventArgs)
        Dim dlgOpen As New Microsoft.Win32.OpenFileDialog()

        dlgOpen.Filter = "vCard (*.vcf)|*.vcf"
        dlgOpen.FileName = ""

        If dlgOpen.ShowDialog() = True Then
            ' use fonlow.VCard plugin
            Dim vc As vCard.VCard
            Dim dr As DataRow

            Try
                vc = vCard.VCardReader.ParseText(File.ReadAllText(dlgOpen.FileName))

                ' The query for ID -1 loads the Buddy columns into DBTable so that NewRow gets the
                ' table's schema.
                Common.LogDB.LoadData("SELECT * FROM Buddy WHERE ID=-1", "Buddy")
                dr = Common.LogDB.DBTable.NewRow
                ' The new row gets the next ID plus a fresh UUID and a UTC update time.
                dr("ID") = Common.LogDB.GetNextID("Buddy")
                dr("UUID") = Guid.NewGuid
                dr("Updated") = DateTime.UtcNow

                dr("FirstName") = vc.GivenName
                dr("LastName") = vc.Surname
                dr("Comments") = vc.Note

                ' addresses 
                If vc.Addresses.Count >= 1 Then
                    dr("Street") = vc.Addresses(0).Street
                    dr("Zip") = vc.Addresses(0).Postcode
                    dr("City") = vc.Addresses(0).Locality
                    dr("State") = vc.Addresses(0).Region
                    dr("Country") = vc.Addresses(0).Country
                End If
                If vc.Emails.Count >= 1 Then
                    dr("Email") = vc.Emails(0).Address
                End If
                If vc.URLs.Count >= 1 Then
                    dr("URL") = vc.URLs(0).Address
                End If
                If Not vc.Birthday = Nothing Then
                    dr("Birthdate") = vc.Birthday
                End If

                ' phone numbers
                For Each phone As vCard.PhoneNumber In vc.Phones
                    Select Case phone.PhoneTypes
                        Case vCard.PhoneTypes.Fax
                            dr("Fax") = phone.Number
                        Case vCard.PhoneTypes.Cell
                            dr("Mobile") = phone.Number
                        Case vCard.PhoneTypes.Voice
                            dr("Phone") = phone.Number
                        Case vCard.PhoneTypes.Cell Or vCard.PhoneTypes.Voice
                            dr("Mobile") = phone.Number
                        Case vCard.PhoneTypes.None
                            ' do nothing
                    End Select
                Next

                Common.LogDB.DBTable.Rows.Add(dr)
                Common.LogDB.UpdateData(Common.LogDB.DBTable)
                RefreshData()

            Catch ex As Exception
                MessageBox.Show(ex.Message, "vCard", System.Windows.MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The action buttons act on picQR.Tag, the raw text set by btnPopBuddy_Click rather than the
    ''' image.
    ''' </summary>
    Private Sub btnQRSkype_Click(sender As Object, e As RoutedEventArgs) Handles btnQRSkype.Click
        Tools.SystemTools.CallPhone((picQR.Tag))
    End Sub

    Private Sub btnQRWebsite_Click(sender As Object, e As RoutedEventArgs) Handles btnQRWebsite.Click
        Tools.Web.OpenWebsite(picQR.Tag)
    End Sub

    Private Sub btnQREmail_Click(sender As Object, e As RoutedEventArgs) Handles btnQREmail.Click
        Tools.Web.OpenEmail(picQR.Tag)
    End Sub

    Private Sub btnQRMap_Click(sender As Object, e As RoutedEventArgs) Handles btnQRMap.Click
        ' For the address code, Tag holds the street, city and zip text, which is turned into a
        ' maps URL.
        Tools.Web.OpenWebsite(Converter.Geo.GetGoogleMapsURL(picQR.Tag.ToString))
    End Sub

    ''' <summary>
    ''' Copy, save and print do nothing while no QR image is shown; printing uses Tag as its
    ''' caption.
    ''' </summary>
    Private Sub btnQRCopy_Click(sender As Object, e As RoutedEventArgs) Handles btnQRCopy.Click
        If Not picQR.Source Is Nothing Then
            System.Windows.Clipboard.SetImage(CType(picQR.Source, BitmapSource))
        End If
    End Sub

    Private Sub btnQRSave_Click(sender As Object, e As RoutedEventArgs) Handles btnQRSave.Click
        If Not picQR.Source Is Nothing Then
            Tools.Graphic.SaveImage(CType(picQR.Source, BitmapSource), "QR-Code", Tools.Graphic.ImageFormat.Png)
        End If
    End Sub

    Private Sub btnQRPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnQRPrint.Click
        If Not picQR.Source Is Nothing Then
            Print.Image(Tools.Graphic.BitmapSourceToBitmap(CType(picQR.Source, BitmapSource)), picQR.Tag.ToString)
        End If
    End Sub

    ''' <summary>
    ''' The placeholder label and the URL button are visible only while there is no buddy photo, so
    ''' callers run this after any change to the photo.
    ''' </summary>
    Private Sub ToggleBuddyPhoto()
        If picBuddyPhoto.Source Is Nothing Then
            lblBuddyPhoto.Visibility = Visibility.Visible
            btnBuddyURL.Visibility = Visibility.Visible
        Else
            lblBuddyPhoto.Visibility = Visibility.Hidden
            btnBuddyURL.Visibility = Visibility.Hidden
        End If
    End Sub
#End Region

#Region "Equipment page"
    ''' <summary>
    ''' On leaving the field a numeric price is reformatted as currency in the current culture.
    ''' Non-numeric text is cleared, reported, and focus is sent back to the field.
    ''' </summary>
    Private Sub txtEquipPrice_LostFocus(sender As Object, e As RoutedEventArgs)
        If txtEquipPrice.Text <> "" Then
            If IsNumeric(txtEquipPrice.Text) Then
                txtEquipPrice.Text = CType(txtEquipPrice.Text, Single).ToString("C")
            Else
                txtEquipPrice.Text = ""
                MessageBox.Show(lngDLL.LoadText(4570), Title, System.Windows.MessageBoxButton.OK, MessageBoxImage.Error)
                txtEquipPrice.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles both check and uncheck. Checking asks for the number of warning days, and unchecking
    ''' saves 0 and clears scheduled notifications.
    ''' </summary>
    Private Sub chkEquipRevision_Checked(sender As Object, e As RoutedEventArgs) Handles _
    chkEquipRevision.Checked,
    chkEquipRevision.Unchecked
        Dim days As String = CType(Common.EquipmentNotification, String)
        Dim ndays As Integer

        ' A stored value that is not numeric, or that is 0 when checking, is offered as 30 in the
        ' dialog.
        If Not IsNumeric(days) Then days = "30"

        If chkEquipRevision.IsChecked = True Then
            If days = "0" Then days = "30"
            ' show dialog
            Dim frm As New frmTaskDialog
            frm.Title = Title
            frm.lblHeader.Text = lngDLL.LoadText(4572)
            frm.lblMessage.Text = lngDLL.LoadText(4574)
            frm.txtInput.Text = days
            frm.Owner = Me
            If frm.ShowDialog = True Then
                days = frm.txtInput.Text
                ' Only a positive number is accepted. For example, input "14" saves EquipWarn=14,
                ' stores it in EquipmentNotification and puts 14 in the checkbox label.
                If IsNumeric(days) AndAlso Converter.Format.ToNumericInt(days) > 0 Then
                    ' all clear
                    ndays = days
                    If ndays < 0 Then ndays = 0 - ndays
                    Settings.SaveString("Start", "EquipWarn", ndays.ToString)
                    Common.EquipmentNotification = ndays
                    chkEquipRevision.Content = lngDLL.LoadText(4573, ndays.ToString)
                    ' The revision warning is shown only when RunsOnWin10(19041) returns True.
                    If Tools.SystemTools.RunsOnWin10(19041) = True Then
                        Logbook.Equipment.ShowRevisionWarning()
                    End If
                Else
                    MessageBox.Show(lngDLL.LoadText(18136), lngDLL.LoadText(18539), MessageBoxButton.OK, MessageBoxImage.Error)
                    Settings.SaveString("Start", "EquipWarn", "0")
                    Common.EquipmentNotification = 0
                    chkEquipRevision.Content = lngDLL.LoadText(4572)
                    ' Setting IsChecked to False raises Unchecked, which runs this handler again
                    ' through the Else branch. That run saves 0 again and may clear scheduled
                    ' notifications.
                    chkEquipRevision.IsChecked = False
                    Exit Sub
                End If
            Else
                Settings.SaveString("Start", "EquipWarn", "0")
                Common.EquipmentNotification = 0
                chkEquipRevision.Content = lngDLL.LoadText(4572)
                chkEquipRevision.IsChecked = False
                Exit Sub
            End If
        Else
            ' resave notifications
            Settings.SaveString("Start", "EquipWarn", "0")
            Common.EquipmentNotification = 0
            chkEquipRevision.Content = lngDLL.LoadText(4572)
            If Tools.SystemTools.RunsOnWin10() = True Then
                Logbook.Equipment.ClearScheduledNotifications(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same press-and-release pattern as the buddy photo: capture on press, act on release.
    ''' </summary>
    Private Sub grdEquipPhoto_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles grdEquipPhoto.MouseLeftButtonDown
        grdEquipPhoto.CaptureMouse()
    End Sub

    Private Sub grdEquipPhoto_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles grdEquipPhoto.MouseLeftButtonUp
        If grdEquipPhoto.IsMouseCaptured = True Then
            grdEquipPhoto.ReleaseMouseCapture()

            ' Routes the shared image handlers to the equipment photo. An empty photo opens the
            ' add dialog, and an existing one goes to the image viewer instead of the popup.
            popImage.Tag = picEquipPhoto
            If picEquipPhoto.Source Is Nothing Then
                btnImageAdd_Click(Nothing, Nothing)
                ToggleEquipPhoto()
            Else
                btnImageView_Click(Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same drag filter as the buddy photo: files or HTML are copied, and anything else is refused
    ''' and marked handled.
    ''' </summary>
    Private Sub grdEquipPhoto_PreviewDragOver(sender As Object, e As DragEventArgs) Handles grdEquipPhoto.PreviewDragOver
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True _
        OrElse e.Data.GetDataPresent("text/html") Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
            e.Handled = True
        End If
    End Sub


#End Region

End Class
End Namespace
