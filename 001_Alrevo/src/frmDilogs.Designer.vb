Namespace Alrevo
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmDilogs
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents tbbDives As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbbSites As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tbbOrganize As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents mnuSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectNone As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectInv As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tbbWebsite As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents mnuDLHome As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDLLogin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDLMaps As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PanSites As System.Windows.Forms.Panel
    Friend WithEvents PanInfo As System.Windows.Forms.Panel
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents cmbLang As System.Windows.Forms.ComboBox
    Friend WithEvents chkSavePW As System.Windows.Forms.CheckBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents tbbUsers As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbbEvents As System.Windows.Forms.ToolStripButton
    Friend WithEvents lblSearch As System.Windows.Forms.Label
    Friend WithEvents btnSiteSearch As System.Windows.Forms.Button
    Friend WithEvents CMenu1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents cmnuSearchNear As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuSearchNearRadius As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmbSiteSearch As System.Windows.Forms.ComboBox
    Friend WithEvents PanBottom As System.Windows.Forms.Panel
    Friend WithEvents txtDesc As System.Windows.Forms.TextBox
    Friend WithEvents PanUsers As System.Windows.Forms.Panel
    Friend WithEvents optAllUsers As System.Windows.Forms.RadioButton
    Friend WithEvents optBuddies As System.Windows.Forms.RadioButton
    Friend WithEvents mnuDLEvents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tbbImport As System.Windows.Forms.ToolStripButton
    Friend WithEvents tbbExport As System.Windows.Forms.ToolStripButton
    Friend WithEvents cmnuGoogleMaps As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuKMLOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuKMLSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabServer As System.Windows.Forms.TabPage
    Friend WithEvents Grid1 As System.Windows.Forms.DataGridView
    Friend WithEvents TabLocal As System.Windows.Forms.TabPage
    Friend WithEvents Grid2 As System.Windows.Forms.DataGridView
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents txtSearchUser As System.Windows.Forms.TextBox
    Friend WithEvents lblFilter As System.Windows.Forms.Label
    Friend WithEvents cmnuUserProfile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PanStart As System.Windows.Forms.Panel
    Friend WithEvents cmnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tmnuSearchNear As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmnuSearchNearRadius As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmnuGoogleMaps As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmnuUserProfile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tmnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lnkMySites As System.Windows.Forms.LinkLabel
    Friend WithEvents tmnuApply As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmnuApply As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tbbRefresh As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblCache As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lnkAddSite As System.Windows.Forms.LinkLabel
    Friend WithEvents PanUserInfo As System.Windows.Forms.Panel
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDLCreateUser As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDLDeleteUser As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lnkDilogs As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkLearnMore As System.Windows.Forms.LinkLabel
    Friend WithEvents PanRegister As System.Windows.Forms.Panel
    Friend WithEvents picCreateUser As System.Windows.Forms.PictureBox
    Friend WithEvents PanProfile As System.Windows.Forms.Panel
    Friend WithEvents btnLogin As System.Windows.Forms.Button
    Friend WithEvents picRefresh As System.Windows.Forms.PictureBox
    Friend WithEvents picLogin As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents picProfile As System.Windows.Forms.PictureBox
End Class
End Namespace
