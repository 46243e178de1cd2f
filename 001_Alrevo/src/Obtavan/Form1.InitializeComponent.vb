Imports System.Data.SqlServerCe
Imports System.Drawing.Drawing2D
Imports System.Math
Imports Microsoft.WindowsCE.Forms

Namespace Obtavan
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Vom Designer erzeugter Code "

	Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Dim rowTemplate1 As Resco.Controls.AdvancedList.RowTemplate = New Resco.Controls.AdvancedList.RowTemplate
        Dim rowTemplate2 As Resco.Controls.AdvancedList.RowTemplate
        Dim rowTemplate3 As Resco.Controls.AdvancedList.RowTemplate
        Dim rowTemplate4 As Resco.Controls.AdvancedList.RowTemplate
        Dim TextCell1 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim ImageCell1 As Resco.Controls.AdvancedList.ImageCell = New Resco.Controls.AdvancedList.ImageCell
        Dim TextCell2 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell3 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell4 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell5 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell6 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell7 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        rowTemplate2 = New Resco.Controls.AdvancedList.RowTemplate
        Dim TextCell8 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell9 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell10 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell11 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell12 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell13 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        rowTemplate3 = New Resco.Controls.AdvancedList.RowTemplate
        Dim TextCell14 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim ImageCell2 As Resco.Controls.AdvancedList.ImageCell = New Resco.Controls.AdvancedList.ImageCell
        Dim TextCell15 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell16 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell17 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell18 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell19 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell20 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        rowTemplate4 = New Resco.Controls.AdvancedList.RowTemplate
        Dim TextCell21 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim ImageCell3 As Resco.Controls.AdvancedList.ImageCell = New Resco.Controls.AdvancedList.ImageCell
        Dim TextCell22 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell23 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell24 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim TextCell25 As Resco.Controls.AdvancedList.TextCell = New Resco.Controls.AdvancedList.TextCell
        Dim ItemTextBox1 As Resco.Controls.DetailView.ItemTextBox = New Resco.Controls.DetailView.ItemTextBox
        Dim ItemNumeric1 As Resco.Controls.DetailView.ItemNumeric = New Resco.Controls.DetailView.ItemNumeric
        Dim ItemDateTime1 As Resco.Controls.DetailView.ItemDateTime = New Resco.Controls.DetailView.ItemDateTime
        Dim ItemComboBox1 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemComboBox2 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemComboBox3 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemNumeric2 As Resco.Controls.DetailView.ItemNumeric = New Resco.Controls.DetailView.ItemNumeric
        Dim ItemNumeric3 As Resco.Controls.DetailView.ItemNumeric = New Resco.Controls.DetailView.ItemNumeric
        Dim ItemComboBox4 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemLink1 As Resco.Controls.DetailView.ItemLink = New Resco.Controls.DetailView.ItemLink
        Dim ItemComboBox5 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemComboBox6 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemComboBox7 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemComboBox8 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemComboBox9 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemComboBox10 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemTextBox2 As Resco.Controls.DetailView.ItemTextBox = New Resco.Controls.DetailView.ItemTextBox
        Dim ItemComboBox11 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemTextBox3 As Resco.Controls.DetailView.ItemTextBox = New Resco.Controls.DetailView.ItemTextBox
        Dim ItemTextBox4 As Resco.Controls.DetailView.ItemTextBox = New Resco.Controls.DetailView.ItemTextBox
        Dim ItemComboBox12 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemTextBox5 As Resco.Controls.DetailView.ItemTextBox = New Resco.Controls.DetailView.ItemTextBox
        Dim ItemTextBox6 As Resco.Controls.DetailView.ItemTextBox = New Resco.Controls.DetailView.ItemTextBox
        Dim ItemComboBox13 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemCheckBox1 As Resco.Controls.DetailView.ItemCheckBox = New Resco.Controls.DetailView.ItemCheckBox
        Dim ItemTextBox7 As Resco.Controls.DetailView.ItemTextBox = New Resco.Controls.DetailView.ItemTextBox
        Dim ItemCheckBox2 As Resco.Controls.DetailView.ItemCheckBox = New Resco.Controls.DetailView.ItemCheckBox
        Dim ItemComboBox14 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemComboBox15 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemComboBox16 As Resco.Controls.DetailView.ItemComboBox = New Resco.Controls.DetailView.ItemComboBox
        Dim ItemTextBox8 As Resco.Controls.DetailView.ItemTextBox = New Resco.Controls.DetailView.ItemTextBox
        Dim ItemTextBox9 As Resco.Controls.DetailView.ItemTextBox = New Resco.Controls.DetailView.ItemTextBox
        Dim ItemTextBox10 As Resco.Controls.DetailView.ItemTextBox = New Resco.Controls.DetailView.ItemTextBox
        Dim ItemTextBox11 As Resco.Controls.DetailView.ItemTextBox = New Resco.Controls.DetailView.ItemTextBox
        Dim ItemTextBox12 As Resco.Controls.DetailView.ItemTextBox = New Resco.Controls.DetailView.ItemTextBox
        Dim ItemTextBox13 As Resco.Controls.DetailView.ItemTextBox = New Resco.Controls.DetailView.ItemTextBox
        Dim Item1 As Resco.Controls.DetailView.Item = New Resco.Controls.DetailView.Item
        Dim Item2 As Resco.Controls.DetailView.Item = New Resco.Controls.DetailView.Item
        Dim Item3 As Resco.Controls.DetailView.Item = New Resco.Controls.DetailView.Item
        Dim Item4 As Resco.Controls.DetailView.Item = New Resco.Controls.DetailView.Item
        Dim Item5 As Resco.Controls.DetailView.Item = New Resco.Controls.DetailView.Item
        Dim Item6 As Resco.Controls.DetailView.Item = New Resco.Controls.DetailView.Item
        Dim Item7 As Resco.Controls.DetailView.Item = New Resco.Controls.DetailView.Item
        Me.ImageList1 = New System.Windows.Forms.ImageList
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MenuItem14 = New System.Windows.Forms.MenuItem
        Me.MenuItem15 = New System.Windows.Forms.MenuItem
        Me.MenuItem16 = New System.Windows.Forms.MenuItem
        Me.MenuItem18 = New System.Windows.Forms.MenuItem
        Me.MenuItem17 = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.MenuItem8 = New System.Windows.Forms.MenuItem
        Me.MenuItem9 = New System.Windows.Forms.MenuItem
        Me.MenuItem11 = New System.Windows.Forms.MenuItem
        Me.MenuItem7 = New System.Windows.Forms.MenuItem
        Me.MenuItem5 = New System.Windows.Forms.MenuItem
        Me.MenuItem6 = New System.Windows.Forms.MenuItem
        Me.MenuItem13 = New System.Windows.Forms.MenuItem
        Me.MenuItem4 = New System.Windows.Forms.MenuItem
        Me.MenuItem19 = New System.Windows.Forms.MenuItem
        Me.MenuItem20 = New System.Windows.Forms.MenuItem
        Me.MenuItem24 = New System.Windows.Forms.MenuItem
        Me.MenuItem22 = New System.Windows.Forms.MenuItem
        Me.MenuItem10 = New System.Windows.Forms.MenuItem
        Me.MenuItem12 = New System.Windows.Forms.MenuItem
        Me.MenuItem23 = New System.Windows.Forms.MenuItem
        Me.MenuItem21 = New System.Windows.Forms.MenuItem
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.Tab1 = New System.Windows.Forms.TabPage
        Me.AdvList1 = New Resco.Controls.AdvancedList.AdvancedList
        Me.Tab2 = New System.Windows.Forms.TabPage
        Me.SigPanel = New System.Windows.Forms.Panel
        Me.SigCancel = New System.Windows.Forms.PictureBox
        Me.SigNew = New System.Windows.Forms.Button
        Me.SigOK = New System.Windows.Forms.Button
        Me.DetView1 = New Resco.Controls.DetailView.DetailView
        Me.Tab3 = New System.Windows.Forms.TabPage
        Me.Comments = New System.Windows.Forms.TextBox
        Me.Tab4 = New System.Windows.Forms.TabPage
        Me.Picture1 = New System.Windows.Forms.PictureBox
        Me.PanelStats = New System.Windows.Forms.Panel
        Me.Stats2 = New Resco.Controls.DetailView.DetailView
        Me.Label15 = New System.Windows.Forms.Label
        Me.Label14 = New System.Windows.Forms.Label
        Me.Label13 = New System.Windows.Forms.Label
        Me.Label12 = New System.Windows.Forms.Label
        Me.Label11 = New System.Windows.Forms.Label
        Me.Label9 = New System.Windows.Forms.Label
        Me.StatCmd1 = New System.Windows.Forms.Button
        Me.StatCmd4 = New System.Windows.Forms.Button
        Me.StatCmd3 = New System.Windows.Forms.Button
        Me.StatCmd2 = New System.Windows.Forms.Button
        Me.Stat7 = New System.Windows.Forms.Label
        Me.Stat6 = New System.Windows.Forms.Label
        Me.Stat5 = New System.Windows.Forms.Label
        Me.Stat4 = New System.Windows.Forms.Label
        Me.Stat3 = New System.Windows.Forms.Label
        Me.Stat2 = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.Stat1 = New System.Windows.Forms.Label
        Me.ButtonStats2 = New System.Windows.Forms.Button
        Me.ButtonStats1 = New System.Windows.Forms.Button
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.PanelSearch = New System.Windows.Forms.Panel
        Me.Suchstring = New System.Windows.Forms.TextBox
        Me.LabelSearch3 = New System.Windows.Forms.Label
        Me.LabelSearch2 = New System.Windows.Forms.Label
        Me.Label19 = New System.Windows.Forms.Label
        Me.Label18 = New System.Windows.Forms.Label
        Me.ButtonSearch3 = New System.Windows.Forms.Button
        Me.ButtonSearch2 = New System.Windows.Forms.Button
        Me.ButtonSearch1 = New System.Windows.Forms.Button
        Me.Suchart = New System.Windows.Forms.ComboBox
        Me.Label17 = New System.Windows.Forms.Label
        Me.Suchfeld = New System.Windows.Forms.ComboBox
        Me.LabelSearch1 = New System.Windows.Forms.Label
        Me.PictureBox2 = New System.Windows.Forms.PictureBox
        Me.PanelInfo = New System.Windows.Forms.Panel
        Me.Label27 = New System.Windows.Forms.Label
        Me.Label26 = New System.Windows.Forms.Label
        Me.Label25 = New System.Windows.Forms.Label
        Me.Label24 = New System.Windows.Forms.Label
        Me.Label23 = New System.Windows.Forms.Label
        Me.Label22 = New System.Windows.Forms.Label
        Me.Label21 = New System.Windows.Forms.Label
        Me.TextInfo2 = New System.Windows.Forms.TextBox
        Me.TextInfo1 = New System.Windows.Forms.TextBox
        Me.ButtonInfo1 = New System.Windows.Forms.Button
        Me.Label20 = New System.Windows.Forms.Label
        Me.ButtonInfo2 = New System.Windows.Forms.Button
        Me.Label16 = New System.Windows.Forms.Label
        Me.PictureBox3 = New System.Windows.Forms.PictureBox
        Me.PanelOpen = New System.Windows.Forms.Panel
        Me.ListViewOpen = New System.Windows.Forms.ListView
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader
        Me.ButtonOpen1 = New System.Windows.Forms.Button
        Me.PfadTxt = New System.Windows.Forms.TextBox
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel
        Me.PanelOptions = New System.Windows.Forms.Panel
        Me.ComboOptions2 = New System.Windows.Forms.ComboBox
        Me.Label28 = New System.Windows.Forms.Label
        Me.ButtonOptions2 = New System.Windows.Forms.Button
        Me.ButtonOptions1 = New System.Windows.Forms.Button
        Me.Label30 = New System.Windows.Forms.Label
        Me.ComboOptions1 = New System.Windows.Forms.ComboBox
        Me.Label31 = New System.Windows.Forms.Label
        Me.PictureBox4 = New System.Windows.Forms.PictureBox
        Me.PanelUnits = New System.Windows.Forms.Panel
        Me.txtUnits2 = New System.Windows.Forms.TextBox
        Me.cmbUnits3 = New System.Windows.Forms.ComboBox
        Me.lblUnits2 = New System.Windows.Forms.Label
        Me.txtUnits1 = New System.Windows.Forms.TextBox
        Me.ButtonUnits3 = New System.Windows.Forms.Button
        Me.ButtonUnits2 = New System.Windows.Forms.Button
        Me.ButtonUnits1 = New System.Windows.Forms.Button
        Me.cmbUnits2 = New System.Windows.Forms.ComboBox
        Me.lblUnits1 = New System.Windows.Forms.Label
        Me.cmbUnits1 = New System.Windows.Forms.ComboBox
        Me.Label34 = New System.Windows.Forms.Label
        Me.PictureBox5 = New System.Windows.Forms.PictureBox
        Me.PanelNav = New System.Windows.Forms.Panel
        Me.lblNav = New System.Windows.Forms.Label
        Me.btnNav4 = New System.Windows.Forms.Button
        Me.btnNav3 = New System.Windows.Forms.Button
        Me.btnNav2 = New System.Windows.Forms.Button
        Me.btnNav1 = New System.Windows.Forms.Button
        Me.PanelNitrox = New System.Windows.Forms.Panel
        Me.txtNitrox2 = New System.Windows.Forms.ComboBox
        Me.txtNitrox1 = New System.Windows.Forms.ComboBox
        Me.Label47 = New System.Windows.Forms.Label
        Me.Label46 = New System.Windows.Forms.Label
        Me.Label45 = New System.Windows.Forms.Label
        Me.Label44 = New System.Windows.Forms.Label
        Me.Label43 = New System.Windows.Forms.Label
        Me.Label40 = New System.Windows.Forms.Label
        Me.Label41 = New System.Windows.Forms.Label
        Me.Label42 = New System.Windows.Forms.Label
        Me.Label39 = New System.Windows.Forms.Label
        Me.Label38 = New System.Windows.Forms.Label
        Me.Label37 = New System.Windows.Forms.Label
        Me.Label35 = New System.Windows.Forms.Label
        Me.Label33 = New System.Windows.Forms.Label
        Me.Label32 = New System.Windows.Forms.Label
        Me.txtNitrox7 = New System.Windows.Forms.TextBox
        Me.txtNitrox6 = New System.Windows.Forms.TextBox
        Me.txtNitrox5 = New System.Windows.Forms.TextBox
        Me.txtNitrox4 = New System.Windows.Forms.TextBox
        Me.txtNitrox3 = New System.Windows.Forms.TextBox
        Me.btnNitrox2 = New System.Windows.Forms.Button
        Me.btnNitrox1 = New System.Windows.Forms.Button
        Me.Label29 = New System.Windows.Forms.Label
        Me.PictureBox6 = New System.Windows.Forms.PictureBox
        Me.ToolBar1 = New System.Windows.Forms.ToolBar
        Me.ToolBarButton1 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton2 = New System.Windows.Forms.ToolBarButton
        Me.ToolBarButton3 = New System.Windows.Forms.ToolBarButton
        Me.ImageList2 = New System.Windows.Forms.ImageList
        Me.chkOptions1 = New System.Windows.Forms.CheckBox
        Me.chkOptions2 = New System.Windows.Forms.CheckBox
        Me.TabControl1.SuspendLayout()
        Me.Tab1.SuspendLayout()
        Me.Tab2.SuspendLayout()
        Me.SigPanel.SuspendLayout()
        Me.Tab3.SuspendLayout()
        Me.Tab4.SuspendLayout()
        Me.PanelStats.SuspendLayout()
        Me.PanelSearch.SuspendLayout()
        Me.PanelInfo.SuspendLayout()
        Me.PanelOpen.SuspendLayout()
        Me.PanelOptions.SuspendLayout()
        Me.PanelUnits.SuspendLayout()
        Me.PanelNav.SuspendLayout()
        Me.PanelNitrox.SuspendLayout()
        Me.SuspendLayout()
        '
        'ImageList1
        '
        Me.ImageList1.Images.Clear()
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource1"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource2"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource3"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource4"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource5"), System.Drawing.Icon))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource6"), System.Drawing.Icon))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource7"), System.Drawing.Icon))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource8"), System.Drawing.Image))
        Me.ImageList1.Images.Add(CType(resources.GetObject("resource9"), System.Drawing.Image))
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.MenuItem1)
        Me.MainMenu1.MenuItems.Add(Me.MenuItem3)
        Me.MainMenu1.MenuItems.Add(Me.MenuItem19)
        '
        'MenuItem1
        '
        Me.MenuItem1.MenuItems.Add(Me.MenuItem14)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem15)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem16)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem18)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem17)
        Me.MenuItem1.MenuItems.Add(Me.MenuItem2)
        Me.MenuItem1.Text = "Datei"
        '
        'MenuItem14
        '
        Me.MenuItem14.Text = "Neues Logbuch"
        '
        'MenuItem15
        '
        Me.MenuItem15.Text = "Logbuch öffnen"
        '
        'MenuItem16
        '
        Me.MenuItem16.Text = "Logbuch speichern unter"
        '
        'MenuItem18
        '
        Me.MenuItem18.Text = "-"
        '
        'MenuItem17
        '
        Me.MenuItem17.Text = "Einstellungen"
        '
        'MenuItem2
        '
        Me.MenuItem2.Text = "Beenden"
        '
        'MenuItem3
        '
        Me.MenuItem3.MenuItems.Add(Me.MenuItem8)
        Me.MenuItem3.MenuItems.Add(Me.MenuItem9)
        Me.MenuItem3.MenuItems.Add(Me.MenuItem11)
        Me.MenuItem3.MenuItems.Add(Me.MenuItem7)
        Me.MenuItem3.MenuItems.Add(Me.MenuItem5)
        Me.MenuItem3.MenuItems.Add(Me.MenuItem6)
        Me.MenuItem3.MenuItems.Add(Me.MenuItem13)
        Me.MenuItem3.MenuItems.Add(Me.MenuItem4)
        Me.MenuItem3.Text = "Logbuch"
        '
        'MenuItem8
        '
        Me.MenuItem8.Text = "Tauchgang speichern"
        '
        'MenuItem9
        '
        Me.MenuItem9.Text = "Als neuen TG speichern"
        '
        'MenuItem11
        '
        Me.MenuItem11.Text = "Tauchgang löschen"
        '
        'MenuItem7
        '
        Me.MenuItem7.Text = "-"
        '
        'MenuItem5
        '
        Me.MenuItem5.Text = "Suchen"
        '
        'MenuItem6
        '
        Me.MenuItem6.Enabled = False
        Me.MenuItem6.Text = "Alle TG zeigen"
        '
        'MenuItem13
        '
        Me.MenuItem13.Text = "-"
        '
        'MenuItem4
        '
        Me.MenuItem4.Text = "Statistiken"
        '
        'MenuItem19
        '
        Me.MenuItem19.MenuItems.Add(Me.MenuItem20)
        Me.MenuItem19.MenuItems.Add(Me.MenuItem24)
        Me.MenuItem19.MenuItems.Add(Me.MenuItem22)
        Me.MenuItem19.MenuItems.Add(Me.MenuItem10)
        Me.MenuItem19.MenuItems.Add(Me.MenuItem12)
        Me.MenuItem19.MenuItems.Add(Me.MenuItem23)
        Me.MenuItem19.MenuItems.Add(Me.MenuItem21)
        Me.MenuItem19.Text = "Extras"
        '
        'MenuItem20
        '
        Me.MenuItem20.Text = "Umrechnungen"
        '
        'MenuItem24
        '
        Me.MenuItem24.Text = "Nitrox Calculator"
        '
        'MenuItem22
        '
        Me.MenuItem22.Text = "-"
        '
        'MenuItem10
        '
        Me.MenuItem10.Text = "English"
        '
        'MenuItem12
        '
        Me.MenuItem12.Text = "German"
        '
        'MenuItem23
        '
        Me.MenuItem23.Text = "-"
        '
        'MenuItem21
        '
        Me.MenuItem21.Text = "Info"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.Tab1)
        Me.TabControl1.Controls.Add(Me.Tab2)
        Me.TabControl1.Controls.Add(Me.Tab3)
        Me.TabControl1.Controls.Add(Me.Tab4)
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(707, 240)
        Me.TabControl1.TabIndex = 5
        '
        'Tab1
        '
        Me.Tab1.Controls.Add(Me.AdvList1)
        Me.Tab1.Location = New System.Drawing.Point(0, 0)
        Me.Tab1.Name = "Tab1"
        Me.Tab1.Size = New System.Drawing.Size(707, 217)
        Me.Tab1.Text = "Logbuch"
        '
        'AdvList1
        '
        Me.AdvList1.BackColor = System.Drawing.Color.White
        Me.AdvList1.HeaderRow = New Resco.Controls.AdvancedList.HeaderRow(1, New String() {"Nr", "Datum", "Zeit", "Tiefe", "Ort / Insel", "Platz"})
        Me.AdvList1.Location = New System.Drawing.Point(0, 8)
        Me.AdvList1.Name = "AdvList1"
        Me.AdvList1.ShowHeader = True
        Me.AdvList1.Size = New System.Drawing.Size(232, 144)
        Me.AdvList1.TabIndex = 0
        rowTemplate1.BackColor = System.Drawing.Color.White
        TextCell1.Bounds = New System.Drawing.Rectangle(0, 0, 0, 0)
        TextCell1.Name = "ID"
        ImageCell1.AutoTransparent = True
        ImageCell1.Bounds = New System.Drawing.Rectangle(0, 0, 16, 16)
        ImageCell1.ImageList = Me.ImageList1
        ImageCell1.Name = "Icon"
        TextCell2.Bounds = New System.Drawing.Rectangle(16, 0, 40, 16)
        TextCell2.Name = "Nr"
        TextCell3.Bounds = New System.Drawing.Rectangle(56, 0, 80, 16)
        TextCell3.Name = "Datum"
        TextCell4.Bounds = New System.Drawing.Rectangle(136, 0, 42, 8)
        TextCell4.Name = "Zeit"
        TextCell5.Bounds = New System.Drawing.Rectangle(178, 0, -1, 16)
        TextCell5.Name = "Tiefe"
        TextCell6.Bounds = New System.Drawing.Rectangle(0, 16, 110, 16)
        TextCell6.Name = "Ort"
        TextCell7.Bounds = New System.Drawing.Rectangle(110, 16, -1, 16)
        TextCell7.Name = "Platz"
        rowTemplate1.CellTemplates.Add(TextCell1)
        rowTemplate1.CellTemplates.Add(ImageCell1)
        rowTemplate1.CellTemplates.Add(TextCell2)
        rowTemplate1.CellTemplates.Add(TextCell3)
        rowTemplate1.CellTemplates.Add(TextCell4)
        rowTemplate1.CellTemplates.Add(TextCell5)
        rowTemplate1.CellTemplates.Add(TextCell6)
        rowTemplate1.CellTemplates.Add(TextCell7)
        rowTemplate1.Height = 32
        rowTemplate1.Name = "Normal"
        rowTemplate2.BackColor = System.Drawing.Color.LightGray
        TextCell8.Bounds = New System.Drawing.Rectangle(0, 0, 56, 16)
        TextCell8.Name = "Nr"
        TextCell9.Bounds = New System.Drawing.Rectangle(56, 0, 80, 16)
        TextCell9.Name = "Datum"
        TextCell10.Bounds = New System.Drawing.Rectangle(136, 0, 42, 16)
        TextCell10.Name = "Zeit"
        TextCell11.Bounds = New System.Drawing.Rectangle(178, 0, -1, 16)
        TextCell11.Name = "Tiefe"
        TextCell12.Bounds = New System.Drawing.Rectangle(0, 16, 110, 16)
        TextCell12.Name = "Ort"
        TextCell13.Bounds = New System.Drawing.Rectangle(110, 16, -1, 16)
        TextCell13.Name = "Platz"
        rowTemplate2.CellTemplates.Add(TextCell8)
        rowTemplate2.CellTemplates.Add(TextCell9)
        rowTemplate2.CellTemplates.Add(TextCell10)
        rowTemplate2.CellTemplates.Add(TextCell11)
        rowTemplate2.CellTemplates.Add(TextCell12)
        rowTemplate2.CellTemplates.Add(TextCell13)
        rowTemplate2.Height = 32
        rowTemplate2.Name = "Header"
        rowTemplate3.BackColor = System.Drawing.SystemColors.Highlight
        TextCell14.Bounds = New System.Drawing.Rectangle(0, 0, 0, 0)
        TextCell14.Name = "ID"
        ImageCell2.AutoTransparent = True
        ImageCell2.Bounds = New System.Drawing.Rectangle(0, 0, 16, 16)
        ImageCell2.ImageList = Me.ImageList1
        ImageCell2.Name = "Icon"
        TextCell15.Bounds = New System.Drawing.Rectangle(16, 0, 40, 16)
        TextCell15.Name = "Nr"
        TextCell16.Bounds = New System.Drawing.Rectangle(56, 0, 80, 16)
        TextCell16.Name = "Datum"
        TextCell17.Bounds = New System.Drawing.Rectangle(136, 0, 42, 8)
        TextCell17.Name = "Zeit"
        TextCell18.Bounds = New System.Drawing.Rectangle(178, 0, -1, 16)
        TextCell18.Name = "Tiefe"
        TextCell19.Bounds = New System.Drawing.Rectangle(0, 16, 110, 16)
        TextCell19.Name = "Ort"
        TextCell20.Bounds = New System.Drawing.Rectangle(110, 16, -1, 16)
        TextCell20.Name = "Platz"
        rowTemplate3.CellTemplates.Add(TextCell14)
        rowTemplate3.CellTemplates.Add(ImageCell2)
        rowTemplate3.CellTemplates.Add(TextCell15)
        rowTemplate3.CellTemplates.Add(TextCell16)
        rowTemplate3.CellTemplates.Add(TextCell17)
        rowTemplate3.CellTemplates.Add(TextCell18)
        rowTemplate3.CellTemplates.Add(TextCell19)
        rowTemplate3.CellTemplates.Add(TextCell20)
        rowTemplate3.ForeColor = System.Drawing.SystemColors.HighlightText
        rowTemplate3.Height = 32
        rowTemplate3.Name = "Selection"
        TextCell21.Bounds = New System.Drawing.Rectangle(0, 0, 0, 0)
        TextCell21.CellSource.ColumnIndex = 0
        TextCell21.Name = "ID"
        ImageCell3.AutoTransparent = True
        ImageCell3.Bounds = New System.Drawing.Rectangle(0, 0, 16, 16)
        ImageCell3.ImageList = Me.ImageList1
        ImageCell3.Name = "Icon"
        TextCell22.Bounds = New System.Drawing.Rectangle(16, 0, 40, 16)
        TextCell22.Name = "Nr"
        TextCell23.Bounds = New System.Drawing.Rectangle(56, 0, 80, 16)
        TextCell23.Name = "Datum"
        TextCell24.Bounds = New System.Drawing.Rectangle(136, 0, 42, 8)
        TextCell24.Name = "Zeit"
        TextCell25.Bounds = New System.Drawing.Rectangle(178, 0, -1, 16)
        TextCell25.Name = "Tiefe"
        rowTemplate4.CellTemplates.Add(TextCell21)
        rowTemplate4.CellTemplates.Add(ImageCell3)
        rowTemplate4.CellTemplates.Add(TextCell22)
        rowTemplate4.CellTemplates.Add(TextCell23)
        rowTemplate4.CellTemplates.Add(TextCell24)
        rowTemplate4.CellTemplates.Add(TextCell25)
        rowTemplate4.Name = "NormalKl"
        Me.AdvList1.Templates.Add(rowTemplate1)
        Me.AdvList1.Templates.Add(rowTemplate2)
        Me.AdvList1.Templates.Add(rowTemplate3)
        Me.AdvList1.Templates.Add(rowTemplate4)
        '
        'Tab2
        '
        Me.Tab2.Controls.Add(Me.SigPanel)
        Me.Tab2.Controls.Add(Me.DetView1)
        Me.Tab2.Location = New System.Drawing.Point(0, 0)
        Me.Tab2.Name = "Tab2"
        Me.Tab2.Size = New System.Drawing.Size(699, 214)
        Me.Tab2.Text = "Daten"
        '
        'SigPanel
        '
        Me.SigPanel.Controls.Add(Me.SigCancel)
        Me.SigPanel.Controls.Add(Me.SigNew)
        Me.SigPanel.Controls.Add(Me.SigOK)
        Me.SigPanel.Location = New System.Drawing.Point(256, 40)
        Me.SigPanel.Name = "SigPanel"
        Me.SigPanel.Size = New System.Drawing.Size(208, 88)
        Me.SigPanel.Visible = False
        '
        'SigCancel
        '
        Me.SigCancel.Image = CType(resources.GetObject("SigCancel.Image"), System.Drawing.Image)
        Me.SigCancel.Location = New System.Drawing.Point(184, 8)
        Me.SigCancel.Name = "SigCancel"
        Me.SigCancel.Size = New System.Drawing.Size(17, 17)
        Me.SigCancel.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'SigNew
        '
        Me.SigNew.Location = New System.Drawing.Point(136, 56)
        Me.SigNew.Name = "SigNew"
        Me.SigNew.Size = New System.Drawing.Size(56, 20)
        Me.SigNew.TabIndex = 1
        Me.SigNew.Text = "Neu"
        '
        'SigOK
        '
        Me.SigOK.Location = New System.Drawing.Point(64, 56)
        Me.SigOK.Name = "SigOK"
        Me.SigOK.Size = New System.Drawing.Size(56, 20)
        Me.SigOK.TabIndex = 2
        Me.SigOK.Text = "OK"
        '
        'DetView1
        '
        Me.DetView1.ForeColor = System.Drawing.SystemColors.ControlText
        ItemTextBox1.Label = "ID:"
        ItemTextBox1.Name = "ID"
        ItemNumeric1.Label = "Nr.:"
        ItemNumeric1.Maximum = New Decimal(New Integer() {9999, 0, 0, 0})
        ItemNumeric1.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        ItemNumeric1.Name = "Number"
        ItemNumeric1.NumericValue = New Decimal(New Integer() {1, 0, 0, 0})
        ItemDateTime1.DateTimeStyle = Resco.Controls.DetailView.RescoDateTimePickerStyle.Date
        ItemDateTime1.Label = "Datum:"
        ItemDateTime1.Name = "Divedate"
        ItemDateTime1.NoneText = ""
        ItemComboBox1.Label = "Land:"
        ItemComboBox1.Name = "Country"
        ItemComboBox1.StringData = Nothing
        ItemComboBox2.Label = "Ort/Insel:"
        ItemComboBox2.Name = "City"
        ItemComboBox2.StringData = Nothing
        ItemComboBox3.Label = "Platz:"
        ItemComboBox3.Name = "Place"
        ItemComboBox3.StringData = Nothing
        ItemNumeric2.Label = "Zeit:"
        ItemNumeric2.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        ItemNumeric2.Name = "Divetime"
        ItemNumeric3.DecimalPlaces = 1
        ItemNumeric3.Label = "Tiefe:"
        ItemNumeric3.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        ItemNumeric3.Name = "Depth"
        ItemComboBox4.Label = "Buddy:"
        ItemComboBox4.Name = "Buddy"
        ItemComboBox4.StringData = Nothing
        ItemLink1.Label = "Unterschrift:"
        ItemLink1.Name = "Signature"
        ItemComboBox5.DropDownStyle = Resco.Controls.DetailView.RescoComboBoxStyle.DropDownList
        ItemComboBox5.Label = "Wasser:"
        ItemComboBox5.Name = "Water"
        ItemComboBox5.StringData = Nothing
        ItemComboBox6.DropDownStyle = Resco.Controls.DetailView.RescoComboBoxStyle.DropDownList
        ItemComboBox6.Label = "Einstieg:"
        ItemComboBox6.Name = "Entry"
        ItemComboBox6.StringData = Nothing
        ItemComboBox7.DropDownStyle = Resco.Controls.DetailView.RescoComboBoxStyle.DropDownList
        ItemComboBox7.Label = "Flasche:"
        ItemComboBox7.Name = "Tanktype"
        ItemComboBox7.StringData = Nothing
        ItemComboBox8.Label = "Flaschengr:"
        ItemComboBox8.Name = "Tanksize"
        ItemComboBox8.StringData = Nothing
        ItemComboBox9.Label = "Startdruck:"
        ItemComboBox9.Name = "PresS"
        ItemComboBox9.StringData = Nothing
        ItemComboBox10.Label = "Enddruck:"
        ItemComboBox10.Name = "PresE"
        ItemComboBox10.StringData = Nothing
        ItemTextBox2.Label = "Gas:"
        ItemTextBox2.Name = "Gas"
        ItemComboBox11.Label = "Wetter:"
        ItemComboBox11.Name = "Weather"
        ItemComboBox11.StringData = Nothing
        ItemTextBox3.Label = "Strömung:"
        ItemTextBox3.Name = "UWCurrent"
        ItemTextBox4.Label = "Wellen:"
        ItemTextBox4.Name = "Surface"
        ItemComboBox12.DropDownStyle = Resco.Controls.DetailView.RescoComboBoxStyle.DropDownList
        ItemComboBox12.Label = "Sicht:"
        ItemComboBox12.Name = "Visibility"
        ItemComboBox12.StringData = Nothing
        ItemTextBox5.Label = "Lufttemp:"
        ItemTextBox5.Name = "Airtemp"
        ItemTextBox6.Label = "Wassertemp:"
        ItemTextBox6.Name = "Watertemp"
        ItemComboBox13.Label = "Blei:"
        ItemComboBox13.Name = "Weight"
        ItemComboBox13.StringData = Nothing
        ItemCheckBox1.Label = "Deco:"
        ItemCheckBox1.Name = "Deco"
        ItemCheckBox1.ThreeState = False
        ItemTextBox7.Label = "Decostops:"
        ItemTextBox7.Name = "Decostops"
        ItemCheckBox2.Label = "Rep-TG:"
        ItemCheckBox2.Name = "Rep"
        ItemCheckBox2.ThreeState = False
        ItemComboBox14.Label = "Höhe:"
        ItemComboBox14.Name = "Altitude"
        ItemComboBox14.StringData = Nothing
        ItemComboBox15.Label = "Anzug:"
        ItemComboBox15.Name = "Divesuit"
        ItemComboBox15.StringData = Nothing
        ItemComboBox16.Label = "Computer:"
        ItemComboBox16.Name = "Computer"
        ItemComboBox16.StringData = Nothing
        Me.DetView1.Items.Add(ItemTextBox1)
        Me.DetView1.Items.Add(ItemNumeric1)
        Me.DetView1.Items.Add(ItemDateTime1)
        Me.DetView1.Items.Add(ItemComboBox1)
        Me.DetView1.Items.Add(ItemComboBox2)
        Me.DetView1.Items.Add(ItemComboBox3)
        Me.DetView1.Items.Add(ItemNumeric2)
        Me.DetView1.Items.Add(ItemNumeric3)
        Me.DetView1.Items.Add(ItemComboBox4)
        Me.DetView1.Items.Add(ItemLink1)
        Me.DetView1.Items.Add(ItemComboBox5)
        Me.DetView1.Items.Add(ItemComboBox6)
        Me.DetView1.Items.Add(ItemComboBox7)
        Me.DetView1.Items.Add(ItemComboBox8)
        Me.DetView1.Items.Add(ItemComboBox9)
        Me.DetView1.Items.Add(ItemComboBox10)
        Me.DetView1.Items.Add(ItemTextBox2)
        Me.DetView1.Items.Add(ItemComboBox11)
        Me.DetView1.Items.Add(ItemTextBox3)
        Me.DetView1.Items.Add(ItemTextBox4)
        Me.DetView1.Items.Add(ItemComboBox12)
        Me.DetView1.Items.Add(ItemTextBox5)
        Me.DetView1.Items.Add(ItemTextBox6)
        Me.DetView1.Items.Add(ItemComboBox13)
        Me.DetView1.Items.Add(ItemCheckBox1)
        Me.DetView1.Items.Add(ItemTextBox7)
        Me.DetView1.Items.Add(ItemCheckBox2)
        Me.DetView1.Items.Add(ItemComboBox14)
        Me.DetView1.Items.Add(ItemComboBox15)
        Me.DetView1.Items.Add(ItemComboBox16)
        Me.DetView1.LabelWidth = 68
        Me.DetView1.Location = New System.Drawing.Point(8, 8)
        Me.DetView1.Name = "DetView1"
        Me.DetView1.Size = New System.Drawing.Size(184, 176)
        Me.DetView1.TabIndex = 1
        '
        'Tab3
        '
        Me.Tab3.Controls.Add(Me.Comments)
        Me.Tab3.Location = New System.Drawing.Point(0, 0)
        Me.Tab3.Name = "Tab3"
        Me.Tab3.Size = New System.Drawing.Size(699, 214)
        Me.Tab3.Text = "Kommentare"
        '
        'Comments
        '
        Me.Comments.Location = New System.Drawing.Point(16, 16)
        Me.Comments.Multiline = True
        Me.Comments.Name = "Comments"
        Me.Comments.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.Comments.Size = New System.Drawing.Size(160, 104)
        Me.Comments.TabIndex = 0
        '
        'Tab4
        '
        Me.Tab4.Controls.Add(Me.Picture1)
        Me.Tab4.Location = New System.Drawing.Point(0, 0)
        Me.Tab4.Name = "Tab4"
        Me.Tab4.Size = New System.Drawing.Size(699, 214)
        Me.Tab4.Text = "Profil"
        '
        'Picture1
        '
        Me.Picture1.Location = New System.Drawing.Point(16, 16)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.Size = New System.Drawing.Size(200, 168)
        '
        'PanelStats
        '
        Me.PanelStats.Controls.Add(Me.Stats2)
        Me.PanelStats.Controls.Add(Me.Label15)
        Me.PanelStats.Controls.Add(Me.Label14)
        Me.PanelStats.Controls.Add(Me.Label13)
        Me.PanelStats.Controls.Add(Me.Label12)
        Me.PanelStats.Controls.Add(Me.Label11)
        Me.PanelStats.Controls.Add(Me.Label9)
        Me.PanelStats.Controls.Add(Me.StatCmd1)
        Me.PanelStats.Controls.Add(Me.StatCmd4)
        Me.PanelStats.Controls.Add(Me.StatCmd3)
        Me.PanelStats.Controls.Add(Me.StatCmd2)
        Me.PanelStats.Controls.Add(Me.Stat7)
        Me.PanelStats.Controls.Add(Me.Stat6)
        Me.PanelStats.Controls.Add(Me.Stat5)
        Me.PanelStats.Controls.Add(Me.Stat4)
        Me.PanelStats.Controls.Add(Me.Stat3)
        Me.PanelStats.Controls.Add(Me.Stat2)
        Me.PanelStats.Controls.Add(Me.Label10)
        Me.PanelStats.Controls.Add(Me.Stat1)
        Me.PanelStats.Controls.Add(Me.ButtonStats2)
        Me.PanelStats.Controls.Add(Me.ButtonStats1)
        Me.PanelStats.Controls.Add(Me.Label8)
        Me.PanelStats.Controls.Add(Me.Label7)
        Me.PanelStats.Controls.Add(Me.Label6)
        Me.PanelStats.Controls.Add(Me.Label5)
        Me.PanelStats.Controls.Add(Me.Label4)
        Me.PanelStats.Controls.Add(Me.Label3)
        Me.PanelStats.Controls.Add(Me.Label2)
        Me.PanelStats.Controls.Add(Me.Label1)
        Me.PanelStats.Controls.Add(Me.PictureBox1)
        Me.PanelStats.Location = New System.Drawing.Point(200, 384)
        Me.PanelStats.Name = "PanelStats"
        Me.PanelStats.Size = New System.Drawing.Size(240, 272)
        Me.PanelStats.Visible = False
        '
        'Stats2
        '
        Me.Stats2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Stats2.ForeColor = System.Drawing.SystemColors.ControlText
        ItemTextBox8.Enabled = False
        ItemTextBox8.ItemBorder = Resco.Controls.DetailView.ItemBorder.None
        ItemTextBox8.Label = "0 - 10m:"
        ItemTextBox8.Name = "Depth1"
        ItemTextBox8.Text = "0"
        ItemTextBox9.Enabled = False
        ItemTextBox9.ItemBorder = Resco.Controls.DetailView.ItemBorder.None
        ItemTextBox9.Label = "11 - 20m:"
        ItemTextBox9.Name = "Depth2"
        ItemTextBox9.Text = "0"
        ItemTextBox10.Enabled = False
        ItemTextBox10.ItemBorder = Resco.Controls.DetailView.ItemBorder.None
        ItemTextBox10.Label = "21 - 30m:"
        ItemTextBox10.Name = "Depth3"
        ItemTextBox10.Text = "0"
        ItemTextBox11.Enabled = False
        ItemTextBox11.ItemBorder = Resco.Controls.DetailView.ItemBorder.None
        ItemTextBox11.Label = "31 - 40m:"
        ItemTextBox11.Name = "Depth4"
        ItemTextBox11.Text = "0"
        ItemTextBox12.Enabled = False
        ItemTextBox12.ItemBorder = Resco.Controls.DetailView.ItemBorder.None
        ItemTextBox12.Label = "41 - 50m:"
        ItemTextBox12.Name = "Depth5"
        ItemTextBox12.Text = "0"
        ItemTextBox13.Enabled = False
        ItemTextBox13.ItemBorder = Resco.Controls.DetailView.ItemBorder.None
        ItemTextBox13.Label = "> 50m:"
        ItemTextBox13.Name = "Depth6"
        ItemTextBox13.Text = "0"
        Item1.ItemBorder = Resco.Controls.DetailView.ItemBorder.None
        Item1.Label = "Salzwasser:"
        Item1.Name = "Water1"
        Item1.Text = "0"
        Item2.ItemBorder = Resco.Controls.DetailView.ItemBorder.None
        Item2.Label = "Süßwasser:"
        Item2.Name = "Water2"
        Item2.Text = "0"
        Item3.ItemBorder = Resco.Controls.DetailView.ItemBorder.None
        Item3.Label = "Mischwasser:"
        Item3.Name = "Water3"
        Item3.Text = "0"
        Item4.ItemBorder = Resco.Controls.DetailView.ItemBorder.None
        Item4.Label = "Vom Ufer:"
        Item4.Name = "Entry1"
        Item4.Text = "0"
        Item5.ItemBorder = Resco.Controls.DetailView.ItemBorder.None
        Item5.Label = "Vom Boot:"
        Item5.Name = "Entry2"
        Item5.Text = "0"
        Item6.ItemBorder = Resco.Controls.DetailView.ItemBorder.None
        Item6.Label = "Rep-TG:"
        Item6.Name = "Rep"
        Item6.Text = "0"
        Item7.ItemBorder = Resco.Controls.DetailView.ItemBorder.None
        Item7.Label = "Deco-TG:"
        Item7.Name = "Deco"
        Item7.Text = "0"
        Me.Stats2.Items.Add(ItemTextBox8)
        Me.Stats2.Items.Add(ItemTextBox9)
        Me.Stats2.Items.Add(ItemTextBox10)
        Me.Stats2.Items.Add(ItemTextBox11)
        Me.Stats2.Items.Add(ItemTextBox12)
        Me.Stats2.Items.Add(ItemTextBox13)
        Me.Stats2.Items.Add(Item1)
        Me.Stats2.Items.Add(Item2)
        Me.Stats2.Items.Add(Item3)
        Me.Stats2.Items.Add(Item4)
        Me.Stats2.Items.Add(Item5)
        Me.Stats2.Items.Add(Item6)
        Me.Stats2.Items.Add(Item7)
        Me.Stats2.LabelWidth = 80
        Me.Stats2.Location = New System.Drawing.Point(8, 40)
        Me.Stats2.Name = "Stats2"
        Me.Stats2.Size = New System.Drawing.Size(224, 184)
        Me.Stats2.TabIndex = 0
        Me.Stats2.Visible = False
        '
        'Label15
        '
        Me.Label15.Location = New System.Drawing.Point(152, 192)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(56, 16)
        Me.Label15.Text = "m/TG"
        '
        'Label14
        '
        Me.Label14.Location = New System.Drawing.Point(152, 168)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(32, 16)
        Me.Label14.Text = "m"
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(152, 144)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(32, 16)
        Me.Label13.Text = "m"
        '
        'Label12
        '
        Me.Label12.Location = New System.Drawing.Point(152, 120)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(32, 16)
        Me.Label12.Text = "min"
        '
        'Label11
        '
        Me.Label11.Location = New System.Drawing.Point(152, 96)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(32, 16)
        Me.Label11.Text = "min"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(152, 72)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(56, 16)
        Me.Label9.Text = "min/TG"
        '
        'StatCmd1
        '
        Me.StatCmd1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular)
        Me.StatCmd1.Location = New System.Drawing.Point(192, 96)
        Me.StatCmd1.Name = "StatCmd1"
        Me.StatCmd1.Size = New System.Drawing.Size(40, 20)
        Me.StatCmd1.TabIndex = 7
        Me.StatCmd1.Text = "Button2"
        '
        'StatCmd4
        '
        Me.StatCmd4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular)
        Me.StatCmd4.Location = New System.Drawing.Point(192, 168)
        Me.StatCmd4.Name = "StatCmd4"
        Me.StatCmd4.Size = New System.Drawing.Size(40, 20)
        Me.StatCmd4.TabIndex = 8
        Me.StatCmd4.Text = "Button2"
        '
        'StatCmd3
        '
        Me.StatCmd3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular)
        Me.StatCmd3.Location = New System.Drawing.Point(192, 144)
        Me.StatCmd3.Name = "StatCmd3"
        Me.StatCmd3.Size = New System.Drawing.Size(40, 20)
        Me.StatCmd3.TabIndex = 9
        Me.StatCmd3.Text = "Button2"
        '
        'StatCmd2
        '
        Me.StatCmd2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular)
        Me.StatCmd2.Location = New System.Drawing.Point(192, 120)
        Me.StatCmd2.Name = "StatCmd2"
        Me.StatCmd2.Size = New System.Drawing.Size(40, 20)
        Me.StatCmd2.TabIndex = 10
        Me.StatCmd2.Text = "Button2"
        '
        'Stat7
        '
        Me.Stat7.Location = New System.Drawing.Point(104, 192)
        Me.Stat7.Name = "Stat7"
        Me.Stat7.Size = New System.Drawing.Size(48, 16)
        Me.Stat7.Text = "000"
        '
        'Stat6
        '
        Me.Stat6.Location = New System.Drawing.Point(104, 168)
        Me.Stat6.Name = "Stat6"
        Me.Stat6.Size = New System.Drawing.Size(48, 16)
        Me.Stat6.Text = "000"
        '
        'Stat5
        '
        Me.Stat5.Location = New System.Drawing.Point(104, 144)
        Me.Stat5.Name = "Stat5"
        Me.Stat5.Size = New System.Drawing.Size(48, 16)
        Me.Stat5.Text = "000"
        '
        'Stat4
        '
        Me.Stat4.Location = New System.Drawing.Point(104, 120)
        Me.Stat4.Name = "Stat4"
        Me.Stat4.Size = New System.Drawing.Size(48, 16)
        Me.Stat4.Text = "000"
        '
        'Stat3
        '
        Me.Stat3.Location = New System.Drawing.Point(104, 96)
        Me.Stat3.Name = "Stat3"
        Me.Stat3.Size = New System.Drawing.Size(48, 16)
        Me.Stat3.Text = "000"
        '
        'Stat2
        '
        Me.Stat2.Location = New System.Drawing.Point(104, 72)
        Me.Stat2.Name = "Stat2"
        Me.Stat2.Size = New System.Drawing.Size(48, 16)
        Me.Stat2.Text = "000"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(152, 48)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(56, 16)
        Me.Label10.Text = "Stunden"
        '
        'Stat1
        '
        Me.Stat1.Location = New System.Drawing.Point(104, 48)
        Me.Stat1.Name = "Stat1"
        Me.Stat1.Size = New System.Drawing.Size(48, 16)
        Me.Stat1.Text = "000"
        '
        'ButtonStats2
        '
        Me.ButtonStats2.Location = New System.Drawing.Point(144, 232)
        Me.ButtonStats2.Name = "ButtonStats2"
        Me.ButtonStats2.Size = New System.Drawing.Size(88, 24)
        Me.ButtonStats2.TabIndex = 19
        Me.ButtonStats2.Text = "Schließen"
        '
        'ButtonStats1
        '
        Me.ButtonStats1.Location = New System.Drawing.Point(8, 232)
        Me.ButtonStats1.Name = "ButtonStats1"
        Me.ButtonStats1.Size = New System.Drawing.Size(88, 24)
        Me.ButtonStats1.TabIndex = 20
        Me.ButtonStats1.Text = "Weitere >"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(8, 192)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(96, 16)
        Me.Label8.Text = "Ø Tiefe:"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(8, 168)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(96, 16)
        Me.Label7.Text = "min. Tiefe:"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 144)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(96, 16)
        Me.Label6.Text = "max. Tiefe:"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 120)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(96, 16)
        Me.Label5.Text = "kürzester TG:"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 96)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(96, 16)
        Me.Label4.Text = "längster TG:"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 72)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(96, 16)
        Me.Label3.Text = "Ø Tauchzeit:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(96, 16)
        Me.Label2.Text = "ges. Tauchzeit:"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 9.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle))
        Me.Label1.ForeColor = System.Drawing.Color.DodgerBlue
        Me.Label1.Location = New System.Drawing.Point(40, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(192, 16)
        Me.Label1.Text = "Statistiken"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(8, 8)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(24, 24)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'PanelSearch
        '
        Me.PanelSearch.Controls.Add(Me.Suchstring)
        Me.PanelSearch.Controls.Add(Me.LabelSearch3)
        Me.PanelSearch.Controls.Add(Me.LabelSearch2)
        Me.PanelSearch.Controls.Add(Me.Label19)
        Me.PanelSearch.Controls.Add(Me.Label18)
        Me.PanelSearch.Controls.Add(Me.ButtonSearch3)
        Me.PanelSearch.Controls.Add(Me.ButtonSearch2)
        Me.PanelSearch.Controls.Add(Me.ButtonSearch1)
        Me.PanelSearch.Controls.Add(Me.Suchart)
        Me.PanelSearch.Controls.Add(Me.Label17)
        Me.PanelSearch.Controls.Add(Me.Suchfeld)
        Me.PanelSearch.Controls.Add(Me.LabelSearch1)
        Me.PanelSearch.Controls.Add(Me.PictureBox2)
        Me.PanelSearch.Location = New System.Drawing.Point(200, 344)
        Me.PanelSearch.Name = "PanelSearch"
        Me.PanelSearch.Size = New System.Drawing.Size(240, 272)
        Me.PanelSearch.Visible = False
        '
        'Suchstring
        '
        Me.Suchstring.Location = New System.Drawing.Point(104, 120)
        Me.Suchstring.Name = "Suchstring"
        Me.Suchstring.Size = New System.Drawing.Size(128, 21)
        Me.Suchstring.TabIndex = 0
        '
        'LabelSearch3
        '
        Me.LabelSearch3.Location = New System.Drawing.Point(144, 200)
        Me.LabelSearch3.Name = "LabelSearch3"
        Me.LabelSearch3.Size = New System.Drawing.Size(88, 16)
        Me.LabelSearch3.Text = "Suchfeld.Tag"
        Me.LabelSearch3.Visible = False
        '
        'LabelSearch2
        '
        Me.LabelSearch2.Location = New System.Drawing.Point(144, 184)
        Me.LabelSearch2.Name = "LabelSearch2"
        Me.LabelSearch2.Size = New System.Drawing.Size(88, 16)
        Me.LabelSearch2.Text = "ButtonSearch.Tag"
        Me.LabelSearch2.Visible = False
        '
        'Label19
        '
        Me.Label19.Location = New System.Drawing.Point(8, 120)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(88, 16)
        Me.Label19.Text = "Begriff:"
        '
        'Label18
        '
        Me.Label18.Location = New System.Drawing.Point(8, 88)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(88, 16)
        Me.Label18.Text = "Kriterium:"
        '
        'ButtonSearch3
        '
        Me.ButtonSearch3.Location = New System.Drawing.Point(144, 240)
        Me.ButtonSearch3.Name = "ButtonSearch3"
        Me.ButtonSearch3.Size = New System.Drawing.Size(88, 24)
        Me.ButtonSearch3.TabIndex = 5
        Me.ButtonSearch3.Text = "Schließen"
        '
        'ButtonSearch2
        '
        Me.ButtonSearch2.Location = New System.Drawing.Point(144, 152)
        Me.ButtonSearch2.Name = "ButtonSearch2"
        Me.ButtonSearch2.Size = New System.Drawing.Size(88, 24)
        Me.ButtonSearch2.TabIndex = 6
        Me.ButtonSearch2.Text = "Anzeigen"
        '
        'ButtonSearch1
        '
        Me.ButtonSearch1.Location = New System.Drawing.Point(8, 152)
        Me.ButtonSearch1.Name = "ButtonSearch1"
        Me.ButtonSearch1.Size = New System.Drawing.Size(88, 24)
        Me.ButtonSearch1.TabIndex = 7
        Me.ButtonSearch1.Text = "Start"
        '
        'Suchart
        '
        Me.Suchart.Items.Add("Enthält")
        Me.Suchart.Items.Add("Beginnt mit")
        Me.Suchart.Items.Add("Endet mit")
        Me.Suchart.Items.Add("Ist gleich")
        Me.Suchart.Items.Add("Ist ungleich")
        Me.Suchart.Items.Add("Enthält nicht")
        Me.Suchart.Items.Add("Beginnt nicht mit")
        Me.Suchart.Items.Add("Endet nicht mit")
        Me.Suchart.Items.Add("Ist größer")
        Me.Suchart.Items.Add("Ist größer oder gleich")
        Me.Suchart.Items.Add("Ist kleiner")
        Me.Suchart.Items.Add("Ist kleiner oder gleich")
        Me.Suchart.Location = New System.Drawing.Point(104, 88)
        Me.Suchart.Name = "Suchart"
        Me.Suchart.Size = New System.Drawing.Size(128, 22)
        Me.Suchart.TabIndex = 8
        '
        'Label17
        '
        Me.Label17.Location = New System.Drawing.Point(8, 56)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(88, 16)
        Me.Label17.Text = "Feld:"
        '
        'Suchfeld
        '
        Me.Suchfeld.Items.Add("Land")
        Me.Suchfeld.Items.Add("Ort / Insel")
        Me.Suchfeld.Items.Add("Tauchplatz")
        Me.Suchfeld.Items.Add("Buddy")
        Me.Suchfeld.Items.Add("Kommentare")
        Me.Suchfeld.Items.Add("Tauchzeit")
        Me.Suchfeld.Items.Add("Tiefe")
        Me.Suchfeld.Location = New System.Drawing.Point(104, 56)
        Me.Suchfeld.Name = "Suchfeld"
        Me.Suchfeld.Size = New System.Drawing.Size(128, 22)
        Me.Suchfeld.TabIndex = 10
        '
        'LabelSearch1
        '
        Me.LabelSearch1.Font = New System.Drawing.Font("Tahoma", 9.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle))
        Me.LabelSearch1.ForeColor = System.Drawing.Color.DodgerBlue
        Me.LabelSearch1.Location = New System.Drawing.Point(40, 12)
        Me.LabelSearch1.Name = "LabelSearch1"
        Me.LabelSearch1.Size = New System.Drawing.Size(192, 16)
        Me.LabelSearch1.Text = "Suchen"
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(8, 8)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(24, 24)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'PanelInfo
        '
        Me.PanelInfo.Controls.Add(Me.Label27)
        Me.PanelInfo.Controls.Add(Me.Label26)
        Me.PanelInfo.Controls.Add(Me.Label25)
        Me.PanelInfo.Controls.Add(Me.Label24)
        Me.PanelInfo.Controls.Add(Me.Label23)
        Me.PanelInfo.Controls.Add(Me.Label22)
        Me.PanelInfo.Controls.Add(Me.Label21)
        Me.PanelInfo.Controls.Add(Me.TextInfo2)
        Me.PanelInfo.Controls.Add(Me.TextInfo1)
        Me.PanelInfo.Controls.Add(Me.ButtonInfo1)
        Me.PanelInfo.Controls.Add(Me.Label20)
        Me.PanelInfo.Controls.Add(Me.ButtonInfo2)
        Me.PanelInfo.Controls.Add(Me.Label16)
        Me.PanelInfo.Controls.Add(Me.PictureBox3)
        Me.PanelInfo.Location = New System.Drawing.Point(200, 304)
        Me.PanelInfo.Name = "PanelInfo"
        Me.PanelInfo.Size = New System.Drawing.Size(240, 272)
        Me.PanelInfo.Visible = False
        '
        'Label27
        '
        Me.Label27.Location = New System.Drawing.Point(88, 192)
        Me.Label27.Name = "Label27"
        Me.Label27.Size = New System.Drawing.Size(144, 16)
        Me.Label27.Text = "4.0.0"
        '
        'Label26
        '
        Me.Label26.Location = New System.Drawing.Point(88, 176)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(144, 16)
        Me.Label26.Text = "www.logbook-app.example"
        '
        'Label25
        '
        Me.Label25.Location = New System.Drawing.Point(88, 160)
        Me.Label25.Name = "Label25"
        Me.Label25.Size = New System.Drawing.Size(144, 16)
        Me.Label25.Text = "info@logbook-app.example"
        '
        'Label24
        '
        Me.Label24.Location = New System.Drawing.Point(8, 208)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(224, 16)
        Me.Label24.Text = "© 1997 - 2007 by Jan Beispiel"
        '
        'Label23
        '
        Me.Label23.Location = New System.Drawing.Point(8, 192)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(72, 16)
        Me.Label23.Text = "Version:"
        '
        'Label22
        '
        Me.Label22.Location = New System.Drawing.Point(8, 176)
        Me.Label22.Name = "Label22"
        Me.Label22.Size = New System.Drawing.Size(72, 16)
        Me.Label22.Text = "Web:"
        '
        'Label21
        '
        Me.Label21.Location = New System.Drawing.Point(8, 160)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(72, 16)
        Me.Label21.Text = "Email:"
        '
        'TextInfo2
        '
        Me.TextInfo2.Location = New System.Drawing.Point(8, 120)
        Me.TextInfo2.Name = "TextInfo2"
        Me.TextInfo2.Size = New System.Drawing.Size(224, 21)
        Me.TextInfo2.TabIndex = 7
        Me.TextInfo2.Text = "< keine Registriernummer >"
        '
        'TextInfo1
        '
        Me.TextInfo1.Location = New System.Drawing.Point(8, 88)
        Me.TextInfo1.Name = "TextInfo1"
        Me.TextInfo1.Size = New System.Drawing.Size(224, 21)
        Me.TextInfo1.TabIndex = 8
        Me.TextInfo1.Text = "< unregistrierte Demoversion >"
        '
        'ButtonInfo1
        '
        Me.ButtonInfo1.Location = New System.Drawing.Point(144, 56)
        Me.ButtonInfo1.Name = "ButtonInfo1"
        Me.ButtonInfo1.Size = New System.Drawing.Size(88, 24)
        Me.ButtonInfo1.TabIndex = 9
        Me.ButtonInfo1.Text = "Registrieren"
        '
        'Label20
        '
        Me.Label20.Location = New System.Drawing.Point(8, 64)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(128, 16)
        Me.Label20.Text = "Registriert auf:"
        '
        'ButtonInfo2
        '
        Me.ButtonInfo2.Location = New System.Drawing.Point(144, 240)
        Me.ButtonInfo2.Name = "ButtonInfo2"
        Me.ButtonInfo2.Size = New System.Drawing.Size(88, 24)
        Me.ButtonInfo2.TabIndex = 11
        Me.ButtonInfo2.Text = "Schließen"
        '
        'Label16
        '
        Me.Label16.Font = New System.Drawing.Font("Tahoma", 9.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle))
        Me.Label16.ForeColor = System.Drawing.Color.DodgerBlue
        Me.Label16.Location = New System.Drawing.Point(40, 12)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(192, 16)
        Me.Label16.Text = "Info über Diving Log 4.0"
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = CType(resources.GetObject("PictureBox3.Image"), System.Drawing.Image)
        Me.PictureBox3.Location = New System.Drawing.Point(8, 8)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(24, 24)
        Me.PictureBox3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'PanelOpen
        '
        Me.PanelOpen.Controls.Add(Me.ListViewOpen)
        Me.PanelOpen.Controls.Add(Me.ButtonOpen1)
        Me.PanelOpen.Controls.Add(Me.PfadTxt)
        Me.PanelOpen.Location = New System.Drawing.Point(200, 264)
        Me.PanelOpen.Name = "PanelOpen"
        Me.PanelOpen.Size = New System.Drawing.Size(240, 272)
        Me.PanelOpen.Visible = False
        '
        'ListViewOpen
        '
        Me.ListViewOpen.Columns.Add(Me.ColumnHeader1)
        Me.ListViewOpen.Columns.Add(Me.ColumnHeader2)
        Me.ListViewOpen.Columns.Add(Me.ColumnHeader3)
        Me.ListViewOpen.Columns.Add(Me.ColumnHeader4)
        Me.ListViewOpen.FullRowSelect = True
        Me.ListViewOpen.Location = New System.Drawing.Point(8, 40)
        Me.ListViewOpen.Name = "ListViewOpen"
        Me.ListViewOpen.Size = New System.Drawing.Size(224, 96)
        Me.ListViewOpen.SmallImageList = Me.ImageList1
        Me.ListViewOpen.TabIndex = 0
        Me.ListViewOpen.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Name"
        Me.ColumnHeader1.Width = 130
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Größe"
        Me.ColumnHeader2.Width = 60
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Datum"
        Me.ColumnHeader3.Width = 80
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Type"
        Me.ColumnHeader4.Width = 0
        '
        'ButtonOpen1
        '
        Me.ButtonOpen1.Location = New System.Drawing.Point(152, 8)
        Me.ButtonOpen1.Name = "ButtonOpen1"
        Me.ButtonOpen1.Size = New System.Drawing.Size(80, 20)
        Me.ButtonOpen1.TabIndex = 1
        Me.ButtonOpen1.Text = "Abbrechen"
        '
        'PfadTxt
        '
        Me.PfadTxt.Enabled = False
        Me.PfadTxt.Location = New System.Drawing.Point(8, 8)
        Me.PfadTxt.Name = "PfadTxt"
        Me.PfadTxt.Size = New System.Drawing.Size(104, 21)
        Me.PfadTxt.TabIndex = 2
        '
        'PanelOptions
        '
        Me.PanelOptions.Controls.Add(Me.chkOptions2)
        Me.PanelOptions.Controls.Add(Me.chkOptions1)
        Me.PanelOptions.Controls.Add(Me.ComboOptions2)
        Me.PanelOptions.Controls.Add(Me.Label28)
        Me.PanelOptions.Controls.Add(Me.ButtonOptions2)
        Me.PanelOptions.Controls.Add(Me.ButtonOptions1)
        Me.PanelOptions.Controls.Add(Me.Label30)
        Me.PanelOptions.Controls.Add(Me.ComboOptions1)
        Me.PanelOptions.Controls.Add(Me.Label31)
        Me.PanelOptions.Controls.Add(Me.PictureBox4)
        Me.PanelOptions.Location = New System.Drawing.Point(456, 384)
        Me.PanelOptions.Name = "PanelOptions"
        Me.PanelOptions.Size = New System.Drawing.Size(240, 272)
        Me.PanelOptions.Visible = False
        '
        'ComboOptions2
        '
        Me.ComboOptions2.Items.Add("Metrisch")
        Me.ComboOptions2.Items.Add("Imperial")
        Me.ComboOptions2.Location = New System.Drawing.Point(136, 88)
        Me.ComboOptions2.Name = "ComboOptions2"
        Me.ComboOptions2.Size = New System.Drawing.Size(96, 22)
        Me.ComboOptions2.TabIndex = 0
        '
        'Label28
        '
        Me.Label28.Location = New System.Drawing.Point(8, 88)
        Me.Label28.Name = "Label28"
        Me.Label28.Size = New System.Drawing.Size(120, 16)
        Me.Label28.Text = "Einheiten:"
        '
        'ButtonOptions2
        '
        Me.ButtonOptions2.Location = New System.Drawing.Point(144, 240)
        Me.ButtonOptions2.Name = "ButtonOptions2"
        Me.ButtonOptions2.Size = New System.Drawing.Size(88, 24)
        Me.ButtonOptions2.TabIndex = 2
        Me.ButtonOptions2.Text = "Abbrechen"
        '
        'ButtonOptions1
        '
        Me.ButtonOptions1.Location = New System.Drawing.Point(48, 240)
        Me.ButtonOptions1.Name = "ButtonOptions1"
        Me.ButtonOptions1.Size = New System.Drawing.Size(88, 24)
        Me.ButtonOptions1.TabIndex = 3
        Me.ButtonOptions1.Text = "OK"
        '
        'Label30
        '
        Me.Label30.Location = New System.Drawing.Point(8, 56)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(120, 16)
        Me.Label30.Text = "Sync Verbindung:"
        '
        'ComboOptions1
        '
        Me.ComboOptions1.Items.Add("Gesperrt")
        Me.ComboOptions1.Items.Add("Zulassen")
        Me.ComboOptions1.Items.Add("Standard")
        Me.ComboOptions1.Location = New System.Drawing.Point(136, 56)
        Me.ComboOptions1.Name = "ComboOptions1"
        Me.ComboOptions1.Size = New System.Drawing.Size(96, 22)
        Me.ComboOptions1.TabIndex = 5
        '
        'Label31
        '
        Me.Label31.Font = New System.Drawing.Font("Tahoma", 9.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle))
        Me.Label31.ForeColor = System.Drawing.Color.DodgerBlue
        Me.Label31.Location = New System.Drawing.Point(40, 12)
        Me.Label31.Name = "Label31"
        Me.Label31.Size = New System.Drawing.Size(192, 16)
        Me.Label31.Text = "Einstellungen"
        '
        'PictureBox4
        '
        Me.PictureBox4.Image = CType(resources.GetObject("PictureBox4.Image"), System.Drawing.Image)
        Me.PictureBox4.Location = New System.Drawing.Point(8, 8)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(24, 24)
        Me.PictureBox4.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'PanelUnits
        '
        Me.PanelUnits.Controls.Add(Me.txtUnits2)
        Me.PanelUnits.Controls.Add(Me.cmbUnits3)
        Me.PanelUnits.Controls.Add(Me.lblUnits2)
        Me.PanelUnits.Controls.Add(Me.txtUnits1)
        Me.PanelUnits.Controls.Add(Me.ButtonUnits3)
        Me.PanelUnits.Controls.Add(Me.ButtonUnits2)
        Me.PanelUnits.Controls.Add(Me.ButtonUnits1)
        Me.PanelUnits.Controls.Add(Me.cmbUnits2)
        Me.PanelUnits.Controls.Add(Me.lblUnits1)
        Me.PanelUnits.Controls.Add(Me.cmbUnits1)
        Me.PanelUnits.Controls.Add(Me.Label34)
        Me.PanelUnits.Controls.Add(Me.PictureBox5)
        Me.PanelUnits.Location = New System.Drawing.Point(456, 344)
        Me.PanelUnits.Name = "PanelUnits"
        Me.PanelUnits.Size = New System.Drawing.Size(240, 272)
        Me.PanelUnits.Visible = False
        '
        'txtUnits2
        '
        Me.txtUnits2.Enabled = False
        Me.txtUnits2.Location = New System.Drawing.Point(128, 120)
        Me.txtUnits2.Name = "txtUnits2"
        Me.txtUnits2.Size = New System.Drawing.Size(56, 21)
        Me.txtUnits2.TabIndex = 0
        '
        'cmbUnits3
        '
        Me.cmbUnits3.Items.Add("Enthält")
        Me.cmbUnits3.Items.Add("Beginnt mit")
        Me.cmbUnits3.Items.Add("Endet mit")
        Me.cmbUnits3.Items.Add("Ist gleich")
        Me.cmbUnits3.Items.Add("Ist ungleich")
        Me.cmbUnits3.Items.Add("Enthält nicht")
        Me.cmbUnits3.Items.Add("Beginnt nicht mit")
        Me.cmbUnits3.Items.Add("Endet nicht mit")
        Me.cmbUnits3.Items.Add("Ist größer")
        Me.cmbUnits3.Items.Add("Ist größer oder gleich")
        Me.cmbUnits3.Items.Add("Ist kleiner")
        Me.cmbUnits3.Items.Add("Ist kleiner oder gleich")
        Me.cmbUnits3.Location = New System.Drawing.Point(8, 120)
        Me.cmbUnits3.Name = "cmbUnits3"
        Me.cmbUnits3.Size = New System.Drawing.Size(104, 22)
        Me.cmbUnits3.TabIndex = 1
        '
        'lblUnits2
        '
        Me.lblUnits2.Location = New System.Drawing.Point(192, 120)
        Me.lblUnits2.Name = "lblUnits2"
        Me.lblUnits2.Size = New System.Drawing.Size(40, 16)
        Me.lblUnits2.Text = "Unit2"
        '
        'txtUnits1
        '
        Me.txtUnits1.Location = New System.Drawing.Point(128, 88)
        Me.txtUnits1.Name = "txtUnits1"
        Me.txtUnits1.Size = New System.Drawing.Size(56, 21)
        Me.txtUnits1.TabIndex = 3
        '
        'ButtonUnits3
        '
        Me.ButtonUnits3.Location = New System.Drawing.Point(144, 240)
        Me.ButtonUnits3.Name = "ButtonUnits3"
        Me.ButtonUnits3.Size = New System.Drawing.Size(88, 24)
        Me.ButtonUnits3.TabIndex = 4
        Me.ButtonUnits3.Text = "Schließen"
        '
        'ButtonUnits2
        '
        Me.ButtonUnits2.Location = New System.Drawing.Point(128, 152)
        Me.ButtonUnits2.Name = "ButtonUnits2"
        Me.ButtonUnits2.Size = New System.Drawing.Size(104, 24)
        Me.ButtonUnits2.TabIndex = 5
        Me.ButtonUnits2.Text = "Berechnen"
        '
        'ButtonUnits1
        '
        Me.ButtonUnits1.Location = New System.Drawing.Point(8, 152)
        Me.ButtonUnits1.Name = "ButtonUnits1"
        Me.ButtonUnits1.Size = New System.Drawing.Size(104, 24)
        Me.ButtonUnits1.TabIndex = 6
        Me.ButtonUnits1.Text = "Vertauschen"
        '
        'cmbUnits2
        '
        Me.cmbUnits2.Items.Add("Enthält")
        Me.cmbUnits2.Items.Add("Beginnt mit")
        Me.cmbUnits2.Items.Add("Endet mit")
        Me.cmbUnits2.Items.Add("Ist gleich")
        Me.cmbUnits2.Items.Add("Ist ungleich")
        Me.cmbUnits2.Items.Add("Enthält nicht")
        Me.cmbUnits2.Items.Add("Beginnt nicht mit")
        Me.cmbUnits2.Items.Add("Endet nicht mit")
        Me.cmbUnits2.Items.Add("Ist größer")
        Me.cmbUnits2.Items.Add("Ist größer oder gleich")
        Me.cmbUnits2.Items.Add("Ist kleiner")
        Me.cmbUnits2.Items.Add("Ist kleiner oder gleich")
        Me.cmbUnits2.Location = New System.Drawing.Point(8, 88)
        Me.cmbUnits2.Name = "cmbUnits2"
        Me.cmbUnits2.Size = New System.Drawing.Size(104, 22)
        Me.cmbUnits2.TabIndex = 7
        '
        'lblUnits1
        '
        Me.lblUnits1.Location = New System.Drawing.Point(192, 88)
        Me.lblUnits1.Name = "lblUnits1"
        Me.lblUnits1.Size = New System.Drawing.Size(40, 16)
        Me.lblUnits1.Text = "Unit1"
        '
        'cmbUnits1
        '
        Me.cmbUnits1.Items.Add("Land")
        Me.cmbUnits1.Items.Add("Ort / Insel")
        Me.cmbUnits1.Items.Add("Tauchplatz")
        Me.cmbUnits1.Items.Add("Buddy")
        Me.cmbUnits1.Items.Add("Kommentare")
        Me.cmbUnits1.Items.Add("Tauchzeit")
        Me.cmbUnits1.Items.Add("Tiefe")
        Me.cmbUnits1.Location = New System.Drawing.Point(8, 56)
        Me.cmbUnits1.Name = "cmbUnits1"
        Me.cmbUnits1.Size = New System.Drawing.Size(224, 22)
        Me.cmbUnits1.TabIndex = 9
        '
        'Label34
        '
        Me.Label34.Font = New System.Drawing.Font("Tahoma", 9.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle))
        Me.Label34.ForeColor = System.Drawing.Color.DodgerBlue
        Me.Label34.Location = New System.Drawing.Point(40, 12)
        Me.Label34.Name = "Label34"
        Me.Label34.Size = New System.Drawing.Size(192, 16)
        Me.Label34.Text = "Umrechnungen"
        '
        'PictureBox5
        '
        Me.PictureBox5.Image = CType(resources.GetObject("PictureBox5.Image"), System.Drawing.Image)
        Me.PictureBox5.Location = New System.Drawing.Point(8, 8)
        Me.PictureBox5.Name = "PictureBox5"
        Me.PictureBox5.Size = New System.Drawing.Size(24, 24)
        Me.PictureBox5.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'PanelNav
        '
        Me.PanelNav.Controls.Add(Me.lblNav)
        Me.PanelNav.Controls.Add(Me.btnNav4)
        Me.PanelNav.Controls.Add(Me.btnNav3)
        Me.PanelNav.Controls.Add(Me.btnNav2)
        Me.PanelNav.Controls.Add(Me.btnNav1)
        Me.PanelNav.Location = New System.Drawing.Point(8, 376)
        Me.PanelNav.Name = "PanelNav"
        Me.PanelNav.Size = New System.Drawing.Size(240, 24)
        '
        'lblNav
        '
        Me.lblNav.Location = New System.Drawing.Point(104, 4)
        Me.lblNav.Name = "lblNav"
        Me.lblNav.Size = New System.Drawing.Size(32, 16)
        Me.lblNav.Text = "0"
        Me.lblNav.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'btnNav4
        '
        Me.btnNav4.Location = New System.Drawing.Point(192, 2)
        Me.btnNav4.Name = "btnNav4"
        Me.btnNav4.Size = New System.Drawing.Size(40, 20)
        Me.btnNav4.TabIndex = 1
        Me.btnNav4.Text = ">|"
        '
        'btnNav3
        '
        Me.btnNav3.Location = New System.Drawing.Point(144, 2)
        Me.btnNav3.Name = "btnNav3"
        Me.btnNav3.Size = New System.Drawing.Size(40, 20)
        Me.btnNav3.TabIndex = 2
        Me.btnNav3.Text = ">"
        '
        'btnNav2
        '
        Me.btnNav2.Location = New System.Drawing.Point(56, 2)
        Me.btnNav2.Name = "btnNav2"
        Me.btnNav2.Size = New System.Drawing.Size(40, 20)
        Me.btnNav2.TabIndex = 3
        Me.btnNav2.Text = "<"
        '
        'btnNav1
        '
        Me.btnNav1.Location = New System.Drawing.Point(8, 2)
        Me.btnNav1.Name = "btnNav1"
        Me.btnNav1.Size = New System.Drawing.Size(40, 20)
        Me.btnNav1.TabIndex = 4
        Me.btnNav1.Text = "|<"
        '
        'PanelNitrox
        '
        Me.PanelNitrox.Controls.Add(Me.txtNitrox2)
        Me.PanelNitrox.Controls.Add(Me.txtNitrox1)
        Me.PanelNitrox.Controls.Add(Me.Label47)
        Me.PanelNitrox.Controls.Add(Me.Label46)
        Me.PanelNitrox.Controls.Add(Me.Label45)
        Me.PanelNitrox.Controls.Add(Me.Label44)
        Me.PanelNitrox.Controls.Add(Me.Label43)
        Me.PanelNitrox.Controls.Add(Me.Label40)
        Me.PanelNitrox.Controls.Add(Me.Label41)
        Me.PanelNitrox.Controls.Add(Me.Label42)
        Me.PanelNitrox.Controls.Add(Me.Label39)
        Me.PanelNitrox.Controls.Add(Me.Label38)
        Me.PanelNitrox.Controls.Add(Me.Label37)
        Me.PanelNitrox.Controls.Add(Me.Label35)
        Me.PanelNitrox.Controls.Add(Me.Label33)
        Me.PanelNitrox.Controls.Add(Me.Label32)
        Me.PanelNitrox.Controls.Add(Me.txtNitrox7)
        Me.PanelNitrox.Controls.Add(Me.txtNitrox6)
        Me.PanelNitrox.Controls.Add(Me.txtNitrox5)
        Me.PanelNitrox.Controls.Add(Me.txtNitrox4)
        Me.PanelNitrox.Controls.Add(Me.txtNitrox3)
        Me.PanelNitrox.Controls.Add(Me.btnNitrox2)
        Me.PanelNitrox.Controls.Add(Me.btnNitrox1)
        Me.PanelNitrox.Controls.Add(Me.Label29)
        Me.PanelNitrox.Controls.Add(Me.PictureBox6)
        Me.PanelNitrox.Location = New System.Drawing.Point(456, 304)
        Me.PanelNitrox.Name = "PanelNitrox"
        Me.PanelNitrox.Size = New System.Drawing.Size(240, 272)
        Me.PanelNitrox.Visible = False
        '
        'txtNitrox2
        '
        Me.txtNitrox2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.txtNitrox2.Location = New System.Drawing.Point(48, 88)
        Me.txtNitrox2.Name = "txtNitrox2"
        Me.txtNitrox2.Size = New System.Drawing.Size(40, 22)
        Me.txtNitrox2.TabIndex = 33
        '
        'txtNitrox1
        '
        Me.txtNitrox1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.txtNitrox1.Location = New System.Drawing.Point(48, 56)
        Me.txtNitrox1.Name = "txtNitrox1"
        Me.txtNitrox1.Size = New System.Drawing.Size(40, 22)
        Me.txtNitrox1.TabIndex = 16
        '
        'Label47
        '
        Me.Label47.Location = New System.Drawing.Point(128, 152)
        Me.Label47.Name = "Label47"
        Me.Label47.Size = New System.Drawing.Size(40, 16)
        Me.Label47.Text = "EAD:"
        '
        'Label46
        '
        Me.Label46.Location = New System.Drawing.Point(128, 120)
        Me.Label46.Name = "Label46"
        Me.Label46.Size = New System.Drawing.Size(40, 16)
        Me.Label46.Text = "Best:"
        '
        'Label45
        '
        Me.Label45.Location = New System.Drawing.Point(128, 88)
        Me.Label45.Name = "Label45"
        Me.Label45.Size = New System.Drawing.Size(40, 16)
        Me.Label45.Text = "MOD:"
        '
        'Label44
        '
        Me.Label44.Location = New System.Drawing.Point(128, 56)
        Me.Label44.Name = "Label44"
        Me.Label44.Size = New System.Drawing.Size(40, 16)
        Me.Label44.Text = "PO2:"
        '
        'Label43
        '
        Me.Label43.Location = New System.Drawing.Point(216, 88)
        Me.Label43.Name = "Label43"
        Me.Label43.Size = New System.Drawing.Size(24, 16)
        Me.Label43.Text = "m"
        '
        'Label40
        '
        Me.Label40.Location = New System.Drawing.Point(216, 152)
        Me.Label40.Name = "Label40"
        Me.Label40.Size = New System.Drawing.Size(24, 16)
        Me.Label40.Text = "m"
        '
        'Label41
        '
        Me.Label41.Location = New System.Drawing.Point(216, 120)
        Me.Label41.Name = "Label41"
        Me.Label41.Size = New System.Drawing.Size(24, 16)
        Me.Label41.Text = "%"
        '
        'Label42
        '
        Me.Label42.Location = New System.Drawing.Point(216, 56)
        Me.Label42.Name = "Label42"
        Me.Label42.Size = New System.Drawing.Size(24, 16)
        Me.Label42.Text = "bar"
        '
        'Label39
        '
        Me.Label39.Location = New System.Drawing.Point(96, 120)
        Me.Label39.Name = "Label39"
        Me.Label39.Size = New System.Drawing.Size(24, 16)
        Me.Label39.Text = "m"
        '
        'Label38
        '
        Me.Label38.Location = New System.Drawing.Point(96, 88)
        Me.Label38.Name = "Label38"
        Me.Label38.Size = New System.Drawing.Size(24, 16)
        Me.Label38.Text = "%"
        '
        'Label37
        '
        Me.Label37.Location = New System.Drawing.Point(96, 56)
        Me.Label37.Name = "Label37"
        Me.Label37.Size = New System.Drawing.Size(24, 16)
        Me.Label37.Text = "bar"
        '
        'Label35
        '
        Me.Label35.Location = New System.Drawing.Point(8, 120)
        Me.Label35.Name = "Label35"
        Me.Label35.Size = New System.Drawing.Size(40, 16)
        Me.Label35.Text = "Tiefe:"
        '
        'Label33
        '
        Me.Label33.Location = New System.Drawing.Point(8, 88)
        Me.Label33.Name = "Label33"
        Me.Label33.Size = New System.Drawing.Size(40, 16)
        Me.Label33.Text = "FO2:"
        '
        'Label32
        '
        Me.Label32.Location = New System.Drawing.Point(8, 56)
        Me.Label32.Name = "Label32"
        Me.Label32.Size = New System.Drawing.Size(40, 16)
        Me.Label32.Text = "PO2:"
        '
        'txtNitrox7
        '
        Me.txtNitrox7.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.txtNitrox7.Location = New System.Drawing.Point(168, 152)
        Me.txtNitrox7.Name = "txtNitrox7"
        Me.txtNitrox7.ReadOnly = True
        Me.txtNitrox7.Size = New System.Drawing.Size(40, 21)
        Me.txtNitrox7.TabIndex = 13
        '
        'txtNitrox6
        '
        Me.txtNitrox6.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.txtNitrox6.Location = New System.Drawing.Point(168, 120)
        Me.txtNitrox6.Name = "txtNitrox6"
        Me.txtNitrox6.ReadOnly = True
        Me.txtNitrox6.Size = New System.Drawing.Size(40, 21)
        Me.txtNitrox6.TabIndex = 12
        '
        'txtNitrox5
        '
        Me.txtNitrox5.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.txtNitrox5.Location = New System.Drawing.Point(168, 88)
        Me.txtNitrox5.Name = "txtNitrox5"
        Me.txtNitrox5.ReadOnly = True
        Me.txtNitrox5.Size = New System.Drawing.Size(40, 21)
        Me.txtNitrox5.TabIndex = 11
        '
        'txtNitrox4
        '
        Me.txtNitrox4.BackColor = System.Drawing.SystemColors.InactiveBorder
        Me.txtNitrox4.Location = New System.Drawing.Point(168, 56)
        Me.txtNitrox4.Name = "txtNitrox4"
        Me.txtNitrox4.ReadOnly = True
        Me.txtNitrox4.Size = New System.Drawing.Size(40, 21)
        Me.txtNitrox4.TabIndex = 10
        '
        'txtNitrox3
        '
        Me.txtNitrox3.Location = New System.Drawing.Point(48, 120)
        Me.txtNitrox3.Name = "txtNitrox3"
        Me.txtNitrox3.Size = New System.Drawing.Size(40, 21)
        Me.txtNitrox3.TabIndex = 9
        '
        'btnNitrox2
        '
        Me.btnNitrox2.Location = New System.Drawing.Point(8, 152)
        Me.btnNitrox2.Name = "btnNitrox2"
        Me.btnNitrox2.Size = New System.Drawing.Size(104, 24)
        Me.btnNitrox2.TabIndex = 6
        Me.btnNitrox2.Text = "Berechnen"
        '
        'btnNitrox1
        '
        Me.btnNitrox1.Location = New System.Drawing.Point(144, 240)
        Me.btnNitrox1.Name = "btnNitrox1"
        Me.btnNitrox1.Size = New System.Drawing.Size(88, 24)
        Me.btnNitrox1.TabIndex = 5
        Me.btnNitrox1.Text = "Schließen"
        '
        'Label29
        '
        Me.Label29.Font = New System.Drawing.Font("Tahoma", 9.75!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle))
        Me.Label29.ForeColor = System.Drawing.Color.DodgerBlue
        Me.Label29.Location = New System.Drawing.Point(40, 12)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(192, 16)
        Me.Label29.Text = "Nitrox Calculator"
        '
        'PictureBox6
        '
        Me.PictureBox6.Image = CType(resources.GetObject("PictureBox6.Image"), System.Drawing.Image)
        Me.PictureBox6.Location = New System.Drawing.Point(8, 8)
        Me.PictureBox6.Name = "PictureBox6"
        Me.PictureBox6.Size = New System.Drawing.Size(24, 24)
        Me.PictureBox6.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'ToolBar1
        '
        Me.ToolBar1.Buttons.Add(Me.ToolBarButton1)
        Me.ToolBar1.Buttons.Add(Me.ToolBarButton2)
        Me.ToolBar1.Buttons.Add(Me.ToolBarButton3)
        Me.ToolBar1.ImageList = Me.ImageList1
        Me.ToolBar1.Name = "ToolBar1"
        '
        'ToolBarButton1
        '
        Me.ToolBarButton1.ImageIndex = 5
        Me.ToolBarButton1.Tag = "btnSave"
        '
        'ToolBarButton2
        '
        Me.ToolBarButton2.ImageIndex = 6
        Me.ToolBarButton2.Tag = "btnSearch"
        '
        'ToolBarButton3
        '
        Me.ToolBarButton3.ImageIndex = 7
        Me.ToolBarButton3.Tag = "btnStats"
        '
        'ImageList2
        '
        Me.ImageList2.ImageSize = New System.Drawing.Size(32, 32)
        Me.ImageList2.Images.Clear()
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource10"), System.Drawing.Image))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource11"), System.Drawing.Image))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource12"), System.Drawing.Image))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource13"), System.Drawing.Image))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource14"), System.Drawing.Image))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource15"), System.Drawing.Icon))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource16"), System.Drawing.Icon))
        Me.ImageList2.Images.Add(CType(resources.GetObject("resource17"), System.Drawing.Icon))
        '
        'chkOptions1
        '
        Me.chkOptions1.Checked = True
        Me.chkOptions1.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOptions1.Location = New System.Drawing.Point(8, 128)
        Me.chkOptions1.Name = "chkOptions1"
        Me.chkOptions1.Size = New System.Drawing.Size(224, 16)
        Me.chkOptions1.TabIndex = 8
        Me.chkOptions1.Text = "Navigation anzeigen"
        '
        'chkOptions2
        '
        Me.chkOptions2.Checked = True
        Me.chkOptions2.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOptions2.Location = New System.Drawing.Point(8, 152)
        Me.chkOptions2.Name = "chkOptions2"
        Me.chkOptions2.Size = New System.Drawing.Size(224, 16)
        Me.chkOptions2.TabIndex = 9
        Me.chkOptions2.Text = "Navigation bei SIP anzeigen"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(707, 421)
        Me.Controls.Add(Me.ToolBar1)
        Me.Controls.Add(Me.PanelOptions)
        Me.Controls.Add(Me.PanelStats)
        Me.Controls.Add(Me.PanelSearch)
        Me.Controls.Add(Me.PanelInfo)
        Me.Controls.Add(Me.PanelOpen)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.PanelNav)
        Me.Controls.Add(Me.PanelUnits)
        Me.Controls.Add(Me.PanelNitrox)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.MainMenu1
        Me.Name = "Form1"
        Me.Text = "Diving Log 4.0"
        Me.TabControl1.ResumeLayout(False)
        Me.Tab1.ResumeLayout(False)
        Me.Tab2.ResumeLayout(False)
        Me.SigPanel.ResumeLayout(False)
        Me.Tab3.ResumeLayout(False)
        Me.Tab4.ResumeLayout(False)
        Me.PanelStats.ResumeLayout(False)
        Me.PanelSearch.ResumeLayout(False)
        Me.PanelInfo.ResumeLayout(False)
        Me.PanelOpen.ResumeLayout(False)
        Me.PanelOptions.ResumeLayout(False)
        Me.PanelUnits.ResumeLayout(False)
        Me.PanelNav.ResumeLayout(False)
        Me.PanelNitrox.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
End Namespace
