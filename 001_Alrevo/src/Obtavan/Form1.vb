' Declares the controls and helper objects of a Compact Framework main form that combines tab
' pages, a Resco AdvancedList and DetailView, menu items and several overlay panels, each with its
' own buttons, labels, text boxes and combo boxes. Most controls are declared WithEvents, so
' handlers elsewhere in the partial class can attach to them through Handles clauses. The
' constructor builds the base form, then runs the field initializers, then calls
' InitializeComponent. The form also holds one instance each of several helper classes, plus two
' Shared slots for a main form and a splash screen.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Resco.Controls.DetailView
Imports System.Data.SqlServerCe
Imports Resco.Controls.AdvancedList

Namespace Obtavan
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Vom Windows Form Designer generierter Code "

    ''' <summary>
    ''' Any code that needs a fully built form must run after InitializeComponent returns, because
    ''' the declared controls get their values there.
    ''' </summary>
    Public Sub New()
        ' VB runs the field initializers below right after this call, so Signature, the helper
        ' objects and formGraphics already exist before InitializeComponent runs.
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Overrides Form.Dispose(Boolean) only to pass the disposing flag to the base form; nothing
    ''' specific to this form is released here.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

	''' <summary>
	''' Being WithEvents, each of these controls can raise events into handlers declared with
	''' Handles anywhere in the partial class; Friend makes them reachable from other code in the
	''' same assembly.
	''' </summary>
	Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
	''' <summary>
	''' The four TabPage fields that follow are separate declarations; which page sits in this
	''' control is settled where the controls are added, not here.
	''' </summary>
	Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
	Friend WithEvents Tab1 As System.Windows.Forms.TabPage
	Friend WithEvents Tab2 As System.Windows.Forms.TabPage
	Friend WithEvents Tab3 As System.Windows.Forms.TabPage
	Friend WithEvents Tab4 As System.Windows.Forms.TabPage
	Friend WithEvents Picture1 As System.Windows.Forms.PictureBox
	''' <summary>
	''' A list control from the Resco AdvancedList library, kept beside the Resco DetailView on the
	''' next line.
	''' </summary>
	Friend WithEvents AdvList1 As Resco.Controls.AdvancedList.AdvancedList
	Friend WithEvents DetView1 As Resco.Controls.DetailView.DetailView
	Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
	Friend WithEvents Comments As System.Windows.Forms.TextBox
	Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
	''' <summary>
	''' Holds the Stat labels, the ButtonStats and StatCmd buttons, and the Stats2 DetailView
	''' declared further down.
	''' </summary>
	Friend WithEvents PanelStats As System.Windows.Forms.Panel
	Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents Label3 As System.Windows.Forms.Label
	Friend WithEvents Label4 As System.Windows.Forms.Label
	Friend WithEvents Label5 As System.Windows.Forms.Label
	Friend WithEvents Label6 As System.Windows.Forms.Label
	Friend WithEvents Label7 As System.Windows.Forms.Label
	Friend WithEvents Label8 As System.Windows.Forms.Label
	Friend WithEvents Label10 As System.Windows.Forms.Label
	Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem4 As System.Windows.Forms.MenuItem
	Friend WithEvents ButtonStats1 As System.Windows.Forms.Button
	Friend WithEvents ButtonStats2 As System.Windows.Forms.Button
	Friend WithEvents Stat1 As System.Windows.Forms.Label
	Friend WithEvents Stat2 As System.Windows.Forms.Label
	Friend WithEvents Stat3 As System.Windows.Forms.Label
	Friend WithEvents Stat4 As System.Windows.Forms.Label
	Friend WithEvents Stat5 As System.Windows.Forms.Label
	Friend WithEvents Stat6 As System.Windows.Forms.Label
	Friend WithEvents Stat7 As System.Windows.Forms.Label
	Friend WithEvents StatCmd2 As System.Windows.Forms.Button
	Friend WithEvents StatCmd3 As System.Windows.Forms.Button
	Friend WithEvents StatCmd4 As System.Windows.Forms.Button
	Friend WithEvents StatCmd1 As System.Windows.Forms.Button
	Friend WithEvents Label9 As System.Windows.Forms.Label
	Friend WithEvents Label11 As System.Windows.Forms.Label
	Friend WithEvents Label12 As System.Windows.Forms.Label
	Friend WithEvents Label13 As System.Windows.Forms.Label
	Friend WithEvents Label14 As System.Windows.Forms.Label
	Friend WithEvents Label15 As System.Windows.Forms.Label
	''' <summary>
	''' A second Resco DetailView, separate from DetView1.
	''' </summary>
	Friend WithEvents Stats2 As Resco.Controls.DetailView.DetailView
	Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
	Friend WithEvents Label17 As System.Windows.Forms.Label
	Friend WithEvents ButtonSearch2 As System.Windows.Forms.Button
	Friend WithEvents ButtonSearch1 As System.Windows.Forms.Button
	Friend WithEvents ButtonSearch3 As System.Windows.Forms.Button
	''' <summary>
	''' Groups the search inputs: Suchfeld and Suchart are combo boxes, Suchstring is a free-text
	''' box, and ButtonSearch1 to ButtonSearch3 are the actions.
	''' </summary>
	Friend WithEvents PanelSearch As System.Windows.Forms.Panel
	Friend WithEvents Label18 As System.Windows.Forms.Label
	Friend WithEvents Label19 As System.Windows.Forms.Label
	Friend WithEvents MenuItem5 As System.Windows.Forms.MenuItem
	Friend WithEvents LabelSearch1 As System.Windows.Forms.Label
	Friend WithEvents LabelSearch2 As System.Windows.Forms.Label
	Friend WithEvents Suchfeld As System.Windows.Forms.ComboBox
	Friend WithEvents Suchart As System.Windows.Forms.ComboBox
	Friend WithEvents MenuItem6 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem7 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem8 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem9 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem11 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem13 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem14 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem15 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem16 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem17 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem18 As System.Windows.Forms.MenuItem
	Friend WithEvents LabelSearch3 As System.Windows.Forms.Label
	Friend WithEvents Suchstring As System.Windows.Forms.TextBox
	Friend WithEvents MenuItem19 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem20 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem21 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem22 As System.Windows.Forms.MenuItem
	''' <summary>
	''' Carries the ButtonInfo buttons and the TextInfo1 and TextInfo2 text boxes.
	''' </summary>
	Friend WithEvents PanelInfo As System.Windows.Forms.Panel
	Friend WithEvents Label16 As System.Windows.Forms.Label
	Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
	Friend WithEvents ButtonInfo2 As System.Windows.Forms.Button
	Friend WithEvents Label20 As System.Windows.Forms.Label
	Friend WithEvents ButtonInfo1 As System.Windows.Forms.Button
	Friend WithEvents Label21 As System.Windows.Forms.Label
	Friend WithEvents Label22 As System.Windows.Forms.Label
	Friend WithEvents Label23 As System.Windows.Forms.Label
	Friend WithEvents Label24 As System.Windows.Forms.Label
	Friend WithEvents Label25 As System.Windows.Forms.Label
	Friend WithEvents Label26 As System.Windows.Forms.Label
	Friend WithEvents Label27 As System.Windows.Forms.Label
	Friend WithEvents TextInfo1 As System.Windows.Forms.TextBox
	Friend WithEvents TextInfo2 As System.Windows.Forms.TextBox
	''' <summary>
	''' PfadTxt is a TextBox control and is distinct from the Pfad string field declared below; the
	''' two are not linked by any shown code.
	''' </summary>
	Friend WithEvents PfadTxt As System.Windows.Forms.TextBox
	Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
	''' <summary>
	''' Pairs ButtonOpen1 with ListViewOpen; the four ColumnHeader fields above are declared as
	''' separate members.
	''' </summary>
	Friend WithEvents PanelOpen As System.Windows.Forms.Panel
	Friend WithEvents ButtonOpen1 As System.Windows.Forms.Button
	Friend WithEvents ListViewOpen As System.Windows.Forms.ListView
	''' <summary>
	''' A standard SaveFileDialog; its settings and use are made in code outside these declarations.
	''' </summary>
	Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
	Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem12 As System.Windows.Forms.MenuItem
	Friend WithEvents MenuItem23 As System.Windows.Forms.MenuItem
	''' <summary>
	''' The Windows CE soft input panel, declared WithEvents so a handler can react when the
	''' on-screen keyboard changes.
	''' </summary>
	Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel
	''' <summary>
	''' Holds ComboOptions1, ComboOptions2 and the ButtonOptions buttons.
	''' </summary>
	Friend WithEvents PanelOptions As System.Windows.Forms.Panel
	Friend WithEvents ButtonOptions2 As System.Windows.Forms.Button
	Friend WithEvents ButtonOptions1 As System.Windows.Forms.Button
	Friend WithEvents Label30 As System.Windows.Forms.Label
	Friend WithEvents ComboOptions1 As System.Windows.Forms.ComboBox
	Friend WithEvents Label31 As System.Windows.Forms.Label
	Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
	Friend WithEvents Label28 As System.Windows.Forms.Label
	Friend WithEvents ComboOptions2 As System.Windows.Forms.ComboBox
	''' <summary>
	''' Holds SigOK, SigNew and SigCancel; SigCancel is a PictureBox rather than a Button, so it
	''' offers picture-box events, not button events.
	''' </summary>
	Friend WithEvents SigPanel As System.Windows.Forms.Panel
	Friend WithEvents SigOK As System.Windows.Forms.Button
	Friend WithEvents SigNew As System.Windows.Forms.Button
	Friend WithEvents SigCancel As System.Windows.Forms.PictureBox
	''' <summary>
	''' Unit inputs: txtUnits1 and txtUnits2 are text boxes, cmbUnits1 to cmbUnits3 are combo boxes,
	''' lblUnits1 and lblUnits2 show text, and ButtonUnits1 to ButtonUnits3 are the actions.
	''' </summary>
	Friend WithEvents PanelUnits As System.Windows.Forms.Panel
	Friend WithEvents txtUnits1 As System.Windows.Forms.TextBox
	Friend WithEvents cmbUnits2 As System.Windows.Forms.ComboBox
	Friend WithEvents cmbUnits1 As System.Windows.Forms.ComboBox
	Friend WithEvents Label34 As System.Windows.Forms.Label
	Friend WithEvents PictureBox5 As System.Windows.Forms.PictureBox
	Friend WithEvents txtUnits2 As System.Windows.Forms.TextBox
	Friend WithEvents cmbUnits3 As System.Windows.Forms.ComboBox
	Friend WithEvents ButtonUnits3 As System.Windows.Forms.Button
	Friend WithEvents ButtonUnits2 As System.Windows.Forms.Button
	Friend WithEvents ButtonUnits1 As System.Windows.Forms.Button
	Friend WithEvents lblUnits1 As System.Windows.Forms.Label
	Friend WithEvents lblUnits2 As System.Windows.Forms.Label
	''' <summary>
	''' Four navigation buttons with no other declared controls in the group.
	''' </summary>
	Friend WithEvents PanelNav As System.Windows.Forms.Panel
	Friend WithEvents btnNav1 As System.Windows.Forms.Button
	Friend WithEvents btnNav2 As System.Windows.Forms.Button
	Friend WithEvents btnNav3 As System.Windows.Forms.Button
	Friend WithEvents btnNav4 As System.Windows.Forms.Button
	''' <summary>
	''' Text boxes txtNitrox3 to txtNitrox7 and buttons btnNitrox1 and btnNitrox2, with the labels
	''' declared after them.
	''' </summary>
	Friend WithEvents PanelNitrox As System.Windows.Forms.Panel
	Friend WithEvents txtNitrox7 As System.Windows.Forms.TextBox
	Friend WithEvents txtNitrox6 As System.Windows.Forms.TextBox
	Friend WithEvents txtNitrox5 As System.Windows.Forms.TextBox
	Friend WithEvents txtNitrox4 As System.Windows.Forms.TextBox
	Friend WithEvents txtNitrox3 As System.Windows.Forms.TextBox
	Friend WithEvents btnNitrox2 As System.Windows.Forms.Button
	Friend WithEvents btnNitrox1 As System.Windows.Forms.Button
	Friend WithEvents Label29 As System.Windows.Forms.Label
	Friend WithEvents PictureBox6 As System.Windows.Forms.PictureBox
	Friend WithEvents Label35 As System.Windows.Forms.Label
	Friend WithEvents Label33 As System.Windows.Forms.Label
	Friend WithEvents Label32 As System.Windows.Forms.Label
	Friend WithEvents Label46 As System.Windows.Forms.Label
	Friend WithEvents Label45 As System.Windows.Forms.Label
	Friend WithEvents Label44 As System.Windows.Forms.Label
	Friend WithEvents Label43 As System.Windows.Forms.Label
	Friend WithEvents Label40 As System.Windows.Forms.Label
	Friend WithEvents Label41 As System.Windows.Forms.Label
	Friend WithEvents Label42 As System.Windows.Forms.Label
	Friend WithEvents Label39 As System.Windows.Forms.Label
	Friend WithEvents Label38 As System.Windows.Forms.Label
#End Region

    ''' <summary>
    ''' Created once per form instance, before InitializeComponent runs; WithEvents lets handlers in
    ''' the partial class receive its events.
    ''' </summary>
    Private WithEvents Signature As New SignatureControl
    ''' <summary>
    ''' Logbook and UnitCalc are two separate Logbook instances, so state held in one is not seen
    ''' through the other.
    ''' </summary>
    Dim Logbook As New Logbook
    Dim UnitCalc As New Logbook
    ''' <summary>
    ''' Each helper below is built once, when the form is constructed, and lives as long as the
    ''' form.
    ''' </summary>
    Dim Profil As New ProfilZeichnen
    Dim Reg As New RegistryClass
    Dim CheckCode As New RegCode
    Dim lngDLL As New LanguageRes
    Dim Units As New ImperialConvert
    ''' <summary>
    ''' LogFile, Demo and Pfad begin as Nothing, False and Nothing until code elsewhere sets them.
    ''' </summary>
    Dim LogFile As String
    Dim Demo As Boolean
    Dim Pfad As String
    ''' <summary>
    ''' CreateGraphics runs during field initialization, after MyBase.New and before
    ''' InitializeComponent, so it works on the form's surface before the child controls are
    ''' created.
    ''' </summary>
    Dim formGraphics As System.Drawing.Graphics = Me.CreateGraphics

    ''' <summary>
    ''' Shared fields have one value for every Form1 instance, and Private keeps them reachable only
    ''' from Form1's own code.
    ''' </summary>
    Private Shared MainWindow As Form1
    ''' <summary>
    ''' Shares that single slot rule: one Splashscreen reference for the whole class, not one per
    ''' form.
    ''' </summary>
    Private Shared Splash As Splashscreen

End Class
End Namespace
