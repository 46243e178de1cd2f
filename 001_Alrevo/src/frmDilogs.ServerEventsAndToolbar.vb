' Binds the Dilogs server client (clsDilogs) to this form: toolbar, search, link and radio
' handlers start requests, and the client's events deliver the results back into the grid, status
' bar and panels. A typical round trip sets strContent and the status text, calls SetupDilogs,
' then a clsDilogs get method; the matching DownloadComplete case later rebinds Grid1 to the
' client's list and applies one of the FormatGrid methods. The RefreshProfileTask flag chains
' requests: when it is set, the dives download triggers a profile download, and the profile case
' clears it again. ConnError and FileDataDownloaded report failures and images, and strContent
' names the current mode in every status line.
Imports Alrevo.Sync.Dilogs
Imports System.ComponentModel

Namespace Alrevo
Partial Public Class frmDilogs
    Inherits System.Windows.Forms.Form


#Region "Grid Format"

    Private Sub FormatGridDives()
        ' With no columns, for example right after DataSource was set to Nothing, there is nothing
        ' to hide or size.
        If Grid1.Columns.Count = 0 Then Exit Sub
        Grid1.Columns("ID").Visible = False
        Grid1.Columns("LocID").Visible = False
        Grid1.Columns("Unit").Visible = False
        Grid1.Columns("Comments").Visible = False
        Grid1.Columns("ProfileInt").Visible = False
        Grid1.Columns("Profile1").Visible = False
        Grid1.Columns("Profile2").Visible = False
        Grid1.Columns("Number").Width = 50
        Grid1.Columns("Location").Width = 150
        Grid1.Columns("Site").Width = 150
        Grid1.Columns("MaxDepth").Width = 50
        Grid1.Columns("Divetime").Width = 50
        Grid1.Columns("Water").Width = 50
        Grid1.Columns("Entry").Width = 50
        Grid1.Columns("Altitude").Width = 50
        Grid1.Columns("Visibility").Width = 50
        Grid1.Columns("Weather").Width = 50
        Grid1.Columns("Current").Width = 50
        Grid1.Columns("Surface").Width = 50
        Grid1.Columns("Airtemp").Width = 50
        Grid1.Columns("Watertemp").Width = 50
        Grid1.Columns("Tanksize").Width = 50
        Grid1.Columns("PresS").Width = 50
        Grid1.Columns("PresE").Width = 50
        Grid1.Columns("Weight").Width = 50
        Grid1.Columns("ProfileAvailable").Width = 40

        ' Header texts come from the language library by numeric text ID. Columns not listed here
        ' keep the header the grid generated from the property name.
        Grid1.Columns("Number").HeaderText = Common.lngDLL.LoadText(13273)
        Grid1.Columns("Location").HeaderText = Common.lngDLL.LoadText(21137, True)
        Grid1.Columns("Site").HeaderText = Common.lngDLL.LoadText(9006)
        Grid1.Columns("DiveDateTime").HeaderText = Common.lngDLL.LoadText(18008, True)
        Grid1.Columns("MaxDepth").HeaderText = Common.lngDLL.LoadText(18011, True)
        Grid1.Columns("ProfileAvailable").HeaderText = Common.lngDLL.LoadText(18004)

    End Sub

    ''' <summary>
    ''' Formats the site list bound from clsDilogs.Sites. It is used for both the near-by search and
    ''' the user's own sites.
    ''' </summary>
    Private Sub FormatGridSites()
        If Grid1.Columns.Count = 0 Then Exit Sub
        Grid1.Columns("ID").Visible = False
        Grid1.Columns("OwnerID").Visible = False
        Grid1.Columns("DistanceUnit").Visible = False
        Grid1.Columns("Site").Width = 150
        Grid1.Columns("Location").Width = 150
        Grid1.Columns("Distance").Width = 50
        Grid1.Columns("LocLat").Width = 60
        Grid1.Columns("LocLon").Width = 60
        Grid1.Columns("GeoCountrycode").Width = 30
        Grid1.Columns("Site").HeaderText = Common.lngDLL.LoadText(18014)
        Grid1.Columns("Owner").HeaderText = Common.lngDLL.LoadText(21130)
        Grid1.Columns("LocLat").HeaderText = Common.lngDLL.LoadText(4521, True)
        Grid1.Columns("LocLon").HeaderText = Common.lngDLL.LoadText(4520, True)
        ' The narrow 30-pixel country code column gets an empty header rather than its property
        ' name.
        Grid1.Columns("GeoCountrycode").HeaderText = ""
    End Sub

    ''' <summary>
    ''' Formats the event list from clsDilogs.Events. Several headers here are fixed English strings
    ''' instead of language texts.
    ''' </summary>
    Private Sub FormatGridEvents()
        If Grid1.Columns.Count = 0 Then Exit Sub
        Grid1.Columns("ID").Visible = False
        Grid1.Columns("OwnerID").Visible = False
        Grid1.Columns("Description").Visible = False
        Grid1.Columns("Tags").Visible = False
        Grid1.Columns("Ranking").Visible = False
        Grid1.Columns("Eventtitle").Width = 200
        Grid1.Columns("DateStart").Width = 75
        Grid1.Columns("DateEnd").Width = 75
        Grid1.Columns("DateDays").Width = 40
        Grid1.Columns("DateUpcoming").Width = 40
        Grid1.Columns("LocLat").Width = 60
        Grid1.Columns("LocLon").Width = 60
        Grid1.Columns("URL").Width = 150
        Grid1.Columns("RankingImg").Width = 70

        Grid1.Columns("Eventtitle").HeaderText = "Title"
        Grid1.Columns("Eventtype").HeaderText = "Type"
        Grid1.Columns("Owner").HeaderText = Common.lngDLL.LoadText(21130)
        Grid1.Columns("DateStart").HeaderText = "Start"
        Grid1.Columns("DateEnd").HeaderText = "End"
        Grid1.Columns("DateDays").HeaderText = "Days"
        Grid1.Columns("DateUpcoming").HeaderText = "Upc"
        Grid1.Columns("LocLat").HeaderText = Common.lngDLL.LoadText(4521, True)
        Grid1.Columns("LocLon").HeaderText = Common.lngDLL.LoadText(4520, True)
        Grid1.Columns("RankingImg").HeaderText = "Ranking"
        ' Shows URL cells in blue. No click handling for them is set in this method.
        Grid1.Columns("URL").DefaultCellStyle.ForeColor = Color.Blue

    End Sub

    ''' <summary>
    ''' Formats the user and buddy list. It only runs when at least one user was returned, because
    ''' DownloadComplete leaves the grid unbound otherwise.
    ''' </summary>
    Private Sub FormatGridUsers()
        If Grid1.Columns.Count = 0 Then Exit Sub
        Grid1.Columns("ID").Visible = False
        Grid1.Columns("GeoAvailable").Visible = False
        Grid1.Columns("LocLat").Width = 60
        Grid1.Columns("LocLon").Width = 60
        Grid1.Columns("GeoCountrycode").Width = 30
        Grid1.Columns("Language").Width = 30
        Grid1.Columns("LocLat").HeaderText = Common.lngDLL.LoadText(4521, True)
        Grid1.Columns("LocLon").HeaderText = Common.lngDLL.LoadText(4520, True)
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' Displays new file upload succussfull info
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub clsDilogs_UploadComplete() Handles clsDilogs.UploadComplete
        ' Closes the upload progress dialog with an OK result, then reloads the server dives.
        ' RefreshProfileTask is set before getDives, so the getDives case in DownloadComplete also
        ' requests the profile and the online dive count is updated.
        frmProgress.DialogResult = Windows.Forms.DialogResult.OK
        frmProgress.Close()
        ProgressBar1.Visible = True
        lblStatus.Text = Common.lngDLL.LoadText(12039)
        SetupDilogs()
        RefreshProfileTask = True
        clsDilogs.getDives(False)
    End Sub

    ''' <summary>
    ''' Updates the modal progress dialog during bulk uploads and deletes. Only the part of
    ''' strCommand before the first "/" selects the case, so "postDive/7" is treated as "postDive".
    ''' Any other command is ignored.
    ''' </summary>
    Private Sub clsDilogs_BulkProgress(ByVal ProgValue As Integer, ByVal strCommand As String) Handles clsDilogs.BulkProgress
        Dim strOption As String
        If strCommand.Contains("/") Then
            strOption = strCommand.Substring(0, strCommand.IndexOf("/"))
        Else
            strOption = strCommand
        End If
        Select Case strOption
            Case "postDive"
                ' ProgValue must lie within the bar's Minimum to Maximum range, otherwise the
                ' Value setter throws; there is no Try here.
                frmProgress.ProgressBar1.Value = ProgValue
                ' The counter is the sum of updated and added dives, and the total is the
                ' selection in Grid2. For example, 3 updated plus 2 added with 10 rows selected
                ' gives "Uploading dive 5 / 10".
                frmProgress.lblStatus.Text = "Uploading dive " + (clsDilogs.PostUpdate + clsDilogs.PostAdd).ToString + " / " + Grid2.SelectedRows.Count.ToString
                frmProgress.Text = "Uploading (" + (clsDilogs.PostUpdate + clsDilogs.PostAdd).ToString + " / " + Grid2.SelectedRows.Count.ToString + ")"
            Case "deleteDive"
                frmProgress.ProgressBar1.Value = ProgValue
                ' Delete progress uses the client's own counters instead of a grid selection.
                frmProgress.lblStatus.Text = "Deleting dive " + clsDilogs.BulkProcessed.ToString + " / " + clsDilogs.BulkCount.ToString
                frmProgress.Text = "Deleting (" + clsDilogs.BulkProcessed.ToString + " / " + clsDilogs.BulkCount.ToString + ")"
        End Select
    End Sub

    ''' <summary>
    ''' Json string to display on grids has been downloaded
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub clsDilogs_DownloadComplete(ByVal strCommand As String) Handles clsDilogs.DownloadComplete
        ' The wait cursor set when a request started is reset here on every completion, before any
        ' other check.
        Me.Cursor = Cursors.Default

        ' The event can arrive after the form was closed, so no control is touched in that case.
        If Me.IsDisposed Then Exit Sub

        Try
            ProgressBar1.Visible = False
            ' strCommand names the request that finished. Each case reads the matching result
            ' property of clsDilogs.
            Select Case strCommand
                Case ""
                    lblStatus.Text = ""
                Case "getUserProfile"
                    ' Clearing the flag stops later dive downloads from requesting the profile
                    ' again until something sets it back to True.
                    RefreshProfileTask = False
                    LockToolbar(True)
                    PanProfile.Visible = True
                    PanRegister.Visible = False
                    lblStatus.Text = ""
                    ' Builds the multi-line profile text. The phone line appears only when a
                    ' mobile number is present, and the dive count ends the text.
                    strProfile = clsDilogs.ProfileName & vbNewLine
                    strProfile += clsDilogs.ProfileEmail & vbNewLine

                    If clsDilogs.ProfileMobilePhone.Length > 0 Then
                        strProfile += clsDilogs.ProfileMobilePhone & vbNewLine
                    End If

                    strProfile += vbNewLine & "Registered: " & clsDilogs.ProfileRegisterDate.ToShortDateString & vbNewLine

                    If clsDilogs.ProfileImperial Then
                        strProfile += "Units: Imperial" & vbNewLine & vbNewLine
                    Else
                        strProfile += "Units: Metric" & vbNewLine & vbNewLine
                    End If

                    strProfile += clsDilogs.ProfileDiveCount & " dives online"
                    ' The avatar size is 90 pixels scaled by the screen DPI factor. A factor of
                    ' 1.5 gives CInt(135) = 135 pixels. The image is handled by the
                    ' getProfileAvatar case of FileDataDownloaded.
                    Using g As Graphics = Me.CreateGraphics
                        clsDilogs.getProfileAvatar(CInt(90 * Tools.Graphic.GetDPIFactor(g).Width), True)
                    End Using
                Case "getDives"
                    Grid1.DataSource = Nothing
                    Grid1.DataSource = clsDilogs.Dives
                    FormatGridDives()
                    If Grid1.Rows.Count = 0 Then
                        lblStatus.Text = "No dives found"
                    Else

                        ' Produces text such as "1 of 42 dives selected", using strContent as set
                        ' by the toolbar handler.
                        lblStatus.Text = Grid1.SelectedRows.Count & " of " & Grid1.Rows.Count & " " & strContent & " selected"

                        ' Setting CurrentCell throws if that cell is hidden or missing. The error
                        ' is ignored and the grid keeps its default current cell.
                        Try
                            Grid1.CurrentCell = Grid1.Rows(0).Cells(2)
                        Catch ex As Exception
                        End Try

                    End If
                    ' Continues the upload or delete refresh chain by loading the profile after
                    ' the dives.
                    If RefreshProfileTask Then clsDilogs.getUserProfile(False)
                Case "getUsers", "getBuddies"
                    Grid1.DataSource = Nothing
                    ' Unlike the other lists, users are only bound when the list is non-empty, so
                    ' an empty result leaves a grid with no columns.
                    If clsDilogs.Users.Count = 0 Then
                        lblStatus.Text = "No users found"
                    Else
                        Grid1.DataSource = clsDilogs.Users
                        FormatGridUsers()

                        lblStatus.Text = Grid1.SelectedRows.Count & " of " & Grid1.Rows.Count & " " & strContent & " selected"

                        Try
                            Grid1.CurrentCell = Grid1.Rows(0).Cells(1)
                        Catch ex As Exception
                        End Try
                    End If

                Case "getEvents", "getMyEvents"
                    Grid1.DataSource = Nothing
                    Grid1.DataSource = clsDilogs.Events
                    FormatGridEvents()
                    If Grid1.Rows.Count = 0 Then
                        lblStatus.Text = "No events found"
                    Else

                        lblStatus.Text = Grid1.SelectedRows.Count & " of " & Grid1.Rows.Count & " " & strContent & " selected"

                        Try
                            Grid1.CurrentCell = Grid1.Rows(0).Cells(1)
                        Catch ex As Exception
                        End Try
                    End If

                Case "getSitesNear", "getMySites"
                    Grid1.DataSource = Nothing
                    Grid1.DataSource = clsDilogs.Sites
                    FormatGridSites()
                    If Grid1.Rows.Count = 0 Then
                        lblStatus.Text = "No sites found"
                    Else
                        lblStatus.Text = Grid1.SelectedRows.Count & " of " & Grid1.Rows.Count & " " & strContent & " selected"
                        ' Only the near-by search carries the 20-result note; the user's own sites
                        ' are not marked as limited.
                        If strCommand <> "getMySites" Then lblStatus.Text += " (max. 20 results)"
                        Try
                            Grid1.CurrentCell = Grid1.Rows(0).Cells(1)
                        Catch ex As Exception
                        End Try
                    End If

                ' After a delete, this reloads the dive list and, through RefreshProfileTask, the
                ' profile as well.
                Case "deleteDive"
                    ProgressBar1.Visible = True
                    lblStatus.Text = "Downloading Dives..."
                    SetupDilogs()
                    RefreshProfileTask = True
                    clsDilogs.getDives(False)

                Case "postSite"
                    MessageBox.Show("Site successful added!", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

                Case "registerUser"
                    ' After registration, focus moves to the password box for the password sent by
                    ' email.
                    MessageBox.Show("The account has been created." & vbCrLf & "Please check your email and fill in the password you received.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    txtPassword.Focus()

                Case "deleteUser"
                    'shows empty login fields. If not, the webservice returns immediately a new access token
                    txtUsername.Text = ""
                    txtPassword.Text = ""
                    PanProfile.Visible = False
                    PanRegister.Visible = True
                    MessageBox.Show("You user accout has been deleted!", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

            End Select

        Catch ex As Exception
            ' Any exception while binding or formatting ends up here. The cache label below is
            ' still updated.
            MessageBox.Show("Error displaying data", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' The cache date is shown for every cached result except the profile. With the
        ' non-short-circuit And, both operands are evaluated.
        If clsDilogs.ContentFromCache And strCommand <> "getUserProfile" Then
            lblCache.Text = "Cache: " & clsDilogs.CacheContentDate.ToString
        Else
            lblCache.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Maps the client's ErrorID to a message. The codes used here are 401, 400, 1, 2 and 1000, and
    ''' any other ID shows the raw error text with the HTTP status code.
    ''' </summary>
    Private Sub clsDilogs_ConnError(ByVal strError As String) Handles clsDilogs.ConnError
        Me.Cursor = Cursors.Default
        lblStatus.Text = ""
        ProgressBar1.Visible = False
        Dim msg As String

        Select Case clsDilogs.ErrorID
            Case 401
                ' Only German gets a translated message; every other language sees the English
                ' text.
                If Common.lngDLL.SelectedLanguage = Language.eLanguages.German Then
                    msg = "Aufgrund von Änderungen an der Dilogs Website funktioniert der Dilogs Manager leider nicht mehr. Bitte verwenden Sie den neuen Dilogs Sync Dialog um Tauchgänge hoch- oder herunterzuladen." & vbNewLine & vbNewLine & "Den Dilogs Sync Dialog finden Sie unter dem 'Web' Button in der Haupttoolbar. Möchten Sie ihn jetzt anzeigen?"
                Else
                    msg = "Due to changes on the Dilogs website, the Dilogs Manager is no longer working. Please use the new Dilogs Sync dialog to upload or download your dives." & vbNewLine & vbNewLine & "The Dilogs Sync dialog is located in the 'Web' dropdown button in the main toolbar. Would you like to open it now?"
                End If

                PanProfile.Visible = False

                ' Answering Yes opens the sync dialog by clicking the main form's menu item.
                If MessageBox.Show(msg, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                    Common.MainForm.tmnuWebDilogs.PerformClick()
                End If
                ' Leaving here skips ClearCache and the error box, so the cache is kept for this
                ' case only.
                Exit Sub
            Case 400
                msg = "This dive site already exists on the server."
            Case 1
                msg = "This email address is already registered."
            Case 2
                msg = "This username is already registered."
            Case 1000
                ' 1000 marks a failed connection. The client's own error text is appended for
                ' diagnosis.
                msg = "Cannot connect to dilogs.com" & vbNewLine & vbNewLine
                msg += "Please check your firewall settings and allow this program to connect to the internet. To see if the server is temporary down you can try to open www.dilogs.com in your browser." & vbNewLine & vbNewLine
                msg += "Error message: " & clsDilogs.ErrorMessage
            Case Else
                msg = clsDilogs.ErrorMessage & vbNewLine
                msg += "Http Status Code: " & CType(clsDilogs.StatusCode, String)
        End Select

        ' Cached content is dropped after every other error, so the next request goes to the
        ' server.
        clsDilogs.ClearCache()

        MessageBox.Show(msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' File data (picture, file, ..) has been downloaded (FileBytes)
    ''' </summary>
    ''' <param name="FileBytes">Downloaded file content (byte array)</param>
    ''' <param name="FileCommand">Option (getAvatar, getProfileAvatar)</param>
    ''' <remarks></remarks>
    Private Sub clsDilogs_FileDataDownloaded(ByVal FileBytes() As Byte, ByVal FileCommand As String) Handles clsDilogs.FileDataDownloaded
        ' Turns downloaded bytes into the user or profile picture. Bytes that are not a valid
        ' image make the Bitmap constructor throw, and the picture is set to Nothing. Other
        ' commands are ignored.
        Select Case FileCommand
            Case "getAvatar"
                Try
                    ' The stream is left open, which a Bitmap built from a stream needs for as
                    ' long as the image is used.
                    Dim ByteStream As New System.IO.MemoryStream(FileBytes)
                    UserImage = New Bitmap(ByteStream)
                    ' Refresh forces the panel to repaint so that the new image can be drawn.
                    PanUserInfo.Refresh()
                Catch ex As Exception
                    UserImage = Nothing
                End Try

            Case "getProfileAvatar"
                Try
                    Dim ByteStream As New System.IO.MemoryStream(FileBytes)
                    ProfileImage = New Bitmap(ByteStream)
                    PanProfile.Refresh()
                Catch ex As Exception
                    ProfileImage = Nothing
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' File has been downloaded
    ''' </summary>
    ''' <param name="strFile">Downloaded file path</param>
    ''' <remarks></remarks>
    Private Sub clsDilogs_FileDownloaded(ByVal strFile As String) Handles clsDilogs.FileDownloaded
        ' Opens the downloaded KML file in the application data folder with the program the shell
        ' associates with it. Any other saved path is only reported. The comparison is an exact,
        ' case-sensitive string match.
        Select Case strFile
            Case Common.AppDataPath & "Dilogs.kml"
                System.Diagnostics.Process.Start(strFile)
            Case Else
                MessageBox.Show("File saved:" & vbNewLine & strFile, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Select

    End Sub

#End Region

#Region "Toolbar"

    ''' <summary>
    ''' Switches to dive mode and starts the dive download. Only this mode enables both import and
    ''' export, and only this mode shows the local tab, which is re-added if an earlier mode removed
    ''' it.
    ''' </summary>
    Private Sub tbbDives_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbbDives.Click
        ProgressBar1.Visible = True
        strContent = "dives"
        lblStatus.Text = Common.lngDLL.LoadText(12039)
        txtDesc.Text = ""
        txtDesc.BringToFront()
        SetupDilogs()
        clsDilogs.getDives(True)
        tbbDives.Checked = True
        tbbSites.Checked = False
        tbbUsers.Checked = False
        tbbEvents.Checked = False
        tbbImport.Enabled = True
        tbbExport.Enabled = True

        If Not TabControl1.TabPages.Contains(TabLocal) Then
            TabControl1.TabPages.Add(TabLocal)
        End If

    End Sub

    ''' <summary>
    ''' Site mode starts no download. It clears the grid and puts focus in the search box, because a
    ''' search or the "my sites" link loads the results.
    ''' </summary>
    Private Sub tbbSites_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbbSites.Click
        strContent = "sites"
        lblStatus.Text = ""
        tbbDives.Checked = False
        tbbSites.Checked = True
        tbbUsers.Checked = False
        tbbEvents.Checked = False
        tbbImport.Enabled = True
        ' Sites can be imported but not exported, and the profile menu items are renamed to open
        ' the site website.
        tbbExport.Enabled = False
        cmnuUserProfile.Text = "View Site Website"
        tmnuUserProfile.Text = "View Site Website"
        Grid1.DataSource = Nothing
        PanSites.BringToFront()
        cmbSiteSearch.Focus()

        If TabControl1.TabPages.Contains(TabLocal) Then
            TabControl1.TabPages.Remove(TabLocal)
        End If

    End Sub

    ''' <summary>
    ''' The radio buttons decide whether the buddy list or all users are downloaded. They also set
    ''' strContent, which DownloadComplete uses in its status text.
    ''' </summary>
    Private Sub tbbUsers_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbbUsers.Click
        ProgressBar1.Visible = True
        SetupDilogs()

        If optBuddies.Checked Then
            lblStatus.Text = "Downloading Buddies..."
            strContent = "buddies"
            clsDilogs.getBuddies(True)
        Else
            lblStatus.Text = "Downloading Users..."
            strContent = "users"
            clsDilogs.getUsers(True)
        End If

        tbbDives.Checked = False
        tbbSites.Checked = False
        tbbUsers.Checked = True
        tbbEvents.Checked = False
        tbbImport.Enabled = True
        tbbExport.Enabled = False
        cmnuUserProfile.Text = Common.lngDLL.LoadText(21108)
        tmnuUserProfile.Text = Common.lngDLL.LoadText(21108)
        PanUsers.BringToFront()

        If TabControl1.TabPages.Contains(TabLocal) Then
            TabControl1.TabPages.Remove(TabLocal)
        End If

    End Sub

    ''' <summary>
    ''' Events are view-only, so both import and export are disabled in this mode.
    ''' </summary>
    Private Sub tbbEvents_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbbEvents.Click
        ProgressBar1.Visible = True
        lblStatus.Text = "Downloading Events..."
        strContent = "events"
        txtDesc.Text = ""
        txtDesc.BringToFront()
        SetupDilogs()
        clsDilogs.getEvents(True)
        tbbDives.Checked = False
        tbbSites.Checked = False
        tbbUsers.Checked = False
        tbbEvents.Checked = True
        tbbImport.Enabled = False
        tbbExport.Enabled = False
        cmnuUserProfile.Text = "View Event Website"
        tmnuUserProfile.Text = "View Event Website"

        If TabControl1.TabPages.Contains(TabLocal) Then
            TabControl1.TabPages.Remove(TabLocal)
        End If

    End Sub

    ''' <summary>
    ''' Refreshes content on the grid
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub tbbRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbbRefresh.Click
        ' In dive mode on the local tab, the refresh reloads local dives without contacting the
        ' server. Everything else goes through clsDilogs.Refresh.
        If tbbDives.Checked And TabControl1.SelectedTab Is TabLocal Then
            LoadLocalDives()
        Else
            ProgressBar1.Visible = True
            lblStatus.Text = "Downloading..."
            SetupDilogs()
            clsDilogs.Refresh()
        End If
    End Sub

#End Region

#Region "Buttons"

    ''' <summary>
    ''' Updates the enabled state of the items before the dropdown shows, the same way as the
    ''' context menu.
    ''' </summary>
    Private Sub tbbOrganize_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbbOrganize.DropDownOpening
        ValidateCMenuItems()
    End Sub

    ''' <summary>
    ''' Switches to the server tab and imports the selected grid rows into the local table for the
    ''' current mode; nothing happens with no selection. For dives, the options dialog decides the
    ''' second argument: False when "add" is chosen, True otherwise. Events mode has no import
    ''' branch.
    ''' </summary>
    Private Sub tbbImport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbbImport.Click
        TabControl1.SelectedTab = TabServer
        If Grid1.SelectedRows.Count = 0 Then Exit Sub

        If tbbDives.Checked Then
            Dim frmImportOptions As New frmDilogsImport
            frmImportOptions.DiveCount = Grid1.SelectedRows.Count
            frmImportOptions.ShowDialog()
            If frmImportOptions.DialogResult = Windows.Forms.DialogResult.OK Then
                If frmImportOptions.optAdd.Checked Then
                    Me.Import("Logbook", False)
                Else
                    Me.Import("Logbook", True)
                End If
            End If
        ElseIf tbbSites.Checked Then
            Me.Import("Place", False)
        ElseIf tbbUsers.Checked Then
            Me.Import("Buddy", False)
        End If
    End Sub

    ''' <summary>
    ''' Switches to the local tab; only dive mode exports (to "Logbook").
    ''' </summary>
    Private Sub tbbExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbbExport.Click
        TabControl1.SelectedTab = TabLocal

        If tbbDives.Checked Then
            Me.Export("Logbook")
        End If

    End Sub

#End Region

#Region "Search"

    ''' <summary>
    ''' A country picked from the list is sent as its two-letter code; otherwise the typed text is
    ''' sent as it is. SetupDilogs runs before the request, as in the other handlers.
    ''' </summary>
    Private Sub btnSiteSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSiteSearch.Click
        SetupDilogs()
        If TypeOf cmbSiteSearch.SelectedItem Is Tools.DataCollections.CountryItem Then
            clsDilogs.getSitesNear(DirectCast(cmbSiteSearch.SelectedItem, Tools.DataCollections.CountryItem).CountryCode2, False)
        Else
            clsDilogs.getSitesNear(cmbSiteSearch.Text, False)
        End If
        ProgressBar1.Visible = True
        lblStatus.Text = "Downloading Sites..."
    End Sub

    ''' <summary>
    ''' Enter runs the same search as the button and selects the text, so the next search can be
    ''' typed straight over it.
    ''' </summary>
    Private Sub cmbSiteSearch_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles cmbSiteSearch.KeyUp
        If e.KeyCode = Keys.Enter Then
            btnSiteSearch_Click(Me, EventArgs.Empty)
            cmbSiteSearch.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Loads the user's own sites; the result is handled by the getMySites case.
    ''' </summary>
    Private Sub LinkMySites_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkMySites.LinkClicked
        SetupDilogs()
        ProgressBar1.Visible = True
        lblStatus.Text = "Downloading Sites..."
        clsDilogs.getMySites(True)
    End Sub

    ''' <summary>
    ''' Posts a new site only when the dialog returned OK and location, site, latitude and longitude
    ''' are all non-empty. Coordinates go to the server as numbers converted by WG84ToDouble, but
    ''' are stored locally as the text that was typed.
    ''' </summary>
    Private Sub LinkAddSite_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnkAddSite.LinkClicked
        Dim frmAddSite As New frmDilogsSite

        frmAddSite.ShowDialog()
        If frmAddSite.DialogResult = Windows.Forms.DialogResult.OK Then
            If frmAddSite.txtLocation.Text <> "" And frmAddSite.txtSite.Text <> "" And frmAddSite.txtLat.Text <> "" And frmAddSite.txtLon.Text <> "" Then
                ' The wait cursor is reset when the request completes or fails, in
                ' DownloadComplete or ConnError.
                Me.Cursor = Cursors.WaitCursor
                clsDilogs.postSite(Converter.Geo.WG84ToDouble(frmAddSite.txtLat.Text), Converter.Geo.WG84ToDouble(frmAddSite.txtLon.Text), frmAddSite.txtSite.Text, frmAddSite.txtLocation.Text)

                If frmAddSite.chkAddLocal.Checked Then
                    'add local place
                    Common.LogDB.LoadData("SELECT * FROM Place", "ImportTable")
                    Dim newRow As DataRow = Common.LogDB.DBTable.NewRow()

                    newRow("Place") = frmAddSite.txtSite.Text
                    newRow("Lat") = frmAddSite.txtLat.Text
                    newRow("Lon") = frmAddSite.txtLon.Text

                    Common.LogDB.DBTable.Rows.Add(newRow)

                    ' Only Place, Lat and Lon are set on the new row; UpdateData then writes it
                    ' back through the adapter filled for "ImportTable".
                    Common.LogDB.UpdateData(Common.LogDB.DBDataSet, "ImportTable", Common.LogDB.DBDataAdapterOle)
                End If

            End If
        End If

    End Sub
#End Region

#Region "RadioButtons"

    ''' <summary>
    ''' The list reloads only when a username is set and user mode is active. Otherwise the click
    ''' just records the choice for the next user download.
    ''' </summary>
    Private Sub optBuddies_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optBuddies.Click
        If clsDilogs.Username <> "" And tbbUsers.Checked = True Then
            ProgressBar1.Visible = True
            lblStatus.Text = "Downloading Buddies..."
            strContent = "buddies"
            clsDilogs.getBuddies(True)
        End If
    End Sub

    ''' <summary>
    ''' Same condition as the buddy option, but it loads all users.
    ''' </summary>
    Private Sub optAllUsers_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles optAllUsers.Click
        If clsDilogs.Username <> "" And tbbUsers.Checked = True Then
            ProgressBar1.Visible = True
            lblStatus.Text = "Downloading Users..."
            strContent = "users"
            clsDilogs.getUsers(True)
        End If
    End Sub

#End Region

#Region "ContextMenu"

    ''' <summary>
    ''' Refreshes the enabled state of the items before the context menu opens.
    ''' </summary>
    Private Sub CMenu1_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles CMenu1.Opening
        ValidateCMenuItems()
    End Sub

#End Region

End Class
End Namespace
