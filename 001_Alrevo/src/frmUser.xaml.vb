' Edits one personal record in the Personal table and a list of certification records in the
' Brevets table, through a navigation list that switches between six panels. On load the form
' translates its captions, fills the combo lists and the menu, loads the personal row and the
' brevet list, and only then attaches the change handlers, so filling the controls does not mark
' anything as edited. Two flags, DataHasChanged and BrevetHasChanged, track unsaved edits; Ctrl+S,
' OK, closing and switching brevets check them before SaveData or SaveBrevet write the controls
' back. Each picture lives in an Image control whose Tag holds its file or web path and whose
' Source holds the picture, and popImage.Tag names the Image that the shared add, remove and view
' handlers act on. Saving stores the path, made relative when the path flags say so, plus a
' resized copy as a blob; loading prefers the file and falls back to the blob.
Imports System.Xaml
Imports System.Windows.Markup
Imports System.ComponentModel
Imports System.Data
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Imports Alrevo.Devices
Imports Alrevo.Controls

Imports Alrevo.Logbook
Imports Microsoft.Win32
Imports System.IO

Imports Alrevo.Converter
Imports Alrevo.Tools

Namespace Alrevo
Public Class frmUser

#Region "Declarations"

    ''' <summary>
    ''' Set True on load and cleared by the first Closing event, so the save prompt and the focus
    ''' hand-back run once per close.
    ''' </summary>
    Private MeIsOpen As Boolean
    ''' <summary>
    ''' Raised by BrevetDataChanged, which the brevet text fields and the front and back image
    ''' handlers call. Cleared by LoadBrevet, by a SaveBrevet that finds its row, and by LoadBrevets
    ''' when the list is empty.
    ''' </summary>
    Private BrevetHasChanged As Boolean
    ''' <summary>
    ''' Raised by DataChanged and by the photo, stamp and medical image handlers. Cleared by
    ''' LoadData and SaveData. No button reflects it; it is only checked on Ctrl+S, OK and Closing.
    ''' </summary>
    Private DataHasChanged As Boolean

    ''' <summary>
    ''' ID of the Brevets row shown in the brevet panel. SaveBrevet writes to this row, so it must
    ''' stay on the old brevet until any pending edits are saved.
    ''' </summary>
    Private CurrentBrevetID As Integer
    ''' <summary>
    ''' List position restored by LoadBrevets after each reload. It is clamped to the list range
    ''' there, so it can point past the end after a delete.
    ''' </summary>
    Private BrevetIndex As Integer

    ''' <summary>
    ''' Shared by the photo, the stamp and the medical check path. It is read from PhotoPath on load
    ''' and replaced by UseRelativePath whenever one of these images is picked, dropped or entered
    ''' as a URL. SaveData uses it to turn the stored paths back into relative form.
    ''' </summary>
    Private IsRelativePath As Boolean
    ''' <summary>
    ''' Counterpart for the front and back scans of the shown brevet. It is taken from Scan1Path
    ''' when a brevet loads and applied to Scan2Path as well.
    ''' </summary>
    Private IsRelativeBrevetPath As Boolean

#End Region

