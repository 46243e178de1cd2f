Namespace Alrevo
Partial Class frmDilogs
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDilogs))
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.tbbDives = New System.Windows.Forms.ToolStripButton()
        Me.tbbSites = New System.Windows.Forms.ToolStripButton()
        Me.tbbUsers = New System.Windows.Forms.ToolStripButton()
        Me.tbbEvents = New System.Windows.Forms.ToolStripButton()
        Me.tbbRefresh = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.tbbOrganize = New System.Windows.Forms.ToolStripDropDownButton()
        Me.mnuSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectNone = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectInv = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.tmnuSearchNear = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmnuSearchNearRadius = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.tmnuGoogleMaps = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmnuUserProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.tmnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.tmnuApply = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.tbbImport = New System.Windows.Forms.ToolStripButton()
        Me.tbbExport = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.tbbWebsite = New System.Windows.Forms.ToolStripDropDownButton()
        Me.mnuDLHome = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDLLogin = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDLEvents = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDLMaps = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuKMLOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuKMLSave = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDLCreateUser = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDLDeleteUser = New System.Windows.Forms.ToolStripMenuItem()
        Me.PanInfo = New System.Windows.Forms.Panel()
        Me.chkSavePW = New System.Windows.Forms.CheckBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtUsername = New System.Windows.Forms.TextBox()
        Me.lblUsername = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.cmbLang = New System.Windows.Forms.ComboBox()
        Me.btnLogin = New System.Windows.Forms.Button()
        Me.PanProfile = New System.Windows.Forms.Panel()
        Me.picLogin = New System.Windows.Forms.PictureBox()
        Me.picRefresh = New System.Windows.Forms.PictureBox()
        Me.picProfile = New System.Windows.Forms.PictureBox()
        Me.PanBottom = New System.Windows.Forms.Panel()
        Me.PanUsers = New System.Windows.Forms.Panel()
        Me.PanUserInfo = New System.Windows.Forms.Panel()
        Me.lblFilter = New System.Windows.Forms.Label()
        Me.txtSearchUser = New System.Windows.Forms.TextBox()
        Me.optAllUsers = New System.Windows.Forms.RadioButton()
        Me.optBuddies = New System.Windows.Forms.RadioButton()
        Me.PanSites = New System.Windows.Forms.Panel()
        Me.lnkAddSite = New System.Windows.Forms.LinkLabel()
        Me.lnkMySites = New System.Windows.Forms.LinkLabel()
        Me.cmbSiteSearch = New System.Windows.Forms.ComboBox()
        Me.btnSiteSearch = New System.Windows.Forms.Button()
        Me.lblSearch = New System.Windows.Forms.Label()
        Me.txtDesc = New System.Windows.Forms.TextBox()
        Me.PanStart = New System.Windows.Forms.Panel()
        Me.PanRegister = New System.Windows.Forms.Panel()
        Me.picCreateUser = New System.Windows.Forms.PictureBox()
        Me.lnkDilogs = New System.Windows.Forms.LinkLabel()
        Me.lnkLearnMore = New System.Windows.Forms.LinkLabel()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabServer = New System.Windows.Forms.TabPage()
        Me.Grid1 = New System.Windows.Forms.DataGridView()
        Me.CMenu1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.cmnuSearchNear = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuSearchNearRadius = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuGoogleMaps = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuUserProfile = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.cmnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.cmnuApply = New System.Windows.Forms.ToolStripMenuItem()
        Me.TabLocal = New System.Windows.Forms.TabPage()
        Me.Grid2 = New System.Windows.Forms.DataGridView()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblCache = New System.Windows.Forms.ToolStripStatusLabel()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.PanInfo.SuspendLayout()
        Me.PanProfile.SuspendLayout()
        CType(Me.picLogin, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picRefresh, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picProfile, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanBottom.SuspendLayout()
        Me.PanUsers.SuspendLayout()
        Me.PanSites.SuspendLayout()
        Me.PanStart.SuspendLayout()
        Me.PanRegister.SuspendLayout()
        CType(Me.picCreateUser, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl1.SuspendLayout()
        Me.TabServer.SuspendLayout()
        CType(Me.Grid1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.CMenu1.SuspendLayout()
        Me.TabLocal.SuspendLayout()
        CType(Me.Grid2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.ToolStrip1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.PanInfo, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.PanBottom, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.TabControl1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.StatusStrip1, 0, 3)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 90.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(684, 464)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'ToolStrip1
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.ToolStrip1, 2)
        Me.ToolStrip1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tbbDives, Me.tbbSites, Me.tbbUsers, Me.tbbEvents, Me.tbbRefresh, Me.ToolStripSeparator3, Me.tbbOrganize, Me.tbbImport, Me.tbbExport, Me.ToolStripSeparator4, Me.tbbWebsite})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.ShowItemToolTips = False
        Me.ToolStrip1.Size = New System.Drawing.Size(684, 25)
        Me.ToolStrip1.TabIndex = 0
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'tbbDives
        '
        Me.tbbDives.Image = CType(resources.GetObject("tbbDives.Image"), System.Drawing.Image)
        Me.tbbDives.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbDives.Name = "tbbDives"
        Me.tbbDives.Size = New System.Drawing.Size(55, 22)
        Me.tbbDives.Text = "Dives"
        Me.tbbDives.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tbbSites
        '
        Me.tbbSites.Image = CType(resources.GetObject("tbbSites.Image"), System.Drawing.Image)
        Me.tbbSites.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbSites.Name = "tbbSites"
        Me.tbbSites.Size = New System.Drawing.Size(51, 22)
        Me.tbbSites.Text = "Sites"
        '
        'tbbUsers
        '
        Me.tbbUsers.Image = CType(resources.GetObject("tbbUsers.Image"), System.Drawing.Image)
        Me.tbbUsers.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbUsers.Name = "tbbUsers"
        Me.tbbUsers.Size = New System.Drawing.Size(55, 22)
        Me.tbbUsers.Text = "Users"
        '
        'tbbEvents
        '
        Me.tbbEvents.Image = CType(resources.GetObject("tbbEvents.Image"), System.Drawing.Image)
        Me.tbbEvents.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbEvents.Name = "tbbEvents"
        Me.tbbEvents.Size = New System.Drawing.Size(61, 22)
        Me.tbbEvents.Text = "Events"
        '
        'tbbRefresh
        '
        Me.tbbRefresh.Image = CType(resources.GetObject("tbbRefresh.Image"), System.Drawing.Image)
        Me.tbbRefresh.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbRefresh.Name = "tbbRefresh"
        Me.tbbRefresh.Size = New System.Drawing.Size(66, 22)
        Me.tbbRefresh.Text = "Refresh"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'tbbOrganize
        '
        Me.tbbOrganize.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSelectAll, Me.mnuSelectNone, Me.mnuSelectInv, Me.ToolStripSeparator2, Me.tmnuSearchNear, Me.tmnuSearchNearRadius, Me.ToolStripSeparator8, Me.tmnuGoogleMaps, Me.tmnuUserProfile, Me.ToolStripSeparator7, Me.tmnuDelete, Me.tmnuApply, Me.ToolStripSeparator9, Me.mnuSettings})
        Me.tbbOrganize.Image = CType(resources.GetObject("tbbOrganize.Image"), System.Drawing.Image)
        Me.tbbOrganize.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbOrganize.Name = "tbbOrganize"
        Me.tbbOrganize.Size = New System.Drawing.Size(83, 22)
        Me.tbbOrganize.Text = "Organize"
        '
        'mnuSelectAll
        '
        Me.mnuSelectAll.Name = "mnuSelectAll"
        Me.mnuSelectAll.Size = New System.Drawing.Size(195, 22)
        Me.mnuSelectAll.Text = "Select all"
        '
        'mnuSelectNone
        '
        Me.mnuSelectNone.Name = "mnuSelectNone"
        Me.mnuSelectNone.Size = New System.Drawing.Size(195, 22)
        Me.mnuSelectNone.Text = "Select none"
        '
        'mnuSelectInv
        '
        Me.mnuSelectInv.Name = "mnuSelectInv"
        Me.mnuSelectInv.Size = New System.Drawing.Size(195, 22)
        Me.mnuSelectInv.Text = "Invert selection"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(192, 6)
        '
        'tmnuSearchNear
        '
        Me.tmnuSearchNear.Name = "tmnuSearchNear"
        Me.tmnuSearchNear.Size = New System.Drawing.Size(195, 22)
        Me.tmnuSearchNear.Text = "Search near by"
        '
        'tmnuSearchNearRadius
        '
        Me.tmnuSearchNearRadius.Name = "tmnuSearchNearRadius"
        Me.tmnuSearchNearRadius.Size = New System.Drawing.Size(195, 22)
        Me.tmnuSearchNearRadius.Text = "Search near by radius..."
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(192, 6)
        '
        'tmnuGoogleMaps
        '
        Me.tmnuGoogleMaps.Name = "tmnuGoogleMaps"
        Me.tmnuGoogleMaps.Size = New System.Drawing.Size(195, 22)
        Me.tmnuGoogleMaps.Text = "View in Google Maps"
        '
        'tmnuUserProfile
        '
        Me.tmnuUserProfile.Name = "tmnuUserProfile"
        Me.tmnuUserProfile.Size = New System.Drawing.Size(195, 22)
        Me.tmnuUserProfile.Text = "View Profile Website"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(192, 6)
        '
        'tmnuDelete
        '
        Me.tmnuDelete.Name = "tmnuDelete"
        Me.tmnuDelete.Size = New System.Drawing.Size(195, 22)
        Me.tmnuDelete.Text = "Delete..."
        '
        'tmnuApply
        '
        Me.tmnuApply.Name = "tmnuApply"
        Me.tmnuApply.Size = New System.Drawing.Size(195, 22)
        Me.tmnuApply.Text = "Apply to existing site..."
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(192, 6)
        '
        'mnuSettings
        '
        Me.mnuSettings.Name = "mnuSettings"
        Me.mnuSettings.Size = New System.Drawing.Size(195, 22)
        Me.mnuSettings.Text = "Settings..."
        '
        'tbbImport
        '
        Me.tbbImport.Image = CType(resources.GetObject("tbbImport.Image"), System.Drawing.Image)
        Me.tbbImport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbImport.Name = "tbbImport"
        Me.tbbImport.Size = New System.Drawing.Size(63, 22)
        Me.tbbImport.Text = "Import"
        '
        'tbbExport
        '
        Me.tbbExport.Image = CType(resources.GetObject("tbbExport.Image"), System.Drawing.Image)
        Me.tbbExport.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbExport.Name = "tbbExport"
        Me.tbbExport.Size = New System.Drawing.Size(65, 22)
        Me.tbbExport.Text = "Upload"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 25)
        '
        'tbbWebsite
        '
        Me.tbbWebsite.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDLHome, Me.mnuDLLogin, Me.mnuDLEvents, Me.mnuDLMaps, Me.ToolStripSeparator1, Me.mnuKMLOpen, Me.mnuKMLSave, Me.ToolStripSeparator10, Me.mnuDLCreateUser, Me.mnuDLDeleteUser})
        Me.tbbWebsite.Image = CType(resources.GetObject("tbbWebsite.Image"), System.Drawing.Image)
        Me.tbbWebsite.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tbbWebsite.Name = "tbbWebsite"
        Me.tbbWebsite.Size = New System.Drawing.Size(69, 22)
        Me.tbbWebsite.Text = "Dilogs"
        '
        'mnuDLHome
        '
        Me.mnuDLHome.Name = "mnuDLHome"
        Me.mnuDLHome.Size = New System.Drawing.Size(165, 22)
        Me.mnuDLHome.Text = "Home"
        '
        'mnuDLLogin
        '
        Me.mnuDLLogin.Name = "mnuDLLogin"
        Me.mnuDLLogin.Size = New System.Drawing.Size(165, 22)
        Me.mnuDLLogin.Text = "Login"
        '
        'mnuDLEvents
        '
        Me.mnuDLEvents.Name = "mnuDLEvents"
        Me.mnuDLEvents.Size = New System.Drawing.Size(165, 22)
        Me.mnuDLEvents.Text = "Events"
        '
        'mnuDLMaps
        '
        Me.mnuDLMaps.Name = "mnuDLMaps"
        Me.mnuDLMaps.Size = New System.Drawing.Size(165, 22)
        Me.mnuDLMaps.Text = "Maps"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(162, 6)
        '
        'mnuKMLOpen
        '
        Me.mnuKMLOpen.Name = "mnuKMLOpen"
        Me.mnuKMLOpen.Size = New System.Drawing.Size(165, 22)
        Me.mnuKMLOpen.Text = "Google Earth"
        '
        'mnuKMLSave
        '
        Me.mnuKMLSave.Name = "mnuKMLSave"
        Me.mnuKMLSave.Size = New System.Drawing.Size(165, 22)
        Me.mnuKMLSave.Text = "Save KML as..."
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(162, 6)
        '
        'mnuDLCreateUser
        '
        Me.mnuDLCreateUser.Name = "mnuDLCreateUser"
        Me.mnuDLCreateUser.Size = New System.Drawing.Size(165, 22)
        Me.mnuDLCreateUser.Text = "Create Account..."
        '
        'mnuDLDeleteUser
        '
        Me.mnuDLDeleteUser.Name = "mnuDLDeleteUser"
        Me.mnuDLDeleteUser.Size = New System.Drawing.Size(165, 22)
        Me.mnuDLDeleteUser.Text = "Delete Account..."
        '
        'PanInfo
        '
        Me.PanInfo.Controls.Add(Me.chkSavePW)
        Me.PanInfo.Controls.Add(Me.txtPassword)
        Me.PanInfo.Controls.Add(Me.txtUsername)
        Me.PanInfo.Controls.Add(Me.lblUsername)
        Me.PanInfo.Controls.Add(Me.lblPassword)
        Me.PanInfo.Controls.Add(Me.cmbLang)
        Me.PanInfo.Controls.Add(Me.btnLogin)
        Me.PanInfo.Controls.Add(Me.PanProfile)
        Me.PanInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanInfo.Location = New System.Drawing.Point(537, 33)
        Me.PanInfo.Name = "PanInfo"
        Me.TableLayoutPanel1.SetRowSpan(Me.PanInfo, 2)
        Me.PanInfo.Size = New System.Drawing.Size(144, 408)
        Me.PanInfo.TabIndex = 3
        '
        'chkSavePW
        '
        Me.chkSavePW.AutoSize = True
        Me.chkSavePW.Location = New System.Drawing.Point(8, 112)
        Me.chkSavePW.Name = "chkSavePW"
        Me.chkSavePW.Size = New System.Drawing.Size(100, 17)
        Me.chkSavePW.TabIndex = 11
        Me.chkSavePW.Text = "Save Password"
        Me.chkSavePW.UseVisualStyleBackColor = True
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(8, 88)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(9679)
        Me.txtPassword.Size = New System.Drawing.Size(128, 20)
        Me.txtPassword.TabIndex = 10
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(8, 48)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(128, 20)
        Me.txtUsername.TabIndex = 9
        '
        'lblUsername
        '
        Me.lblUsername.AutoSize = True
        Me.lblUsername.Location = New System.Drawing.Point(8, 32)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(58, 13)
        Me.lblUsername.TabIndex = 7
        Me.lblUsername.Text = "Username:"
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(8, 72)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(56, 13)
        Me.lblPassword.TabIndex = 8
        Me.lblPassword.Text = "Password:"
        '
        'cmbLang
        '
        Me.cmbLang.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbLang.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLang.FormattingEnabled = True
        Me.cmbLang.Location = New System.Drawing.Point(8, 152)
        Me.cmbLang.Name = "cmbLang"
        Me.cmbLang.Size = New System.Drawing.Size(128, 21)
        Me.cmbLang.TabIndex = 6
        '
        'btnLogin
        '
        Me.btnLogin.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnLogin.Location = New System.Drawing.Point(8, 184)
        Me.btnLogin.Name = "btnLogin"
        Me.btnLogin.Size = New System.Drawing.Size(128, 24)
        Me.btnLogin.TabIndex = 19
        Me.btnLogin.Text = "Sign in"
        Me.btnLogin.UseVisualStyleBackColor = True
        '
        'PanProfile
        '
        Me.PanProfile.Controls.Add(Me.picLogin)
        Me.PanProfile.Controls.Add(Me.picRefresh)
        Me.PanProfile.Controls.Add(Me.picProfile)
        Me.PanProfile.Location = New System.Drawing.Point(0, 20)
        Me.PanProfile.Name = "PanProfile"
        Me.PanProfile.Size = New System.Drawing.Size(139, 276)
        Me.PanProfile.TabIndex = 18
        Me.PanProfile.Visible = False
        '
        'picLogin
        '
        Me.picLogin.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.picLogin.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picLogin.Image = CType(resources.GetObject("picLogin.Image"), System.Drawing.Image)
        Me.picLogin.Location = New System.Drawing.Point(110, 252)
        Me.picLogin.Name = "picLogin"
        Me.picLogin.Size = New System.Drawing.Size(16, 16)
        Me.picLogin.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picLogin.TabIndex = 1
        Me.picLogin.TabStop = False
        '
        'picRefresh
        '
        Me.picRefresh.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.picRefresh.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picRefresh.Image = CType(resources.GetObject("picRefresh.Image"), System.Drawing.Image)
        Me.picRefresh.Location = New System.Drawing.Point(62, 252)
        Me.picRefresh.Name = "picRefresh"
        Me.picRefresh.Size = New System.Drawing.Size(16, 16)
        Me.picRefresh.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picRefresh.TabIndex = 0
        Me.picRefresh.TabStop = False
        '
        'picProfile
        '
        Me.picProfile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.picProfile.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picProfile.Image = CType(resources.GetObject("picProfile.Image"), System.Drawing.Image)
        Me.picProfile.Location = New System.Drawing.Point(85, 252)
        Me.picProfile.Name = "picProfile"
        Me.picProfile.Size = New System.Drawing.Size(16, 16)
        Me.picProfile.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picProfile.TabIndex = 2
        Me.picProfile.TabStop = False
        '
        'PanBottom
        '
        Me.PanBottom.Controls.Add(Me.PanSites)
        Me.PanBottom.Controls.Add(Me.txtDesc)
        Me.PanBottom.Controls.Add(Me.PanStart)
        Me.PanBottom.Controls.Add(Me.PanUsers)
        Me.PanBottom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanBottom.Location = New System.Drawing.Point(3, 357)
        Me.PanBottom.Name = "PanBottom"
        Me.PanBottom.Size = New System.Drawing.Size(528, 84)
        Me.PanBottom.TabIndex = 4
        '
        'PanUsers
        '
        Me.PanUsers.Controls.Add(Me.PanUserInfo)
        Me.PanUsers.Controls.Add(Me.lblFilter)
        Me.PanUsers.Controls.Add(Me.txtSearchUser)
        Me.PanUsers.Controls.Add(Me.optAllUsers)
        Me.PanUsers.Controls.Add(Me.optBuddies)
        Me.PanUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanUsers.Location = New System.Drawing.Point(0, 0)
        Me.PanUsers.Name = "PanUsers"
        Me.PanUsers.Size = New System.Drawing.Size(528, 84)
        Me.PanUsers.TabIndex = 4
        '
        'PanUserInfo
        '
        Me.PanUserInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PanUserInfo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.PanUserInfo.Location = New System.Drawing.Point(269, 0)
        Me.PanUserInfo.Name = "PanUserInfo"
        Me.PanUserInfo.Size = New System.Drawing.Size(257, 80)
        Me.PanUserInfo.TabIndex = 5
        '
        'lblFilter
        '
        Me.lblFilter.AutoSize = True
        Me.lblFilter.Location = New System.Drawing.Point(24, 50)
        Me.lblFilter.Name = "lblFilter"
        Me.lblFilter.Size = New System.Drawing.Size(32, 13)
        Me.lblFilter.TabIndex = 4
        Me.lblFilter.Text = "Filter:"
        '
        'txtSearchUser
        '
        Me.txtSearchUser.Location = New System.Drawing.Point(64, 48)
        Me.txtSearchUser.Name = "txtSearchUser"
        Me.txtSearchUser.Size = New System.Drawing.Size(176, 20)
        Me.txtSearchUser.TabIndex = 3
        '
        'optAllUsers
        '
        Me.optAllUsers.AutoSize = True
        Me.optAllUsers.Location = New System.Drawing.Point(152, 16)
        Me.optAllUsers.Name = "optAllUsers"
        Me.optAllUsers.Size = New System.Drawing.Size(66, 17)
        Me.optAllUsers.TabIndex = 1
        Me.optAllUsers.TabStop = True
        Me.optAllUsers.Text = "All Users"
        Me.optAllUsers.UseVisualStyleBackColor = True
        '
        'optBuddies
        '
        Me.optBuddies.AutoSize = True
        Me.optBuddies.Checked = True
        Me.optBuddies.Location = New System.Drawing.Point(66, 16)
        Me.optBuddies.Name = "optBuddies"
        Me.optBuddies.Size = New System.Drawing.Size(63, 17)
        Me.optBuddies.TabIndex = 0
        Me.optBuddies.TabStop = True
        Me.optBuddies.Text = "Buddies"
        Me.optBuddies.UseVisualStyleBackColor = True
        '
        'PanSites
        '
        Me.PanSites.Controls.Add(Me.lnkAddSite)
        Me.PanSites.Controls.Add(Me.lnkMySites)
        Me.PanSites.Controls.Add(Me.cmbSiteSearch)
        Me.PanSites.Controls.Add(Me.btnSiteSearch)
        Me.PanSites.Controls.Add(Me.lblSearch)
        Me.PanSites.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanSites.Location = New System.Drawing.Point(0, 0)
        Me.PanSites.Name = "PanSites"
        Me.PanSites.Size = New System.Drawing.Size(528, 84)
        Me.PanSites.TabIndex = 2
        '
        'lnkAddSite
        '
        Me.lnkAddSite.ActiveLinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lnkAddSite.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkAddSite.AutoSize = True
        Me.lnkAddSite.LinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lnkAddSite.Location = New System.Drawing.Point(240, 16)
        Me.lnkAddSite.Name = "lnkAddSite"
        Me.lnkAddSite.Size = New System.Drawing.Size(47, 13)
        Me.lnkAddSite.TabIndex = 17
        Me.lnkAddSite.TabStop = True
        Me.lnkAddSite.Text = "Add Site"
        '
        'lnkMySites
        '
        Me.lnkMySites.ActiveLinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lnkMySites.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkMySites.AutoSize = True
        Me.lnkMySites.LinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lnkMySites.Location = New System.Drawing.Point(376, 16)
        Me.lnkMySites.Name = "lnkMySites"
        Me.lnkMySites.Size = New System.Drawing.Size(74, 13)
        Me.lnkMySites.TabIndex = 16
        Me.lnkMySites.TabStop = True
        Me.lnkMySites.Text = "Show my sites"
        '
        'cmbSiteSearch
        '
        Me.cmbSiteSearch.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbSiteSearch.FormattingEnabled = True
        Me.cmbSiteSearch.Location = New System.Drawing.Point(18, 40)
        Me.cmbSiteSearch.Name = "cmbSiteSearch"
        Me.cmbSiteSearch.Size = New System.Drawing.Size(416, 21)
        Me.cmbSiteSearch.TabIndex = 15
        '
        'btnSiteSearch
        '
        Me.btnSiteSearch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSiteSearch.Location = New System.Drawing.Point(440, 38)
        Me.btnSiteSearch.Name = "btnSiteSearch"
        Me.btnSiteSearch.Size = New System.Drawing.Size(88, 24)
        Me.btnSiteSearch.TabIndex = 14
        Me.btnSiteSearch.Text = "Search"
        Me.btnSiteSearch.UseVisualStyleBackColor = True
        '
        'lblSearch
        '
        Me.lblSearch.AutoSize = True
        Me.lblSearch.Location = New System.Drawing.Point(16, 16)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(187, 13)
        Me.lblSearch.TabIndex = 2
        Me.lblSearch.Text = "Enter a country, city or dive site name:"
        '
        'txtDesc
        '
        Me.txtDesc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtDesc.Location = New System.Drawing.Point(0, 0)
        Me.txtDesc.Multiline = True
        Me.txtDesc.Name = "txtDesc"
        Me.txtDesc.ReadOnly = True
        Me.txtDesc.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtDesc.Size = New System.Drawing.Size(528, 84)
        Me.txtDesc.TabIndex = 3
        '
        'PanStart
        '
        Me.PanStart.Controls.Add(Me.PanRegister)
        Me.PanStart.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanStart.Location = New System.Drawing.Point(0, 0)
        Me.PanStart.Name = "PanStart"
        Me.PanStart.Size = New System.Drawing.Size(528, 84)
        Me.PanStart.TabIndex = 5
        '
        'PanRegister
        '
        Me.PanRegister.Controls.Add(Me.picCreateUser)
        Me.PanRegister.Controls.Add(Me.lnkDilogs)
        Me.PanRegister.Controls.Add(Me.lnkLearnMore)
        Me.PanRegister.Location = New System.Drawing.Point(8, 8)
        Me.PanRegister.Name = "PanRegister"
        Me.PanRegister.Size = New System.Drawing.Size(488, 72)
        Me.PanRegister.TabIndex = 22
        '
        'picCreateUser
        '
        Me.picCreateUser.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picCreateUser.Image = CType(resources.GetObject("picCreateUser.Image"), System.Drawing.Image)
        Me.picCreateUser.Location = New System.Drawing.Point(8, 0)
        Me.picCreateUser.Name = "picCreateUser"
        Me.picCreateUser.Size = New System.Drawing.Size(256, 64)
        Me.picCreateUser.TabIndex = 22
        Me.picCreateUser.TabStop = False
        '
        'lnkDilogs
        '
        Me.lnkDilogs.ActiveLinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lnkDilogs.AutoSize = True
        Me.lnkDilogs.LinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lnkDilogs.Location = New System.Drawing.Point(288, 34)
        Me.lnkDilogs.Name = "lnkDilogs"
        Me.lnkDilogs.Size = New System.Drawing.Size(97, 13)
        Me.lnkDilogs.TabIndex = 21
        Me.lnkDilogs.TabStop = True
        Me.lnkDilogs.Text = "Visit Dilogs website"
        '
        'lnkLearnMore
        '
        Me.lnkLearnMore.ActiveLinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lnkLearnMore.AutoSize = True
        Me.lnkLearnMore.LinkColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(204, Byte), Integer))
        Me.lnkLearnMore.Location = New System.Drawing.Point(288, 14)
        Me.lnkLearnMore.Name = "lnkLearnMore"
        Me.lnkLearnMore.Size = New System.Drawing.Size(122, 13)
        Me.lnkLearnMore.TabIndex = 20
        Me.lnkLearnMore.TabStop = True
        Me.lnkLearnMore.Text = "Learn more about Dilogs"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabServer)
        Me.TabControl1.Controls.Add(Me.TabLocal)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(3, 33)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(528, 318)
        Me.TabControl1.TabIndex = 5
        '
        'TabServer
        '
        Me.TabServer.Controls.Add(Me.Grid1)
        Me.TabServer.Location = New System.Drawing.Point(4, 22)
        Me.TabServer.Name = "TabServer"
        Me.TabServer.Padding = New System.Windows.Forms.Padding(3)
        Me.TabServer.Size = New System.Drawing.Size(520, 292)
        Me.TabServer.TabIndex = 0
        Me.TabServer.Text = "Server"
        Me.TabServer.UseVisualStyleBackColor = True
        '
        'Grid1
        '
        Me.Grid1.AllowUserToAddRows = False
        Me.Grid1.AllowUserToDeleteRows = False
        Me.Grid1.AllowUserToResizeRows = False
        Me.Grid1.BackgroundColor = System.Drawing.SystemColors.Control
        Me.Grid1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.Grid1.ContextMenuStrip = Me.CMenu1
        Me.Grid1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Grid1.Location = New System.Drawing.Point(3, 3)
        Me.Grid1.Name = "Grid1"
        Me.Grid1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.Grid1.Size = New System.Drawing.Size(514, 286)
        Me.Grid1.TabIndex = 1
        '
        'CMenu1
        '
        Me.CMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuSearchNear, Me.cmnuSearchNearRadius, Me.ToolStripSeparator5, Me.cmnuGoogleMaps, Me.cmnuUserProfile, Me.ToolStripSeparator6, Me.cmnuDelete, Me.cmnuApply})
        Me.CMenu1.Name = "CMenu1"
        Me.CMenu1.Size = New System.Drawing.Size(196, 148)
        '
        'cmnuSearchNear
        '
        Me.cmnuSearchNear.Name = "cmnuSearchNear"
        Me.cmnuSearchNear.Size = New System.Drawing.Size(195, 22)
        Me.cmnuSearchNear.Text = "Search near by"
        '
        'cmnuSearchNearRadius
        '
        Me.cmnuSearchNearRadius.Name = "cmnuSearchNearRadius"
        Me.cmnuSearchNearRadius.Size = New System.Drawing.Size(195, 22)
        Me.cmnuSearchNearRadius.Text = "Search near by radius..."
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(192, 6)
        '
        'cmnuGoogleMaps
        '
        Me.cmnuGoogleMaps.Name = "cmnuGoogleMaps"
        Me.cmnuGoogleMaps.Size = New System.Drawing.Size(195, 22)
        Me.cmnuGoogleMaps.Text = "View in Google Maps"
        '
        'cmnuUserProfile
        '
        Me.cmnuUserProfile.Name = "cmnuUserProfile"
        Me.cmnuUserProfile.Size = New System.Drawing.Size(195, 22)
        Me.cmnuUserProfile.Text = "View Profile Website"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(192, 6)
        '
        'cmnuDelete
        '
        Me.cmnuDelete.Name = "cmnuDelete"
        Me.cmnuDelete.Size = New System.Drawing.Size(195, 22)
        Me.cmnuDelete.Text = "Delete..."
        '
        'cmnuApply
        '
        Me.cmnuApply.Name = "cmnuApply"
        Me.cmnuApply.Size = New System.Drawing.Size(195, 22)
        Me.cmnuApply.Text = "Apply to existing site..."
        '
        'TabLocal
        '
        Me.TabLocal.Controls.Add(Me.Grid2)
        Me.TabLocal.Location = New System.Drawing.Point(4, 22)
        Me.TabLocal.Name = "TabLocal"
        Me.TabLocal.Padding = New System.Windows.Forms.Padding(3)
        Me.TabLocal.Size = New System.Drawing.Size(520, 292)
        Me.TabLocal.TabIndex = 1
        Me.TabLocal.Text = "Local"
        Me.TabLocal.UseVisualStyleBackColor = True
        '
        'Grid2
        '
        Me.Grid2.AllowUserToAddRows = False
        Me.Grid2.AllowUserToDeleteRows = False
        Me.Grid2.AllowUserToResizeRows = False
        Me.Grid2.BackgroundColor = System.Drawing.SystemColors.Control
        Me.Grid2.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.Grid2.ContextMenuStrip = Me.CMenu1
        Me.Grid2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Grid2.Location = New System.Drawing.Point(3, 3)
        Me.Grid2.Name = "Grid2"
        Me.Grid2.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.Grid2.Size = New System.Drawing.Size(514, 286)
        Me.Grid2.TabIndex = 2
        '
        'StatusStrip1
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.StatusStrip1, 2)
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus, Me.ProgressBar1, Me.ToolStripStatusLabel1, Me.lblCache})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 444)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.StatusStrip1.Size = New System.Drawing.Size(684, 20)
        Me.StatusStrip1.TabIndex = 6
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = False
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(220, 15)
        Me.lblStatus.Text = "Status"
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(100, 14)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(307, 15)
        Me.ToolStripStatusLabel1.Spring = True
        '
        'lblCache
        '
        Me.lblCache.Name = "lblCache"
        Me.lblCache.Size = New System.Drawing.Size(40, 15)
        Me.lblCache.Text = "Cache"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'frmDilogs
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(238, Byte), Integer), CType(CType(243, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(684, 464)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(700, 500)
        Me.Name = "frmDilogs"
        Me.Text = "Dilogs Manager"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.PanInfo.ResumeLayout(False)
        Me.PanInfo.PerformLayout()
        Me.PanProfile.ResumeLayout(False)
        Me.PanProfile.PerformLayout()
        CType(Me.picLogin, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picRefresh, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picProfile, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanBottom.ResumeLayout(False)
        Me.PanBottom.PerformLayout()
        Me.PanUsers.ResumeLayout(False)
        Me.PanUsers.PerformLayout()
        Me.PanSites.ResumeLayout(False)
        Me.PanSites.PerformLayout()
        Me.PanStart.ResumeLayout(False)
        Me.PanRegister.ResumeLayout(False)
        Me.PanRegister.PerformLayout()
        CType(Me.picCreateUser, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl1.ResumeLayout(False)
        Me.TabServer.ResumeLayout(False)
        CType(Me.Grid1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.CMenu1.ResumeLayout(False)
        Me.TabLocal.ResumeLayout(False)
        CType(Me.Grid2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
