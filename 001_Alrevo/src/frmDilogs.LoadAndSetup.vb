Imports Alrevo.Sync
Imports Alrevo.Controls

Namespace Alrevo
Partial Class frmDilogs
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Load order matters: Translate runs first, so the tab captions it sets are later replaced by
    ''' LoadLocalDives and SetupDilogs. SetupDilogs must run before the Sites button is clicked and
    ''' before Shown fetches the profile, so the stored credentials are already in clsDilogs.
    ''' </summary>
    Private Sub frmDilogs_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Translate()
        Dim RendererOffice As Alrevo.Controls.ToolbarRenderer = New ToolbarRenderer(Common.ToolbarStyle)
        ToolStrip1.Renderer = RendererOffice
        Using g As System.Drawing.Graphics = Me.CreateGraphics
            ' The image size and the strip scale come from the same Graphics, which is disposed
            ' when the Using block ends.
            ToolStrip1.ImageScalingSize = Tools.Graphic.GetDPIFactor(g, 16).ToSize
            ToolStrip1.Scale(Tools.Graphic.GetDPIFactor(g))
        End Using

        Grid1.ReadOnly = True
        Grid2.ReadOnly = True
        strContent = ""
        PanStart.BringToFront()
        ProgressBar1.Visible = False
        lblStatus.Text = ""
        lblCache.Text = ""
        If Not Tools.SystemTools.AppIsThemed Then Me.BackColor = SystemColors.Control
        ' The local dives are loaded before the saved settings are read, so Grid2 is already
        ' filled whichever panel ends up visible.
        LoadLocalDives()
        cmbLang.Items.Clear()
        cmbLang.Items.Add("English (EN)")
        cmbLang.Items.Add("Castellano (ES)")
        cmbLang.Items.Add("Catala (CA)")
        ' Index 0 is set first so a valid selection exists even if the saved value below fails.
        cmbLang.SelectedIndex = 0
        If Settings.GetString("Dilogs", "Username", "") = "" Then Settings.SaveString("Dilogs", "Username", "")
        txtUsername.Text = Settings.GetString("Dilogs", "Username", "")
        txtPassword.Text = Settings.GetString("Dilogs", "Password", "")
        ' Only the exact text "0" clears the box. A missing key falls back to "1", so the box
        ' starts checked.
        If Settings.GetString("Dilogs", "SavePW", "1") = "0" Then
            chkSavePW.Checked = False
        Else
            chkSavePW.Checked = True
        End If
        Try
            ' A stored "2" selects "Catala (CA)". A non-numeric value or an index outside 0 to 2
            ' throws, and the Catch falls back to English.
            cmbLang.SelectedIndex = CInt(Settings.GetString("Dilogs", "Language", CStr(0)))
        Catch ex As Exception
            cmbLang.SelectedIndex = 0
        End Try
        If Settings.GetString("Dilogs", "EnableCache", "1") = "0" Then
            clsDilogs.EnableCache = False
        Else
            clsDilogs.EnableCache = True
        End If
        ' The cache span is stored as TimeSpan ticks. The default 432000000000 ticks equals 43200
        ' seconds, which is 12 hours, the same as entry 1 of the settings cache list.
        clsDilogs.CacheSpan = TimeSpan.FromTicks(CLng(Settings.GetString("Dilogs", "CacheSpan", "432000000000")))
        clsDilogs.LocSeperator = Settings.GetString("Dilogs", "LocSeperator", ", ")
        clsDilogs.ProxyHost = Settings.GetString("Dilogs", "ProxyHost", "")
        clsDilogs.ProxyPort = CInt(Settings.GetString("Dilogs", "ProxyPort", "0"))
        Call SetupDilogs()
        ' PanProfile is raised above PanStart, but its Visible flag is set just below depending on
        ' whether both credentials are present.
        PanProfile.BringToFront()
        If txtUsername.Text <> "" And txtPassword.Text <> "" Then
            PanRegister.Visible = False
            PanProfile.Visible = True
            ' With a saved name and password, this raises the Sites button's Click handler as if
            ' the user had clicked it.
            Me.tbbSites.PerformClick()
        Else
            PanRegister.Visible = True
            PanProfile.Visible = False
            ' False locks the toolbar: Dives, Sites, Users, Import and Export are disabled until
            ' login. Events is left as it is.
            Me.LockToolbar(False)
        End If
        LoadCountryList()
        ToolTip1.SetToolTip(picRefresh, lngDLL.LoadText(5203&))
        ToolTip1.SetToolTip(picProfile, lngDLL.LoadText(21108&))
        ToolTip1.SetToolTip(picLogin, lngDLL.LoadText(21111&))
        ToolTip1.SetToolTip(PanUserInfo, lngDLL.LoadText(21108&))
        ' Restores the saved window size, or 850x600 centred on MainForm. FormClosing stores it
        ' again through SetWindowSize.
        Tools.SystemTools.GetWindowSize(Me, FormWindowState.Normal, New Size(850, 600), Tools.SystemTools.GetCenterParent(MainForm, Me))
    End Sub

    Private Sub frmDilogs_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        ' Runs on Shown rather than Load, so the profile request starts only after the window is
        ' on screen. It reuses the credentials SetupDilogs copied in Load.
        If txtUsername.Text <> "" And txtPassword.Text <> "" Then clsDilogs.getUserProfile(True)
        If txtUsername.Text = "" Then
            txtUsername.Focus()
        ElseIf txtPassword.Text = "" Then
            txtPassword.Focus()
        End If
    End Sub

    Private Sub frmDilogs_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Settings.SaveString("Dilogs", "Username", txtUsername.Text)
        ' The password is kept only when the box is checked. Otherwise it is blanked and SavePW
        ' becomes "0", which makes Load uncheck the box next time.
        If chkSavePW.Checked Then
            Settings.SaveString("Dilogs", "Password", txtPassword.Text)
            Settings.SaveString("Dilogs", "SavePW", "1")
        Else
            Settings.SaveString("Dilogs", "Password", "")
            Settings.SaveString("Dilogs", "SavePW", "0")
        End If
        ' The combo index is saved as text and parsed back by CInt in Load.
        Settings.SaveString("Dilogs", "Language", cmbLang.SelectedIndex.ToString)
        If clsDilogs.EnableCache Then
            Settings.SaveString("Dilogs", "EnableCache", "1")
        Else
            Settings.SaveString("Dilogs", "EnableCache", "0")
        End If
        ' Saved as raw ticks to match TimeSpan.FromTicks in Load. One day, for example, is written
        ' as 864000000000.
        Settings.SaveString("Dilogs", "CacheSpan", clsDilogs.CacheSpan.Ticks.ToString)
        Settings.SaveString("Dilogs", "LocSeperator", clsDilogs.LocSeperator)
        Settings.SaveString("Dilogs", "ProxyHost", clsDilogs.ProxyHost)
        Settings.SaveString("Dilogs", "ProxyPort", clsDilogs.ProxyPort.ToString)
        Tools.SystemTools.SetWindowSize(Me)
    End Sub

    ''' <summary>
    ''' Each caption is looked up in lngDLL by a numeric text ID. Toolbar and context-menu twins,
    ''' tmnu and cmnu, share one ID so both show the same wording.
    ''' </summary>
    Private Sub Translate()
        With lngDLL
            Me.Text = .LoadText(21100&)
            tbbDives.Text = .LoadText(2114&)
            tbbSites.Text = .LoadText(21101&)
            tbbUsers.Text = .LoadText(21102&)
            tbbEvents.Text = .LoadText(21103&)
            tbbRefresh.Text = .LoadText(5203&)
            tbbOrganize.Text = .LoadText(21104&)
            tbbImport.Text = .LoadText(2012&)
            tbbExport.Text = .LoadText(12022&)
            mnuSelectAll.Text = .LoadText(20026&)
            mnuSelectNone.Text = .LoadText(20027&)
            mnuSelectInv.Text = .LoadText(20028&)
            tmnuSearchNear.Text = .LoadText(21105&)
            cmnuSearchNear.Text = .LoadText(21105&)
            tmnuSearchNearRadius.Text = .LoadText(21106&)
            cmnuSearchNearRadius.Text = .LoadText(21106&)
            tmnuGoogleMaps.Text = .LoadText(21107&)
            cmnuGoogleMaps.Text = .LoadText(21107&)
            tmnuUserProfile.Text = .LoadText(21108&)
            cmnuUserProfile.Text = .LoadText(21108&)
            tmnuDelete.Text = .LoadText(4556&)
            cmnuDelete.Text = .LoadText(4556&)
            tmnuApply.Text = .LoadText(21109&)
            cmnuApply.Text = .LoadText(21109&)
            mnuSettings.Text = .LoadText(14002&)
            mnuDLHome.Text = .LoadText(21110&)
            mnuDLLogin.Text = .LoadText(21111&)
            mnuDLEvents.Text = .LoadText(21103&)
            mnuDLMaps.Text = .LoadText(21112&)
            mnuKMLSave.Text = .LoadText(21113&)
            mnuDLCreateUser.Text = .LoadText(21114&)
            mnuDLDeleteUser.Text = .LoadText(21115&)
            TabServer.Text = .LoadText(21116&)
            TabLocal.Text = .LoadText(21117&)
            lblUsername.Text = .LoadText(12028&)
            lblPassword.Text = .LoadText(12029&)
            chkSavePW.Text = .LoadText(21118&)
            btnLogin.Text = .LoadText(21119&)
            optBuddies.Text = .LoadText(2038&)
            optAllUsers.Text = .LoadText(21120&)
            lblFilter.Text = .LoadText(21121&)
            lblSearch.Text = .LoadText(21122&)
            lnkAddSite.Text = .LoadText(21123&)
            lnkMySites.Text = .LoadText(21124&)
            btnSiteSearch.Text = .LoadText(2072&)
            lnkLearnMore.Text = .LoadText(21125&)
            lnkDilogs.Text = .LoadText(21126&)
        End With
    End Sub

    ''' <summary>
    ''' Other handlers call this before each server request, so edits to the login boxes or the
    ''' language take effect without reopening the form.
    ''' </summary>
    Private Sub SetupDilogs()
        clsDilogs.Username = txtUsername.Text
        clsDilogs.Password = txtPassword.Text
        Dim sel As String = cmbLang.SelectedItem.ToString
        ' Takes the two letters after the bracket, so "Castellano (ES)" gives "ES", which is
        ' stored as "es".
        sel = sel.Substring(sel.IndexOf("(") + 1, 2)
        clsDilogs.Language = sel.ToLower
        clsDilogs.AutoFormatText = True

        ' The server tab caption shows the login name in brackets only when a username is set.
        If clsDilogs.Username <> "" Then
            TabServer.Text = lngDLL.LoadText(21116&) & " (" & clsDilogs.Username & ")"
        Else
            TabServer.Text = lngDLL.LoadText(21116&)
        End If


    End Sub

#Region " Local Obtavan "
    Private Sub LoadLocalDives()
        ' The column names selected here are the ones Grid2 looks up by name below. Renaming one
        ' in the query would make that lookup fail.
        Dim strSQL As String = "SELECT Logbook.ID, Logbook.Number, Logbook.Divedate, Logbook.Country, Logbook.City, " & _
            "Logbook.Place, Place.Lat, Place.Lon "
        strSQL &= "FROM Logbook LEFT JOIN Place ON Logbook.PlaceID = Place.ID ORDER BY Number DESC"
        Common.LogDB.LoadData(strSQL, "Logbook")
        LocalDiveTable = Common.LogDB.DBTable

        ' Clearing DataSource before rebinding makes the grid rebuild its columns from the new
        ' table.
        Grid2.DataSource = Nothing
        Grid2.DataSource = LocalDiveTable
        'Formating the datagrid
        Grid2.Columns("ID").Visible = False
        Grid2.Columns("Number").Width = 50
        Grid2.Columns("Number").HeaderText = lngDLL.LoadText(13273&)
        Grid2.Columns("Divedate").Width = 75
        Grid2.Columns("Divedate").HeaderText = lngDLL.LoadText(18008&, True)
        Grid2.Columns("Country").HeaderText = lngDLL.LoadText(18012&, True)
        Grid2.Columns("City").HeaderText = lngDLL.LoadText(18013&, True)
        Grid2.Columns("Place").HeaderText = lngDLL.LoadText(18014&, True)
        Grid2.Columns("Lat").HeaderText = lngDLL.LoadText(4521&, True)
        Grid2.Columns("Lon").HeaderText = lngDLL.LoadText(4520&, True)
        'Enable programmatic sorting for all columns
        Dim col As DataGridViewColumn
        ' With programmatic sort mode, clicking a header no longer sorts by itself, so any sorting
        ' must be done in code.
        For Each col In Grid2.Columns
            col.SortMode = DataGridViewColumnSortMode.Programmatic
        Next col

        ' Only the file name of the logbook path is shown in the tab caption, not its folder.
        TabLocal.Text = lngDLL.LoadText(21117&) & " (" & System.IO.Path.GetFileName(Common.LogFile) & ")"
    End Sub
#End Region
    
#Region " Country Search List "
    Private Sub LoadCountryList()
        ' AutoCompleteMode.Append completes typed text from the country list items.
        cmbSiteSearch.DataSource = Tools.DataCollections.GetCountryCollection()
        cmbSiteSearch.AutoCompleteSource = AutoCompleteSource.ListItems
        cmbSiteSearch.AutoCompleteMode = AutoCompleteMode.Append
        ' The text is blanked after binding so no country starts out selected.
        cmbSiteSearch.Text = ""
    End Sub
#End Region

    Private Sub CreateUser()
        Dim frmNewUser As frmDilogsRegister = New frmDilogsRegister
        frmNewUser.ShowDialog()
        ' The result is read after the modal dialog closes. A registration is sent only when both
        ' the email and the username were filled in.
        If frmNewUser.DialogResult = DialogResult.OK Then
            If frmNewUser.txtEmail.Text <> "" And frmNewUser.txtUsername.Text <> "" Then
                Me.Cursor = Cursors.WaitCursor
                clsDilogs.registerUser(frmNewUser.txtEmail.Text, frmNewUser.txtUsername.Text)
                ' The new name goes into the login box only when that box is empty, so an existing
                ' login name is kept.
                If txtUsername.Text = "" Then txtUsername.Text = frmNewUser.txtUsername.Text
            End If
        End If
        ' The dialog is disposed here once its fields have been read.
        frmNewUser.Dispose()
    End Sub

    Private Sub LockToolbar(Optional ByVal Unlock As Boolean = False)
        If Not Unlock Then
            tbbDives.Enabled = False
            tbbSites.Enabled = False
            tbbUsers.Enabled = False
            tbbImport.Enabled = False
            tbbExport.Enabled = False
        Else
            tbbDives.Enabled = True
            tbbSites.Enabled = True
            tbbUsers.Enabled = True
            ' With none of the four mode buttons checked, Import and Export keep whatever state
            ' they had before.
            If tbbDives.Checked Then
                tbbImport.Enabled = True
                tbbExport.Enabled = True
            ElseIf tbbSites.Checked Then
                tbbImport.Enabled = True
                tbbExport.Enabled = False
            ElseIf tbbUsers.Checked Then
                tbbImport.Enabled = True
                tbbExport.Enabled = False
            ElseIf tbbEvents.Checked Then
                tbbImport.Enabled = False
                tbbExport.Enabled = False
            End If
        End If
    End Sub

End Class
End Namespace