#Region "Form"

    ''' <summary>
    ''' The order matters. LoadMenu sets the nav selection before any name is loaded, so the header
    ''' starts as the page label. LoadBrevets selects a brevet, which makes the selection handler
    ''' load it. AddHandlers runs last, so none of this filling raises the edit flags.
    ''' </summary>
    Private Sub frmUser_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        MeIsOpen = True

        ' Only shows a top border on that system; nothing else changes.
        If SystemTools.RunsOnWin10 Then ModifyFor10()

        Translate()
        ' Fills the organisation and blood group lists before LoadData and LoadBrevet put the
        ' stored text into those combos.
        LoadComboItems()

        ' Selecting item 0 inside LoadMenu fires lstNav_SelectionChanged, which shows the general
        ' panel.
        LoadMenu()
        LoadData()
        ' LoadBrevets sets lstBrevets.SelectedIndex, whose handler sets CurrentBrevetID and calls
        ' LoadBrevet.
        LoadBrevets()

        AddHandlers()

    End Sub

    ''' <summary>
    ''' The modifier test needs exactly Control, so Ctrl+Shift+S does nothing. Each part is saved
    ''' only if its flag is set, with the brevet written first.
    ''' </summary>
    Private Sub frmUser_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyUp

        If e.Key = Input.Key.S AndAlso Keyboard.Modifiers = ModifierKeys.Control Then
            If BrevetHasChanged Then SaveBrevet()
            If DataHasChanged Then SaveData()
        End If

    End Sub

    ''' <summary>
    ''' Asks once when either flag is set. Yes runs both saves, and SaveBrevet does nothing unless a
    ''' row with CurrentBrevetID exists. No closes without saving; the close is never cancelled
    ''' here.
    ''' </summary>
    Private Sub frmUser_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing

        If MeIsOpen Then
            MeIsOpen = False

            If BrevetHasChanged Or DataHasChanged Then
                If MessageBox.Show(lngDLL.LoadText(18109), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                    SaveData()
                    SaveBrevet()
                End If
            End If

            ' Hands focus back to the main window after this one starts closing.
            MainForm.Focus()
        End If

    End Sub

    ''' <summary>
    ''' The index-to-panel mapping follows the item order in LoadMenu: 0 general, 1 contact, 2
    ''' brevets, 3 medical, 4 medical check, 5 comments. Only page 2 also shows the brevet list
    ''' stack. With no selection (index -1) no case matches and the panels stay as they were.
    ''' </summary>
    Private Sub lstNav_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstNav.SelectionChanged

        ' Runs before the panels switch; SetContentHeader reads lstNav.SelectedIndex, which is
        ' already the new page.
        SetContentHeader()

        Select Case lstNav.SelectedIndex
            Case 0
                panGeneral.Visibility = Visibility.Visible
                panContact.Visibility = Visibility.Hidden
                panBrevets.Visibility = Visibility.Hidden
                panMedical.Visibility = Visibility.Hidden
                panMediCheck.Visibility = Visibility.Hidden
                txtComments.Visibility = Visibility.Hidden
                stkBrevet.Visibility = Visibility.Hidden

            Case 1
                panGeneral.Visibility = Visibility.Hidden
                panContact.Visibility = Visibility.Visible
                panBrevets.Visibility = Visibility.Hidden
                panMedical.Visibility = Visibility.Hidden
                panMediCheck.Visibility = Visibility.Hidden
                txtComments.Visibility = Visibility.Hidden
                stkBrevet.Visibility = Visibility.Hidden

            Case 2
                panGeneral.Visibility = Visibility.Hidden
                panContact.Visibility = Visibility.Hidden
                panBrevets.Visibility = Visibility.Visible
                panMedical.Visibility = Visibility.Hidden
                panMediCheck.Visibility = Visibility.Hidden
                txtComments.Visibility = Visibility.Hidden
                stkBrevet.Visibility = Visibility.Visible

            Case 3
                panGeneral.Visibility = Visibility.Hidden
                panContact.Visibility = Visibility.Hidden
                panBrevets.Visibility = Visibility.Hidden
                panMedical.Visibility = Visibility.Visible
                panMediCheck.Visibility = Visibility.Hidden
                txtComments.Visibility = Visibility.Hidden
                stkBrevet.Visibility = Visibility.Hidden


            Case 4
                panGeneral.Visibility = Visibility.Hidden
                panContact.Visibility = Visibility.Hidden
                panBrevets.Visibility = Visibility.Hidden
                panMedical.Visibility = Visibility.Hidden
                panMediCheck.Visibility = Visibility.Visible
                txtComments.Visibility = Visibility.Hidden
                stkBrevet.Visibility = Visibility.Hidden

            Case 5
                panGeneral.Visibility = Visibility.Hidden
                panContact.Visibility = Visibility.Hidden
                panBrevets.Visibility = Visibility.Hidden
                panMedical.Visibility = Visibility.Hidden
                panMediCheck.Visibility = Visibility.Hidden
                txtComments.Visibility = Visibility.Visible
                stkBrevet.Visibility = Visibility.Hidden

        End Select

    End Sub

    ''' <summary>
    ''' Runs when the user picks another brevet and also whenever LoadBrevets clears and refills the
    ''' list.
    ''' </summary>
    Private Sub lstBrevets_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstBrevets.SelectionChanged

        ' Only real selections are remembered. The -1 raised by Items.Clear leaves the last index
        ' in place, so LoadBrevets can restore it.
        If lstBrevets.SelectedIndex > -1 Then BrevetIndex = lstBrevets.SelectedIndex

        ' CurrentBrevetID still holds the previously shown brevet at this point, so answering Yes
        ' writes the old brevet's edits. SaveBrevet reloads the list, which re-enters this handler
        ' for the new index.
        If BrevetHasChanged Then
            If MessageBox.Show(lngDLL.LoadText(18109), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                SaveBrevet()
            End If
        End If

        ' Loads the newly selected brevet. The ID comes from the Brevet object that LoadBrevets
        ' built from the row's ID column.
        If lstBrevets.SelectedIndex <> -1 And lstBrevets.SelectedItem IsNot Nothing Then
            CurrentBrevetID = CType(lstBrevets.SelectedItem, Brevet).ID
            LoadBrevet()
            SetContentHeader()
        End If


    End Sub

#End Region

#Region "Load & Save Data"

    ''' <summary>
    ''' Every caption and tooltip comes from lngDLL.LoadText by numeric key. The four image
    ''' placeholder labels add a second, parenthesised line from one shared key.
    ''' </summary>
    Private Sub Translate()

        With lngDLL
            Me.Title = .LoadText(13000)

            btnOK.Content = .LoadText(4559)
            btnCancel.Content = .LoadText(20047)

            lblFirstname.Text = .LoadText(13001)
            lblLastname.Text = .LoadText(13002)
            lblStreet.Text = .LoadText(13003)
            lblZip.Text = .LoadText(13004)
            lblCity.Text = .LoadText(13005)
            lblState.Text = .LoadText(13006)
            lblCountry.Text = .LoadText(13007)
            lblPhone.Text = .LoadText(13008)
            lblMobile.Text = .LoadText(13009)
            lblFax.Text = .LoadText(13010)
            lblEmail.Text = .LoadText(13011)

            ' vbNewLine puts the hint under the caption, because the label sits inside the empty
            ' image frame.
            lblPhoto.Text = .LoadText(13032) & vbNewLine & "(" & .LoadText(2142) & ")"
            lblStamp.Text = .LoadText(18330) & vbNewLine & "(" & .LoadText(2142) & ")"
            lblMediCheck.Text = .LoadText(7096)

            btnPhotoURL.ToolTip = .LoadText(21021)
            btnMediURL.ToolTip = .LoadText(21021)

            lblBrevet.Text = .LoadText(13040)
            lblOrg.Text = .LoadText(13012)
            lblCertDate.Text = .LoadText(13013)
            lblCertNumber.Text = .LoadText(13014)
            lblInstructor.Text = .LoadText(13015)
            lblInstructorNo.Text = .LoadText(13016)

            lblFront.Text = .LoadText(13017, True) & vbNewLine & "(" & .LoadText(2142) & ")"
            lblBack.Text = .LoadText(13018, True) & vbNewLine & "(" & .LoadText(2142) & ")"

            btnFrontURL.ToolTip = .LoadText(21021)
            btnBackURL.ToolTip = .LoadText(21021)

            btnBrevetSave.ToolTip = .LoadText(13023)
            btnBrevetAdd.ToolTip = .LoadText(13027)
            btnBrevetDelete.ToolTip = .LoadText(13028)


            lblBirthdate.Text = .LoadText(13019)
            lblLastMediCheck.Text = .LoadText(13020)
            lblBloodgroup.Text = .LoadText(13021)
            lblEmergContact.Text = .LoadText(13022)

            ' These two tooltips are fixed text and are not taken from the language table.
            btnQRSkype.ToolTip = "Skype"
            btnQRWebsite.ToolTip = "Website"
            btnQREmail.ToolTip = .LoadText(13011, True)
            btnQRMap.ToolTip = .LoadText(21112)
            btnQRCopy.ToolTip = .LoadText(18096)
            btnQRSave.ToolTip = .LoadText(4555)
            btnQRPrint.ToolTip = .LoadText(2061)

            ' The image popup buttons get their tooltips here, although the popup is shared by all
            ' five image targets.
            btnImageAdd.ToolTip = .LoadText(7096)
            btnImageAddURL.ToolTip = .LoadText(21021)
            btnImageRemove.ToolTip = .LoadText(18033)
            btnImageView.ToolTip = .LoadText(21014)

            mnuThumbnails.Header = .LoadText(13041)
            mnuSortDate.Header = .LoadText(13042)
            mnuSortName.Header = .LoadText(13043)

        End With

    End Sub

    ''' <summary>
    ''' Called from the Loaded handler only when SystemTools.RunsOnWin10 is true.
    ''' </summary>
    Private Sub ModifyFor10()

        TopBorder.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' The item order here is the index contract used by lstNav_SelectionChanged, SetContentHeader
    ''' and txtFirstLastname_TextChanged. Items.Clear keeps a repeated call from duplicating
    ''' entries.
    ''' </summary>
    Private Sub LoadMenu()

        lstNav.Items.Clear()

        lstNav.Items.Add(New NavListBoxItem(SystemTools.GetImageFromResource("Logbook/Images/User/User16x16.png"), lngDLL.LoadText(13030)))
        lstNav.Items.Add(New NavListBoxItem(SystemTools.GetImageFromResource("Logbook/Images/User/Contact16x16.png"), lngDLL.LoadText(13039)))
        lstNav.Items.Add(New NavListBoxItem(SystemTools.GetImageFromResource("Logbook/Images/User/Certifications16x16.png"), lngDLL.LoadText(13033)))
        lstNav.Items.Add(New NavListBoxItem(SystemTools.GetImageFromResource("Logbook/Images/User/Medical16x16.png"), lngDLL.LoadText(13034)))
        lstNav.Items.Add(New NavListBoxItem(SystemTools.GetImageFromResource("Logbook/Images/User/MediCheck16x16.png"), lngDLL.LoadText(13044)))
        lstNav.Items.Add(New NavListBoxItem(SystemTools.GetImageFromResource("Logbook/Images/User/Comments16x16.png"), lngDLL.LoadText(13031)))

        ' Setting the index fires the selection handler, so panel visibility is set even before
        ' LoadData runs.
        lstNav.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Only the first row of Personal is used. If the table is empty the controls keep their
    ''' defaults and SaveData creates the row later.
    ''' </summary>
    Private Sub LoadData()

        Dim DBRow As DataRow
        Dim SQL As String
        Dim Photo As Photo

        SQL = "SELECT * FROM Personal"
        ' LogDB.LoadData fills LogDB.DBTable, which this method reads right after the call.
        LogDB.LoadData(SQL, "Userdata")

        If LogDB.DBTable.Rows.Count > 0 Then

            DBRow = LogDB.DBTable.Rows(0)

            ' Format.ToNormalString turns each column into text for the TextBox, and the same call
            ' is used for every nullable text column.
            txtFirstname.Text = Format.ToNormalString(DBRow("FirstName"))
            txtLastname.Text = Format.ToNormalString(DBRow("LastName"))
            txtStreet.Text = Format.ToNormalString(DBRow("Street"))
            txtZip.Text = Format.ToNormalString(DBRow("Zip"))
            txtCity.Text = Format.ToNormalString(DBRow("City"))
            txtState.Text = Format.ToNormalString(DBRow("State"))
            txtCountry.Text = Format.ToNormalString(DBRow("Country"))
            txtPhone.Text = Format.ToNormalString(DBRow("Phone"))
            txtMobile.Text = Format.ToNormalString(DBRow("Mobile"))
            txtFax.Text = Format.ToNormalString(DBRow("Fax"))
            txtEmail.Text = Format.ToNormalString(DBRow("Email"))
            txtUrl.Text = Format.ToNormalString(DBRow("URL"))
            txtComments.Text = Format.ToNormalString(DBRow("Comments"))

            ' Null dates become Nothing, which leaves the DatePicker empty.
            cmbBirthdate.SelectedDate = Format.ToNothingOrDate(DBRow("Birthdate"))
            cmbLastMediCheck.SelectedDate = Format.ToNothingOrDate(DBRow("LastMediCheck"))
            cmbBloodgroup.Text = Format.ToNormalString(DBRow("Bloodgroup"))
            txtEmergContact.Text = Format.ToNormalString(DBRow("EmergContact"))

            ' Tag keeps the path as stored. A relative path is converted to absolute so the file
            ' can be found, and IsRelativePath remembers to convert it back on save.
            imgPhoto.Tag = Format.ToNormalString(DBRow("PhotoPath"))
            IsRelativePath = Photo.IsRelativePath(imgPhoto.Tag)
            If IsRelativePath Then imgPhoto.Tag = Photo.GetAbsolutePath(imgPhoto.Tag)

            ' The file at the path wins over the stored blob. If the file exists but cannot be
            ' read, the photo is left blank rather than falling back. If the path no longer
            ' exists, the blob thumbnail is shown while Tag still holds the path.
            If Photo.Exists(imgPhoto.Tag.ToString) Then
                Try
                    Photo = New Photo
                    Photo.Path = imgPhoto.Tag.ToString
                    imgPhoto.Source = Photo.GetImageSource(1000)
                Catch ex As Exception
                    imgPhoto.Source = Nothing
                End Try
            Else
                imgPhoto.Source = Database.ImageFromBlob(DBRow("Photo"))
            End If

            ' The stamp has no path column, so its Tag is empty and the picture comes only from
            ' the blob.
            imgStamp.Tag = ""
            imgStamp.Source = Database.ImageFromBlob(DBRow("Stamp"))

            ' Shows or hides the placeholder label and URL button now that both sources are set.
            TogglePhoto()

            ' MediCheckPath is made absolute using IsRelativePath, which was taken from PhotoPath
            ' above; there is no separate flag for this path.
            picMediCheck.Tag = Format.ToNormalString(DBRow("MediCheckPath"))
            If IsRelativePath Then picMediCheck.Tag = Photo.GetAbsolutePath(picMediCheck.Tag)

            ' Same order as for the photo: readable file first, blank on a read error, blob when
            ' the file is absent.
            If Photo.Exists(picMediCheck.Tag.ToString) Then
                Try
                    Photo = New Photo
                    Photo.Path = picMediCheck.Tag.ToString
                    picMediCheck.Source = Photo.GetImageSource(1000)
                Catch ex As Exception
                    picMediCheck.Source = Nothing
                End Try
            Else
                picMediCheck.Source = Database.ImageFromBlob(DBRow("MediCheck"))
            End If

            ToggleMediCheck()

            ' Marks the freshly loaded data as unedited.
            DataHasChanged = False

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the brevet list from the Brevets table using the sort and thumbnail settings, then
    ''' reselects BrevetIndex, which loads that brevet through the selection handler.
    ''' </summary>
    Private Sub LoadBrevets()

        Dim DBRow As DataRow
        Dim SQL, Sort As String
        Dim Brevet As Brevet
        Dim HasPhoto As Boolean


        ' Thumbnails default to on ("1") when the setting has never been saved.
        HasPhoto = Format.ToBoolean(Settings.GetString("User", "Thumbnails", "1"))
        Sort = Settings.GetString("User", "BrevetSort", "CertDate DESC")
        ' Only two ORDER BY clauses can result. A stored value of "Brevet" sorts by name; any
        ' other value, for example "Org", becomes "CertDate DESC".
        If Sort <> "Brevet" Then Sort = "CertDate DESC"
        SQL = "SELECT * FROM Brevets ORDER BY " & Sort

        LogDB.LoadData(SQL, "Brevets")
        lstBrevets.Items.Clear()

        ' More than four rows force the scroll bar on, so 5 rows show it and 4 rows leave it to
        ' Auto.
        If LogDB.DBTable.Rows.Count > 4 Then
            ScrollViewer.SetVerticalScrollBarVisibility(lstBrevets, ScrollBarVisibility.Visible)
        Else
            ScrollViewer.SetVerticalScrollBarVisibility(lstBrevets, ScrollBarVisibility.Auto)
        End If

        For Each DBRow In LogDB.DBTable.Rows

            ' The list text is the organisation and the brevet name joined by a line break through
            ' Format.CombineStrings.
            Brevet = New Brevet(Format.ToNumericInt(DBRow("ID")), Format.CombineStrings(Format.ToNormalString(DBRow("Org")), vbNewLine, Format.ToNormalString(DBRow("Brevet"))))
            ' Scan1 is read only when thumbnails are on, so with the setting off the items carry
            ' no image.
            If HasPhoto Then Brevet.Scan1 = Alrevo.Tools.Database.ImageFromBlob(DBRow("Scan1"))
            lstBrevets.Items.Add(Brevet)

        Next

        ' Clamps the remembered index to the new list. After deleting the last of three items
        ' (index 2), two remain and the index becomes 1. Items.Clear left the selection at -1, so
        ' setting it always fires the selection handler.
        If lstBrevets.Items.Count > 0 Then
            panBrevets.IsEnabled = True

            If BrevetIndex < 0 Then BrevetIndex = 0
            If BrevetIndex >= lstBrevets.Items.Count Then BrevetIndex = lstBrevets.Items.Count - 1
            lstBrevets.SelectedIndex = BrevetIndex

            btnBrevetDelete.Visibility = Visibility.Visible
        Else
            panBrevets.IsEnabled = False

            txtBrevet.Text = ""
            cmbOrg.Text = ""
            cmbCertDate.SelectedDate = Nothing
            txtCertNumber.Text = ""
            txtInstructor.Text = ""
            txtInstructorNo.Text = ""

            imgFront.Source = Nothing
            imgBack.Source = Nothing

            btnBrevetDelete.Visibility = Visibility.Hidden
            btnBrevetSave.Visibility = Visibility.Hidden

            BrevetHasChanged = False
        End If

        ' The menu checks are set from the settings read above, so they are correct even when this
        ' runs from a menu click.
        mnuThumbnails.IsChecked = HasPhoto

        If Sort = "Brevet" Then
            mnuSortDate.IsChecked = False
            mnuSortName.IsChecked = True
        Else
            mnuSortDate.IsChecked = True
            mnuSortName.IsChecked = False
        End If

    End Sub

    ''' <summary>
    ''' Fills the brevet panel from the row whose ID is CurrentBrevetID. If no row matches, the
    ''' fields keep their previous values, but the edit flag is still cleared.
    ''' </summary>
    Private Sub LoadBrevet()

        Dim DBRow As DataRow
        Dim SQL As String
        Dim Photo As Photo

        SQL = "SELECT * FROM Brevets WHERE ID=" & CurrentBrevetID.ToString
        LogDB.LoadData(SQL, "Brevet")

        If LogDB.DBTable.Rows.Count > 0 Then

            DBRow = LogDB.DBTable.Rows(0)

            txtBrevet.Text = Format.ToNormalString(DBRow("Brevet"))
            cmbOrg.Text = Format.ToNormalString(DBRow("Org"))
            ' A null CertDate empties the DatePicker; otherwise the column value is assigned
            ' directly.
            If Format.IsNull(DBRow("CertDate")) Then
                cmbCertDate.SelectedDate = Nothing
            Else
                cmbCertDate.SelectedDate = DBRow("CertDate")
            End If
            txtCertNumber.Text = Format.ToNormalString(DBRow("Number"))
            txtInstructor.Text = Format.ToNormalString(DBRow("Instructor"))
            txtInstructorNo.Text = Format.ToNormalString(DBRow("InstructorNo"))

            ' Whether Scan1Path is relative decides IsRelativeBrevetPath, and that flag is reused
            ' for Scan2Path below.
            imgFront.Tag = Format.ToNormalString(DBRow("Scan1Path"))
            IsRelativeBrevetPath = Photo.IsRelativePath(imgFront.Tag)
            If IsRelativeBrevetPath Then imgFront.Tag = Photo.GetAbsolutePath(imgFront.Tag)

            ' Same rule as the personal images: readable file first, blank on a read error, the
            ' Scan1 blob when no file is found.
            If Photo.Exists(imgFront.Tag.ToString) Then
                Try
                    Photo = New Photo
                    Photo.Path = imgFront.Tag.ToString
                    imgFront.Source = Photo.GetImageSource(1000)
                Catch ex As Exception
                    imgFront.Source = Nothing
                End Try
            Else
                imgFront.Source = Database.ImageFromBlob(DBRow("Scan1"))
            End If

            imgBack.Tag = Format.ToNormalString(DBRow("Scan2Path"))
            If IsRelativeBrevetPath Then imgBack.Tag = Photo.GetAbsolutePath(imgBack.Tag)

            ' The back scan falls back to the Scan2 blob in the same way.
            If Photo.Exists(imgBack.Tag.ToString) Then
                Try
                    Photo = New Photo
                    Photo.Path = imgBack.Tag.ToString
                    imgBack.Source = Photo.GetImageSource(1000)
                Catch ex As Exception
                    imgBack.Source = Nothing
                End Try
            Else
                imgBack.Source = Database.ImageFromBlob(DBRow("Scan2"))
            End If

            ToggleBrevet()

        End If

        ' Filling the fields above fires BrevetDataChanged once the handlers are attached, so the
        ' flag and save button are reset here to mark a freshly loaded brevet as unedited.
        BrevetHasChanged = False
        btnBrevetSave.Visibility = Visibility.Hidden

    End Sub

    ''' <summary>
    ''' Personal fields report to DataChanged and brevet fields to BrevetDataChanged. Both take
    ''' EventArgs, so one method serves date and text events alike. Called once, after the first
    ''' load.
    ''' </summary>
    Private Sub AddHandlers()

        AddHandler cmbBirthdate.SelectedDateChanged, AddressOf DataChanged
        AddHandler cmbLastMediCheck.SelectedDateChanged, AddressOf DataChanged
        AddHandler cmbCertDate.SelectedDateChanged, AddressOf BrevetDataChanged

        AddHandler cmbBloodgroup.TextChanged, AddressOf DataChanged
        AddHandler cmbOrg.TextChanged, AddressOf BrevetDataChanged

        AddHandler txtFirstname.TextChanged, AddressOf DataChanged
        AddHandler txtLastname.TextChanged, AddressOf DataChanged
        AddHandler txtStreet.TextChanged, AddressOf DataChanged
        AddHandler txtZip.TextChanged, AddressOf DataChanged
        AddHandler txtCity.TextChanged, AddressOf DataChanged
        AddHandler txtState.TextChanged, AddressOf DataChanged
        AddHandler txtCountry.TextChanged, AddressOf DataChanged
        AddHandler txtPhone.TextChanged, AddressOf DataChanged
        AddHandler txtMobile.TextChanged, AddressOf DataChanged
        AddHandler txtFax.TextChanged, AddressOf DataChanged
        AddHandler txtEmail.TextChanged, AddressOf DataChanged
        AddHandler txtUrl.TextChanged, AddressOf DataChanged
        AddHandler txtEmergContact.TextChanged, AddressOf DataChanged
        AddHandler txtComments.TextChanged, AddressOf DataChanged

        AddHandler txtBrevet.TextChanged, AddressOf BrevetDataChanged
        AddHandler txtCertNumber.TextChanged, AddressOf BrevetDataChanged
        AddHandler txtInstructor.TextChanged, AddressOf BrevetDataChanged
        AddHandler txtInstructorNo.TextChanged, AddressOf BrevetDataChanged

    End Sub

    ''' <summary>
    ''' Besides raising the flag, it shows the brevet save button. The image handlers call it
    ''' directly with Nothing arguments.
    ''' </summary>
    Private Sub BrevetDataChanged(sender As Object, e As EventArgs)

        BrevetHasChanged = True
        btnBrevetSave.Visibility = Visibility.Visible

    End Sub

    ''' <summary>
    ''' Personal data has no save button; it is written by OK, Ctrl+S or the close prompt.
    ''' </summary>
    Private Sub DataChanged(sender As Object, e As EventArgs)

        DataHasChanged = True

    End Sub

    ''' <summary>
    ''' Reloads Personal so the write goes through a fresh table. It reuses row 0 or creates a new
    ''' row with the next ID, and that row is appended to the table only at the end.
    ''' </summary>
    Private Sub SaveData()

        Dim DBRow As DataRow
        Dim SQL As String
        Dim Img As System.Drawing.Image
        Dim Photo As Photo
        Dim ThumbDate As Date

        SQL = "SELECT * FROM Personal"
        LogDB.LoadData(SQL, "Userdata")
        ' GetNextID is asked only for a brand-new row; an existing row keeps its ID.
        If LogDB.DBTable.Rows.Count = 0 Then
            DBRow = LogDB.DBTable.NewRow
            DBRow("ID") = LogDB.GetNextID("Personal")
        Else
            DBRow = LogDB.DBTable.Rows(0)
        End If

        DBRow("FirstName") = txtFirstname.Text
        DBRow("LastName") = txtLastname.Text
        DBRow("Street") = txtStreet.Text
        DBRow("Zip") = txtZip.Text
        DBRow("City") = txtCity.Text
        DBRow("State") = txtState.Text
        DBRow("Country") = txtCountry.Text
        DBRow("Phone") = txtPhone.Text
        DBRow("Mobile") = txtMobile.Text
        DBRow("Fax") = txtFax.Text
        DBRow("Email") = txtEmail.Text
        DBRow("URL") = txtUrl.Text
        DBRow("Comments") = txtComments.Text
        ' When IsRelativePath is set, the absolute Tag path is converted back to relative form
        ' before it is stored.
        DBRow("PhotoPath") = IIf(IsRelativePath, Photo.GetRelativePath(Format.ToNormalString(imgPhoto.Tag)), Format.ToNormalString(imgPhoto.Tag))

        'Photo 
        Photo = New Photo(Format.ToNormalString(imgPhoto.Tag), imgPhoto.Source)
        If Photo.Exists() Then
            ' The image is read through Photo.GetImage and passed to Graphic.GenerateThumbnail
            ' with 430 and 320 before it becomes a blob.
            Img = Graphic.GenerateThumbnail(Photo.GetImage("TempPhoto", 1000), 430, 320, True)
            DBRow("Photo") = Database.ImageToBlob(Img, Nothing)
        ElseIf imgPhoto.Source Is Nothing Then
            DBRow("Photo") = DBNull.Value
        End If

        'Stamp
        Photo = New Photo(Format.ToNormalString(imgStamp.Tag), imgStamp.Source)
        If Photo.Exists() Then
            ' The stamp goes through the same steps with 300 and 300.
            Img = Graphic.GenerateThumbnail(Photo.GetImage("TempPhoto", 1000), 300, 300, True)
            DBRow("Stamp") = Database.ImageToBlob(Img, Nothing)
        ElseIf imgStamp.Source Is Nothing Then
            DBRow("Stamp") = DBNull.Value
        End If

        ' Uses the same relative flag as the photo path.
        DBRow("MediCheckPath") = IIf(IsRelativePath, Photo.GetRelativePath(picMediCheck.Tag.ToString), picMediCheck.Tag.ToString)

        'MediCheck
        Photo = New Photo(Format.ToNormalString(picMediCheck.Tag), picMediCheck.Source)
        If Photo.Exists() Then
            ' The medical check is stored larger than the other pictures and is the only blob
            ' encoded explicitly as JPEG; the others pass Nothing as the format.
            Img = Graphic.GenerateThumbnail(Photo.GetImage("TempPhoto", 1800), 1200, 1800, True)
            DBRow("MediCheck") = Database.ImageToBlob(Img, System.Drawing.Imaging.ImageFormat.Jpeg)
        ElseIf picMediCheck.Source Is Nothing Then
            DBRow("MediCheck") = DBNull.Value
        End If

        ' Text typed into the picker is parsed first, so a date the user typed but never committed
        ' to SelectedDate is still saved. If it does not parse, SelectedDate is used, and Nothing
        ' becomes DBNull.
        DBRow("Birthdate") = Format.ToDBNullOrDate(IIf(Date.TryParse(cmbBirthdate.Text, ThumbDate), ThumbDate, cmbBirthdate.SelectedDate))
        DBRow("LastMediCheck") = Format.ToDBNullOrDate(cmbLastMediCheck.SelectedDate)
        DBRow("Bloodgroup") = cmbBloodgroup.Text
        DBRow("EmergContact") = txtEmergContact.Text

        ' Each save stamps the row with the current UTC time.
        DBRow("Updated") = Date.UtcNow

        ' The table is still empty only when the row was created above. Only then does it get a
        ' new UUID and get appended.
        If LogDB.DBTable.Rows.Count = 0 Then
            DBRow("UUID") = Guid.NewGuid
            LogDB.DBTable.Rows.Add(DBRow)
        End If

        ' Pushes the Userdata table of LogDB.DBDataSet back to the database through the shared OLE
        ' adapter.
        LogDB.UpdateData(LogDB.DBDataSet, "Userdata", LogDB.DBDataAdapterOle)

        DataHasChanged = False

    End Sub

    ''' <summary>
    ''' Writes the brevet panel into the row with CurrentBrevetID. Nothing happens unless exactly
    ''' one such row exists; in that case the flag also stays set.
    ''' </summary>
    Private Sub SaveBrevet()

        Dim DBRow As DataRow
        Dim SQL As String
        Dim Img As System.Drawing.Image
        Dim Photo As Photo
        Dim ThumbDate As Date

        SQL = "SELECT * FROM Brevets WHERE ID=" & CurrentBrevetID.ToString
        LogDB.LoadData(SQL, "Brevets")

        If LogDB.DBTable.Rows.Count = 1 Then
            DBRow = LogDB.DBTable.Rows(0)

            DBRow("Brevet") = txtBrevet.Text
            DBRow("Org") = cmbOrg.Text
            ' The same typed-text-first date rule as the birth date.
            DBRow("CertDate") = Format.ToDBNullOrDate(IIf(Date.TryParse(cmbCertDate.Text, ThumbDate), ThumbDate, cmbCertDate.SelectedDate))
            DBRow("Number") = txtCertNumber.Text
            DBRow("Instructor") = txtInstructor.Text
            DBRow("InstructorNo") = txtInstructorNo.Text

            ' Both scan paths use the one IsRelativeBrevetPath flag.
            DBRow("Scan1Path") = IIf(IsRelativeBrevetPath, Photo.GetRelativePath(imgFront.Tag.ToString), imgFront.Tag.ToString)
            DBRow("Scan2Path") = IIf(IsRelativeBrevetPath, Photo.GetRelativePath(imgBack.Tag.ToString), imgBack.Tag.ToString)

            'Photo Front
            Photo = New Photo(Format.ToNormalString(imgFront.Tag), imgFront.Source)
            If Photo.Exists() Then
                Img = Graphic.GenerateThumbnail(Photo.GetImage("TempPhoto", 1000), 430, 320, True)
                DBRow("Scan1") = Database.ImageToBlob(Img, Nothing)
            ElseIf imgFront.Source Is Nothing Then
                DBRow("Scan1") = DBNull.Value
            End If

            'Photo Back
            Photo = New Photo(Format.ToNormalString(imgBack.Tag), imgBack.Source)
            If Photo.Exists() Then
                Img = Graphic.GenerateThumbnail(Photo.GetImage("TempPhoto", 1000), 430, 320, True)
                DBRow("Scan2") = Database.ImageToBlob(Img, Nothing)
            ElseIf imgBack.Source Is Nothing Then
                DBRow("Scan2") = DBNull.Value
            End If

            DBRow("Updated") = Date.UtcNow

            LogDB.UpdateData(LogDB.DBDataSet, "Brevets", LogDB.DBDataAdapterOle)

            BrevetHasChanged = False
            ' Reloading refreshes the list text and thumbnail with the saved values and reselects
            ' BrevetIndex, which loads the brevet again and hides the save button.
            LoadBrevets()

        End If


    End Sub

    ''' <summary>
    ''' Fixed suggestion lists. The values are saved from the combo Text, so stored values outside
    ''' these lists are kept as they are.
    ''' </summary>
    Private Sub LoadComboItems()

        cmbOrg.Items.Clear()

        cmbOrg.Items.Add("ACUC")
        cmbOrg.Items.Add("ADC")
        cmbOrg.Items.Add("ANDI")
        cmbOrg.Items.Add("BSAC")
        cmbOrg.Items.Add("CMAS")
        cmbOrg.Items.Add("DAN")
        cmbOrg.Items.Add("DMT")
        cmbOrg.Items.Add("FFESSM")
        cmbOrg.Items.Add("FIAS")
        cmbOrg.Items.Add("FIPSAS")
        cmbOrg.Items.Add("GUE")
        cmbOrg.Items.Add("HSE")
        cmbOrg.Items.Add("IAC")
        cmbOrg.Items.Add("IAHD")
        cmbOrg.Items.Add("IANTD")
        cmbOrg.Items.Add("IDA")
        cmbOrg.Items.Add("IDDA")
        cmbOrg.Items.Add("IDEA")
        cmbOrg.Items.Add("IMCA")
        cmbOrg.Items.Add("NASDS")
        cmbOrg.Items.Add("NAUI")
        cmbOrg.Items.Add("PDA")
        cmbOrg.Items.Add("PADI")
        cmbOrg.Items.Add("PDIC")
        cmbOrg.Items.Add("PSS")
        cmbOrg.Items.Add("RAID")
        cmbOrg.Items.Add("SAA")
        cmbOrg.Items.Add("SDI")
        cmbOrg.Items.Add("SNSI")
        cmbOrg.Items.Add("SRS")
        cmbOrg.Items.Add("SSAC")
        cmbOrg.Items.Add("SSI")
        cmbOrg.Items.Add("TDI")
        cmbOrg.Items.Add("VDST")
        cmbOrg.Items.Add("VDTL")
        cmbOrg.Items.Add("VIT")

        cmbBloodgroup.Items.Clear()

        ' The blood groups are written with the digit zero, positives first; a stored value is
        ' shown as text whether or not it is in this list.
        cmbBloodgroup.Items.Add("0+")
        cmbBloodgroup.Items.Add("A+")
        cmbBloodgroup.Items.Add("B+")
        cmbBloodgroup.Items.Add("AB+")
        cmbBloodgroup.Items.Add("0-")
        cmbBloodgroup.Items.Add("A-")
        cmbBloodgroup.Items.Add("B-")
        cmbBloodgroup.Items.Add("AB-")

    End Sub

#End Region

#Region "Medicheck"

    ''' <summary>
    ''' Shows the placeholder caption and URL button only while the photo is empty; the stamp gets
    ''' just the caption.
    ''' </summary>
    Private Sub TogglePhoto()

        If imgPhoto.Source Is Nothing Then
            lblPhoto.Visibility = Visibility.Visible
            btnPhotoURL.Visibility = Visibility.Visible
        Else
            lblPhoto.Visibility = Visibility.Hidden
            btnPhotoURL.Visibility = Visibility.Hidden

        End If

        If imgStamp.Source Is Nothing Then
            lblStamp.Visibility = Visibility.Visible
        Else
            lblStamp.Visibility = Visibility.Hidden
        End If


    End Sub

    ''' <summary>
    ''' An empty medical check shows the caption and URL button with a hand cursor. A filled one
    ''' shows the remove button and the magnifier cursor, which matches the click-to-view behaviour
    ''' in grdMediCheck_MouseLeftButtonUp.
    ''' </summary>
    Private Sub ToggleMediCheck()

        If picMediCheck.Source Is Nothing Then
            lblMediCheck.Visibility = Visibility.Visible
            btnMediURL.Visibility = Visibility.Visible
            btnMediCheck.Visibility = Visibility.Hidden
            grdMediCheck.Cursor = Input.Cursors.Hand
        Else
            lblMediCheck.Visibility = Visibility.Hidden
            btnMediURL.Visibility = Visibility.Hidden
            btnMediCheck.Visibility = Visibility.Visible
            grdMediCheck.Cursor = SystemTools.GetCursor("Tools/Resources/Magnifier.ico")
        End If

    End Sub

#End Region

#Region "Brevet"

    ''' <summary>
    ''' Front and back are toggled separately, so one scan can be present while the other still
    ''' shows its placeholder.
    ''' </summary>
    Private Sub ToggleBrevet()

        If imgFront.Source Is Nothing Then
            lblFront.Visibility = Visibility.Visible
            btnFrontURL.Visibility = Visibility.Visible
        Else
            lblFront.Visibility = Visibility.Hidden
            btnFrontURL.Visibility = Visibility.Hidden
        End If

        If imgBack.Source Is Nothing Then
            lblBack.Visibility = Visibility.Visible
            btnBackURL.Visibility = Visibility.Visible
        Else
            lblBack.Visibility = Visibility.Hidden
            btnBackURL.Visibility = Visibility.Hidden
        End If

    End Sub

#End Region

#Region "Personal"

    ''' <summary>
    ''' Attached through Handles, so it is active before AddHandlers and also fires while LoadData
    ''' fills the names. Only pages 0 and 2 show a name in the header.
    ''' </summary>
    Private Sub txtFirstLastname_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFirstname.TextChanged, txtLastname.TextChanged, txtBrevet.TextChanged

        If lstNav.SelectedIndex = 0 OrElse lstNav.SelectedIndex = 2 Then SetContentHeader()

    End Sub

    Private Sub SetContentHeader()

        Dim Header As String


        ' The combined name is built on every call but only used on page 0.
        Header = Format.CombineNames(txtFirstname.Text, txtLastname.Text)

        ' Falls back to the page label when the name or brevet name is empty. With no nav item
        ' selected, the header stays as it is.
        If lstNav.SelectedIndex < 0 Then Exit Sub
        If lstNav.SelectedIndex = 0 AndAlso Header <> "" Then
            panContent.Header = Header
        ElseIf lstNav.SelectedIndex = 2 AndAlso txtBrevet.Text <> "" Then
            panContent.Header = txtBrevet.Text
        Else
            ' Every nav item is a NavListBoxItem added by LoadMenu, so the cast holds for any
            ' selected index.
            panContent.Header = CType(lstNav.SelectedItem, NavListBoxItem).Label
        End If

    End Sub

    ''' <summary>
    ''' Builds a QR code for one contact field, keeps that field's raw text in picQR.Tag for the
    ''' action buttons, and shows only the action button that fits the field. The popup opens only
    ''' when Tag ends up non-empty.
    ''' </summary>
    Private Sub btnPop_Click(sender As Object, e As RoutedEventArgs) Handles btnPopAddress.Click, btnPopPhone.Click, btnPopMobile.Click, btnPopFax.Click, btnPopEmail.Click, btnPopUrl.Click

        Dim Header As String
        Dim Contact As String


        ' Cleared first, so an empty field or missing name cannot reopen the popup with the
        ' previous value.
        picQR.Tag = ""

        Select Case CType(sender, Button).Name
            Case "btnPopAddress"
                ' The address code needs a first name. For example, street "Main St 1", city
                ' "Town" and zip "12345" give the text "Main St 1, Town, 12345", which is also
                ' what the map button opens.
                If txtFirstname.Text <> "" Then
                    Header = Logbook.Buddy.BuddyToString(txtFirstname.Text, txtLastname.Text)
                    Contact = Format.ToNormalString(txtStreet.Text & ", " & txtCity.Text & ", " & txtZip.Text)

                    btnQREmail.Visibility = Visibility.Hidden
                    btnQRWebsite.Visibility = Visibility.Hidden
                    btnQRSkype.Visibility = Visibility.Hidden
                    btnQRMap.Visibility = Visibility.Visible

                    picQR.Source = Graphic.Bitmap2BitmapImage(Graphic.GetQRContact(Header, Contact, txtPhone.Text, txtEmail.Text))
                    picQR.Tag = Contact
                Else
                    picQR.Source = Nothing
                    picQR.Tag = ""
                End If
            ' Phone, mobile and fax all use the phone QR format and the call button; Tag holds the
            ' number as typed.
            Case "btnPopPhone"
                btnQREmail.Visibility = Visibility.Hidden
                btnQRWebsite.Visibility = Visibility.Hidden
                btnQRSkype.Visibility = Visibility.Visible
                btnQRMap.Visibility = Visibility.Hidden

                picQR.Source = Graphic.Bitmap2BitmapImage(Graphic.GetQRPhone(txtPhone.Text))
                picQR.Tag = txtPhone.Text
            Case "btnPopMobile"
                btnQREmail.Visibility = Visibility.Hidden
                btnQRWebsite.Visibility = Visibility.Hidden
                btnQRSkype.Visibility = Visibility.Visible
                btnQRMap.Visibility = Visibility.Hidden

                picQR.Source = Graphic.Bitmap2BitmapImage(Graphic.GetQRPhone(txtMobile.Text))
                picQR.Tag = txtMobile.Text
            Case "btnPopFax"
                btnQREmail.Visibility = Visibility.Hidden
                btnQRWebsite.Visibility = Visibility.Hidden
                btnQRSkype.Visibility = Visibility.Visible
                btnQRMap.Visibility = Visibility.Hidden

                picQR.Source = Graphic.Bitmap2BitmapImage(Graphic.GetQRPhone(txtFax.Text))
                picQR.Tag = txtFax.Text
            Case "btnPopEmail"
                btnQREmail.Visibility = Visibility.Visible
                btnQRWebsite.Visibility = Visibility.Hidden
                btnQRSkype.Visibility = Visibility.Hidden
                btnQRMap.Visibility = Visibility.Hidden

                picQR.Source = Graphic.Bitmap2BitmapImage(Graphic.GetQREmail(txtEmail.Text))
                picQR.Tag = txtEmail.Text
            Case "btnPopUrl"
                btnQREmail.Visibility = Visibility.Hidden
                btnQRWebsite.Visibility = Visibility.Visible
                btnQRSkype.Visibility = Visibility.Hidden
                btnQRMap.Visibility = Visibility.Hidden

                picQR.Source = Graphic.Bitmap2BitmapImage(Graphic.GetQRWebsite(txtUrl.Text))
                picQR.Tag = txtUrl.Text

        End Select

        ' An empty field leaves Tag empty, so no popup appears. The popup is anchored to whichever
        ' button was clicked.
        If picQR.Tag <> "" Then
            popQR.PlacementTarget = sender
            popQR.IsOpen = True
        End If

    End Sub

    ''' <summary>
    ''' Passes the number held in picQR.Tag to SystemTools.CallPhone.
    ''' </summary>
    Private Sub btnQRSkype_Click(sender As Object, e As RoutedEventArgs) Handles btnQRSkype.Click

        SystemTools.CallPhone(picQR.Tag)

    End Sub

    Private Sub btnQRWebsite_Click(sender As Object, e As RoutedEventArgs) Handles btnQRWebsite.Click

        Web.OpenWebsite(picQR.Tag)

    End Sub

    Private Sub btnQREmail_Click(sender As Object, e As RoutedEventArgs) Handles btnQREmail.Click

        Web.OpenEmail(picQR.Tag)

    End Sub

    ''' <summary>
    ''' Turns the address text in picQR.Tag into a map URL through Geo and opens it in the browser.
    ''' </summary>
    Private Sub btnQRMap_Click(sender As Object, e As RoutedEventArgs) Handles btnQRMap.Click

        Web.OpenWebsite(Geo.GetGoogleMapsURL(picQR.Tag.ToString))

    End Sub

    Private Sub btnQRCopy_Click(sender As Object, e As RoutedEventArgs) Handles btnQRCopy.Click

        ' Copies the QR picture itself, not the text in Tag.
        If picQR.Source IsNot Nothing Then Clipboard.SetImage(picQR.Source)


    End Sub

    Private Sub btnQRSave_Click(sender As Object, e As RoutedEventArgs) Handles btnQRSave.Click

        If picQR.Source IsNot Nothing Then
            ' Saves the QR picture through Graphic.SaveImage, with "QR-Code" passed as the name.
            Graphic.SaveImage(picQR.Source, "QR-Code", 3)
        End If

    End Sub

    Private Sub btnQRPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnQRPrint.Click

        If picQR.Source IsNot Nothing Then
            ' Converts the picture to a bitmap for printing and passes the Tag text along with it.
            Printing.Print.Image(Graphic.BitmapSourceToBitmap(picQR.Source), picQR.Tag.ToString)
        End If

    End Sub

#End Region

#Region "Brevetdaten"

    ''' <summary>
    ''' SaveBrevet already reloads the brevet, which hides the button; it is hidden here as well.
    ''' </summary>
    Private Sub btnBrevetSave_Click(sender As Object, e As RoutedEventArgs) Handles btnBrevetSave.Click

        SaveBrevet()
        btnBrevetSave.Visibility = Visibility.Hidden

    End Sub

    ''' <summary>
    ''' Pending edits are offered for saving first, because the reload after the insert reselects
    ''' and reloads the list.
    ''' </summary>
    Private Sub btnBrevetAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnBrevetAdd.Click

        Dim TaskDialog As frmTaskDialog
        Dim SQL As String

        TaskDialog = New frmTaskDialog

        If BrevetHasChanged Then
            If MessageBox.Show(lngDLL.LoadText(18109), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
                SaveBrevet()
            End If
        End If

        With TaskDialog
            .lblHeader.Text = lngDLL.LoadText(13033)
            .lblMessage.Text = lngDLL.LoadText(13037)
            .Title = lngDLL.LoadText(13027)
            .Owner = Me
            ' Cancelling or leaving the name empty adds nothing. Otherwise a row is inserted with
            ' the next ID, the escaped name, a new GUID and the UTC time formatted as yyyy-MM-dd
            ' HH:mm:ss.
            If .ShowDialog Then
                If .txtInput.Text.Length > 0 Then
                    SQL = String.Format("INSERT INTO Brevets (ID, Brevet, UUID, Updated) VALUES ({0}, '{1}', '{2}', '{3}')", LogDB.GetNextID("Brevets"), ToSQLString(.txtInput.Text), Guid.NewGuid, Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss"))
                    LogDB.SQLQuery(SQL)
                    LoadBrevets()
                    ' After the reload, the first item whose BrevetName equals the typed text is
                    ' selected, and its selection handler loads it into the panel.
                    For Each Brevet As Brevet In lstBrevets.Items
                        If Brevet.BrevetName = .txtInput.Text Then
                            lstBrevets.SelectedItem = Brevet
                            Exit Sub
                        End If
                    Next
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' Deletes the selected brevet after confirmation, using the item text as the dialog title.
    ''' </summary>
    Private Sub btnBrevetDelete_Click(sender As Object, e As RoutedEventArgs) Handles btnBrevetDelete.Click

        Dim SQL As String

        If lstBrevets.SelectedIndex > -1 Then
            If MessageBox.Show(lngDLL.LoadText(13036), lstBrevets.SelectedItem.ToString, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.Yes) = MessageBoxResult.Yes Then

                ' Before deleting, the row's UUID is copied into DeletedRecords with the next ID
                ' and the UTC time. This is skipped if the row is already gone.
                LogDB.LoadData("SELECT UUID FROM Brevets WHERE ID=" & CType(lstBrevets.SelectedItem, Brevet).ID.ToString, "Brevets")
                If LogDB.DBTable.Rows.Count = 1 Then
                    LogDB.SQLQuery(String.Format("INSERT INTO DeletedRecords (ID, UUID, Updated) VALUES({0}, '{1}', '{2}')", LogDB.GetNextID("DeletedRecords"), LogDB.DBTable.Rows(0)("UUID"), Date.UtcNow.ToString("yyyy-MM-dd HH:mm:ss")))
                End If

                SQL = String.Format("DELETE FROM Brevets WHERE ID={0}", CType(lstBrevets.SelectedItem, Brevet).ID.ToString)

                LogDB.SQLQuery(SQL)
                ' LoadBrevets clamps BrevetIndex, so the item that moved into the deleted
                ' position, or the new last item, becomes selected.
                LoadBrevets()

            End If
        End If

    End Sub

#End Region

#Region "Image Handling"

    ''' <summary>
    ''' Both saves clear their flags when they write, so the Closing handler that follows finds
    ''' nothing pending and closes without asking.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

        If BrevetHasChanged Then SaveBrevet()
        If DataHasChanged Then SaveData()

        Me.Close()

    End Sub

    ''' <summary>
    ''' Closing still runs the Closing handler, which offers to save any flagged edits.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' Capturing on press lets the release handler act only on a click that started on this frame.
    ''' </summary>
    Private Sub brdPhoto_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles brdPhoto.MouseLeftButtonDown

        brdPhoto.CaptureMouse()

    End Sub

    ''' <summary>
    ''' Points popImage.Tag at the photo so the shared popup buttons act on it. An empty photo opens
    ''' the file dialog directly; a filled one opens the popup with the URL button available.
    ''' </summary>
    Private Sub brdPhoto_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles brdPhoto.MouseLeftButtonUp

        If brdPhoto.IsMouseCaptured Then

            brdPhoto.ReleaseMouseCapture()
            popImage.Tag = imgPhoto
            popImage.PlacementTarget = brdPhoto
            popImage.Placement = Primitives.PlacementMode.Bottom
            ' The popup content is laid out for the new target before it is shown.
            CType(popImage.Child, PopupContentControl).SetupLayout()

            If imgPhoto.Source Is Nothing Then
                btnImageAdd_Click(Nothing, Nothing)
                TogglePhoto()
            Else
                btnImageAddURL.Visibility = Visibility.Visible
                popImage.IsOpen = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sets the target first, because btnImageAddURL_Click reads it from popImage.Tag.
    ''' </summary>
    Private Sub btnPhotoURL_Click(sender As Object, e As RoutedEventArgs) Handles btnPhotoURL.Click

        popImage.Tag = imgPhoto
        btnImageAddURL_Click(Nothing, Nothing)
        TogglePhoto()

    End Sub

    Private Sub brdStamp_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles brdStamp.MouseLeftButtonDown

        brdStamp.CaptureMouse()

    End Sub

    ''' <summary>
    ''' Same click pattern as the photo, but the popup hides the URL button, so the stamp can only
    ''' be replaced from a file or by a drop.
    ''' </summary>
    Private Sub brdStamp_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles brdStamp.MouseLeftButtonUp

        If brdStamp.IsMouseCaptured Then

            brdStamp.ReleaseMouseCapture()
            popImage.Tag = imgStamp
            popImage.PlacementTarget = brdStamp
            popImage.Placement = Primitives.PlacementMode.Bottom
            CType(popImage.Child, PopupContentControl).SetupLayout()

            If imgStamp.Source Is Nothing Then
                btnImageAdd_Click(Nothing, Nothing)
                TogglePhoto()
            Else
                btnImageAddURL.Visibility = Visibility.Hidden
                popImage.IsOpen = True
            End If

        End If

    End Sub

    Private Sub brdFront_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles brdFront.MouseLeftButtonDown

        brdFront.CaptureMouse()

    End Sub

    ''' <summary>
    ''' The front scan opens the popup above the frame instead of below it.
    ''' </summary>
    Private Sub brdFront_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles brdFront.MouseLeftButtonUp

        If brdFront.IsMouseCaptured Then

            brdFront.ReleaseMouseCapture()
            popImage.Tag = imgFront
            popImage.PlacementTarget = brdFront
            popImage.Placement = Primitives.PlacementMode.Top
            CType(popImage.Child, PopupContentControl).SetupLayout()

            If imgFront.Source Is Nothing Then
                btnImageAdd_Click(Nothing, Nothing)
                ToggleBrevet()
            Else
                btnImageAddURL.Visibility = Visibility.Visible
                popImage.IsOpen = True
            End If

        End If

    End Sub

    Private Sub btnFrontURL_Click(sender As Object, e As RoutedEventArgs) Handles btnFrontURL.Click

        popImage.Tag = imgFront
        btnImageAddURL_Click(Nothing, Nothing)
        ToggleBrevet()

    End Sub

    Private Sub brdBack_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles brdBack.MouseLeftButtonDown

        brdBack.CaptureMouse()

    End Sub

    ''' <summary>
    ''' The back scan uses the same steps as the front, with its own Image as the target.
    ''' </summary>
    Private Sub brdBack_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles brdBack.MouseLeftButtonUp

        If brdBack.IsMouseCaptured Then

            brdBack.ReleaseMouseCapture()
            popImage.Tag = imgBack
            popImage.PlacementTarget = brdBack
            popImage.Placement = Primitives.PlacementMode.Top
            CType(popImage.Child, PopupContentControl).SetupLayout()

            If imgBack.Source Is Nothing Then
                btnImageAdd_Click(Nothing, Nothing)
                ToggleBrevet()
            Else
                btnImageAddURL.Visibility = Visibility.Visible
                popImage.IsOpen = True
            End If

        End If

    End Sub

    Private Sub btnBackURL_Click(sender As Object, e As RoutedEventArgs) Handles btnBackURL.Click

        popImage.Tag = imgBack
        btnImageAddURL_Click(Nothing, Nothing)
        ToggleBrevet()

    End Sub

    ''' <summary>
    ''' Works on whatever Image popImage.Tag names, so every caller must set the target first. The
    ''' file dialog uses the media filter from Graphic.GetMediaExtensions.
    ''' </summary>
    Private Sub btnImageAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnImageAdd.Click

        Dim OpenDialog As OpenFileDialog
        Dim Image As Image
        Dim Photo As Photo

        popImage.IsOpen = False
        OpenDialog = New OpenFileDialog
        Image = popImage.Tag
        OpenDialog.Filter = Graphic.GetMediaExtensions(True)
        OpenDialog.FileName = ""

        If OpenDialog.ShowDialog Then
            Try
                Photo = New Photo
                Photo.Path = OpenDialog.FileName

                ' If loading throws, the catch below leaves the picture, Tag and flags unchanged.
                Image.Source = Photo.GetImageSource(1000)
                Image.Tag = OpenDialog.FileName

                ' The target is sorted by control name. The photo, stamp and medical check count
                ' as personal data and every other Image as brevet data, so renaming these
                ' controls would move them to the brevet flags.
                If Image.Name = "imgPhoto" OrElse Image.Name = "imgStamp" OrElse Image.Name = "picMediCheck" Then
                    IsRelativePath = UseRelativePath
                    DataChanged(Nothing, Nothing)
                Else
                    IsRelativeBrevetPath = UseRelativePath
                    BrevetDataChanged(Nothing, Nothing)
                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Asks for a web address and accepts it only if Logbook.Photo.IsOnlinePhoto approves it; any
    ''' other input changes nothing.
    ''' </summary>
    Private Sub btnImageAddURL_Click(sender As Object, e As RoutedEventArgs) Handles btnImageAddURL.Click

        Dim TaskDialog As frmTaskDialog
        Dim Image As Image
        Dim Photo As Photo

        popImage.IsOpen = False
        TaskDialog = New frmTaskDialog
        Image = popImage.Tag
        With TaskDialog
            .Title = lngDLL.LoadText(18032)
            .picIcon.Source = SystemTools.GetImageFromResource("Logbook/Images/Ribbon/OpenURL32x32.png")
            .Owner = Me
            .lblHeader.Text = lngDLL.LoadText(21021)
            .lblMessage.Text = lngDLL.LoadText(21022)
            If .ShowDialog Then
                If Logbook.Photo.IsOnlinePhoto(.txtInput.Text) Then
                    Photo = New Photo
                    Photo.Path = .txtInput.Text
                    Image.Source = Photo.GetImageSource(1000)
                    ' Tag takes the URL itself. It is then stored as the path on save, converted
                    ' through the relative flag chosen just below.
                    Image.Tag = .txtInput.Text

                    If Image.Name = "imgPhoto" OrElse Image.Name = "imgStamp" OrElse Image.Name = "picMediCheck" Then
                        IsRelativePath = UseRelativePath
                        DataChanged(Nothing, Nothing)
                    Else
                        IsRelativeBrevetPath = UseRelativePath
                        BrevetDataChanged(Nothing, Nothing)
                    End If
                End If
            End If
        End With


    End Sub

    ''' <summary>
    ''' Clears the targeted picture and its path and marks the matching side as edited. On save, an
    ''' empty Source makes the blob column DBNull.
    ''' </summary>
    Private Sub btnImageRemove_Click(sender As Object, e As RoutedEventArgs) Handles btnImageRemove.Click

        Dim Image As Image

        popImage.IsOpen = False
        Image = popImage.Tag
        Image.Source = Nothing
        Image.Tag = ""


        If Image.Name = "imgPhoto" OrElse Image.Name = "imgStamp" OrElse Image.Name = "picMediCheck" Then
            DataChanged(Nothing, Nothing)
            TogglePhoto()
        Else
            BrevetDataChanged(Nothing, Nothing)
            ToggleBrevet()
        End If

    End Sub

    ''' <summary>
    ''' Opens the targeted picture. An image file, or a picture with no path that came from a blob,
    ''' goes to the image viewer; a video link opens in the browser; any other path is opened as a
    ''' file.
    ''' </summary>
    Private Sub btnImageView_Click(sender As Object, e As RoutedEventArgs) Handles btnImageView.Click

        Dim Image As Image
        Dim Photo As Photo
        Dim ImageViewer As frmImageViewer

        popImage.IsOpen = False
        Image = popImage.Tag
        Photo = New Photo(Image.Tag.ToString, Image.Source)

        If Image.Source IsNot Nothing AndAlso Photo IsNot Nothing Then
            If Photo.IsPhoto(True) OrElse Photo.AbsolutePath = "" Then
                ' An already open image viewer is reused instead of opening a second one.
                ImageViewer = SystemTools.FormIsOpen(GetType(frmImageViewer))
                If ImageViewer Is Nothing Then ImageViewer = New frmImageViewer
                ImageViewer.Owner = Me
                ImageViewer.SetCurrentImage(Photo)
                ImageViewer.Show()
            ElseIf Photo.IsYouTubeVideo Then
                Web.OpenWebsite(Photo.AbsolutePath)
            Else
                Tools.File.OpenFile(Photo.AbsolutePath)
            End If
        End If

    End Sub

#End Region

#Region "Syncro User"


    ''' <summary>
    ''' Stores the date sort and reloads. BrevetIndex is kept, so the same position, not necessarily
    ''' the same brevet, is reselected.
    ''' </summary>
    Private Sub mnuSortDate_Click(sender As Object, e As RoutedEventArgs) Handles mnuSortDate.Click

        mnuSortDate.IsChecked = True
        mnuSortName.IsChecked = False

        Settings.SaveString("User", "BrevetSort", "CertDate DESC")
        LoadBrevets()

    End Sub

    ''' <summary>
    ''' Stores "Brevet", the only value LoadBrevets turns into a name sort.
    ''' </summary>
    Private Sub mnuSortName_Click(sender As Object, e As RoutedEventArgs) Handles mnuSortName.Click

        mnuSortDate.IsChecked = False
        mnuSortName.IsChecked = True

        Settings.SaveString("User", "BrevetSort", "Brevet")

        LoadBrevets()

    End Sub

    ''' <summary>
    ''' Flips the check mark itself, stores it as "1" or "0", and reloads so thumbnails are read or
    ''' skipped.
    ''' </summary>
    Private Sub mnuThumbnails_Click(sender As Object, e As RoutedEventArgs) Handles mnuThumbnails.Click

        mnuThumbnails.IsChecked = Not mnuThumbnails.IsChecked
        Settings.SaveString("User", "Thumbnails", Format.ToBooleanString(mnuThumbnails.IsChecked, "1", "0"))
        LoadBrevets()

    End Sub

#End Region

#Region "Medicheck"

    Private Sub grdMediCheck_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles grdMediCheck.MouseLeftButtonDown

        grdMediCheck.CaptureMouse()

    End Sub

    ''' <summary>
    ''' Unlike the other frames this opens no popup. An empty medical check goes straight to the
    ''' file dialog, and a filled one straight to the viewer.
    ''' </summary>
    Private Sub grdMediCheck_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles grdMediCheck.MouseLeftButtonUp

        If grdMediCheck.IsMouseCaptured Then
            grdMediCheck.ReleaseMouseCapture()
            popImage.Tag = picMediCheck

            If picMediCheck.Source Is Nothing Then
                btnImageAdd_Click(Nothing, Nothing)
                ToggleMediCheck()
            Else
                btnImageView_Click(Nothing, Nothing)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Removes the medical check picture and its path. The next SaveData then stores DBNull for its
    ''' blob.
    ''' </summary>
    Private Sub btnMediCheck_Click(sender As Object, e As RoutedEventArgs) Handles btnMediCheck.Click

        picMediCheck.Source = Nothing
        picMediCheck.Tag = ""

        ToggleMediCheck()

        DataHasChanged = True

    End Sub

    ''' <summary>
    ''' Sets the target before calling the URL dialog, which reads it from popImage.Tag.
    ''' </summary>
    Private Sub btnMediURL_Click(sender As Object, e As RoutedEventArgs) Handles btnMediURL.Click

        popImage.Tag = picMediCheck
        btnImageAddURL_Click(Nothing, Nothing)
        ToggleMediCheck()

    End Sub

#End Region

#Region "Drag & Drop"

    ''' <summary>
    ''' One handler serves all five drop targets. Files and HTML fragments show the copy cursor.
    ''' </summary>
    Private Sub brdPhoto_PreviewDragOver(sender As Object, e As DragEventArgs) Handles brdPhoto.PreviewDragOver, brdStamp.PreviewDragOver, brdFront.PreviewDragOver, brdBack.PreviewDragOver, grdMediCheck.PreviewDragOver

        'HTML oder Dateien sind ok
        If e.Data.GetDataPresent(DataFormats.FileDrop) OrElse e.Data.GetDataPresent("text/html") Then
            'Falls Bild akzeptieren...
            e.Effects = DragDropEffects.Copy
        Else
            ' Everything else is refused and marked handled, so no drop follows.
            e.Effects = DragDropEffects.None
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' HTML data is checked first, and Web.GetImageSource extracts an image address from it. A file
    ''' drop uses only the first file. If no address results, nothing changes.
    ''' </summary>
    Private Sub brdPhoto_Drop(sender As Object, e As DragEventArgs) Handles brdPhoto.Drop, brdStamp.Drop, brdFront.Drop, brdBack.Drop, grdMediCheck.Drop

        Dim URL As String = ""
        Dim Photo As Photo

        If e.Data.GetDataPresent("text/html") Then
            URL = Web.GetImageSource(e.Data.GetData("text/html"))
        ElseIf e.Data.GetDataPresent(DataFormats.FileDrop) Then
            URL = CType(e.Data.GetData(DataFormats.FileDrop), String()).FirstOrDefault
        End If

        If URL <> "" Then
            Photo = New Photo
            Photo.Path = URL

            ' Select Case True runs the first case whose frame is the sender. Each case loads the
            ' picture, stores the address in Tag, takes the relative flag for its side from
            ' UseRelativePath, marks that side edited and refreshes the placeholders.
            Select Case True
                Case sender Is brdPhoto
                    imgPhoto.Source = Photo.GetImageSource(1000)
                    imgPhoto.Tag = URL
                    IsRelativePath = UseRelativePath
                    DataHasChanged = True
                    TogglePhoto()
                Case sender Is brdStamp
                    imgStamp.Source = Photo.GetImageSource(1000)
                    imgStamp.Tag = URL
                    IsRelativePath = UseRelativePath
                    DataHasChanged = True
                    TogglePhoto()
                Case sender Is brdFront
                    imgFront.Source = Photo.GetImageSource(1000)
                    imgFront.Tag = URL
                    IsRelativeBrevetPath = UseRelativePath
                    BrevetDataChanged(Nothing, Nothing)
                    ToggleBrevet()
                Case sender Is brdBack
                    imgBack.Source = Photo.GetImageSource(1000)
                    imgBack.Tag = URL
                    IsRelativeBrevetPath = UseRelativePath
                    BrevetDataChanged(Nothing, Nothing)
                    ToggleBrevet()
                ' A drop on the medical check grid is handled like the personal pictures, so it is
                ' saved by SaveData.
                Case sender Is grdMediCheck
                    picMediCheck.Source = Photo.GetImageSource(1000)
                    picMediCheck.Tag = URL
                    IsRelativePath = UseRelativePath
                    DataHasChanged = True
                    ToggleMediCheck()
            End Select

        End If

    End Sub

#End Region

End Class
End Namespace
