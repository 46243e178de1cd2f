' Declares the main form of a Windows CE application. The form is a tab control whose pages carry
' panels for statistics, search, info, file opening, options, signature capture, units, navigation
' and the Nitrox fields, plus a menu and a toolbar. Alongside the designer controls it holds
' per-instance helper objects, namely two DBConn objects, the drawing, registry, language and
' unit-conversion helpers, and a few path and flag fields. It also holds two Shared slots that
' belong to the class rather than to any one form. Construction order matters: the base
' constructor runs first, then every instance field initializer in declaration order, then
' InitializeComponent.
Imports Alrevo.Logbook
Imports Resco.Controls.AdvancedList
Imports Resco.Controls.DetailView
Imports Resco.Controls
Imports Microsoft.WindowsCE.Forms

Namespace Alrevo
Partial Public Class Form1 : Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' This control is created while field initializers run, before InitializeComponent. It
    ''' therefore already exists when the constructor body starts. WithEvents lets Handles clauses
    ''' in this class receive its events, and assigning another control to the field moves those
    ''' handlers to the new instance.
    ''' </summary>
    Private WithEvents Signature As New SignatureControl

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' These are designer-managed control fields. Each stays Nothing until InitializeComponent
    ''' assigns it, so no field initializer further down may read any of them. Because they are
    ''' WithEvents, handlers declared with Handles bind to whatever control the field currently
    ''' holds.
    ''' </summary>
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents Tab1 As System.Windows.Forms.TabPage
    Friend WithEvents Tab2 As System.Windows.Forms.TabPage
    Friend WithEvents Tab3 As System.Windows.Forms.TabPage
    Friend WithEvents Tab4 As System.Windows.Forms.TabPage
    Friend WithEvents Picture1 As System.Windows.Forms.PictureBox
    Friend WithEvents AdvList1 As Resco.Controls.AdvancedList.AdvancedList
    Friend WithEvents DetView1 As Resco.Controls.DetailView.DetailView
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents Comments As System.Windows.Forms.TextBox
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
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
    Friend WithEvents Stats2 As Resco.Controls.DetailView.DetailView
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents ButtonSearch2 As System.Windows.Forms.Button
    Friend WithEvents ButtonSearch1 As System.Windows.Forms.Button
    Friend WithEvents ButtonSearch3 As System.Windows.Forms.Button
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
    Friend WithEvents PfadTxt As System.Windows.Forms.TextBox
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
    Friend WithEvents PanelOpen As System.Windows.Forms.Panel
    Friend WithEvents ButtonOpen1 As System.Windows.Forms.Button
    Friend WithEvents ListViewOpen As System.Windows.Forms.ListView
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents MenuItem10 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem12 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem23 As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' InputPanel wraps the Windows CE soft input panel. Since the field is WithEvents, its
    ''' EnabledChanged event can be handled to react when the on-screen keyboard opens or closes
    ''' over the form.
    ''' </summary>
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents PanelOptions As System.Windows.Forms.Panel
    Friend WithEvents ButtonOptions2 As System.Windows.Forms.Button
    Friend WithEvents ButtonOptions1 As System.Windows.Forms.Button
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents ComboOptions1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents ComboOptions2 As System.Windows.Forms.ComboBox
    Friend WithEvents SigPanel As System.Windows.Forms.Panel
    Friend WithEvents SigOK As System.Windows.Forms.Button
    Friend WithEvents SigNew As System.Windows.Forms.Button
    ''' <summary>
    ''' SigCancel is a PictureBox rather than a Button like SigOK and SigNew. Any cancel action
    ''' therefore depends on its Click event and gets no button focus or keyboard activation.
    ''' </summary>
    Friend WithEvents SigCancel As System.Windows.Forms.PictureBox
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
    Friend WithEvents PanelNav As System.Windows.Forms.Panel
    Friend WithEvents btnNav1 As System.Windows.Forms.Button
    Friend WithEvents btnNav2 As System.Windows.Forms.Button
    Friend WithEvents btnNav3 As System.Windows.Forms.Button
    Friend WithEvents btnNav4 As System.Windows.Forms.Button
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
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents MenuItem24 As System.Windows.Forms.MenuItem
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents ToolBar1 As System.Windows.Forms.ToolBar
    Friend WithEvents ToolBarButton1 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton2 As System.Windows.Forms.ToolBarButton
    Friend WithEvents ToolBarButton3 As System.Windows.Forms.ToolBarButton
    Friend WithEvents txtNitrox1 As System.Windows.Forms.ComboBox
    Friend WithEvents txtNitrox2 As System.Windows.Forms.ComboBox
    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList
    Friend WithEvents chkOptions2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkOptions1 As System.Windows.Forms.CheckBox
    Friend WithEvents lblNav As System.Windows.Forms.Label
#End Region

    ''' <summary>
    ''' LogDB and UnitCalc are two separate DBConn objects built during field initialization.
    ''' Per-instance state set on one, such as an open connection, is not seen through the other.
    ''' </summary>
    Private LogDB As New DBConn
    Private UnitCalc As New DBConn
    ''' <summary>
    ''' LogLists has no New clause, so it is Nothing until some method assigns it. Any member access
    ''' before that throws NullReferenceException.
    ''' </summary>
    Private LogLists As Alrevo.Logbook.Collections
    ''' <summary>
    ''' Profil, Reg, CheckCode, lngDLL and Units are each created once per form instance during
    ''' field initialization. They live as long as the form does.
    ''' </summary>
    Private Profil As New ProfilZeichnen
    Private Reg As New RegistryClass
    Private CheckCode As New RegCode
    Private lngDLL As New LanguageRes
    Private Units As New ImperialConvert

    ''' <summary>
    ''' LogFile and Pfad start as Nothing. VB's = operator treats Nothing as equal to "", but
    ''' calling a member such as Length on them throws until they are assigned.
    ''' </summary>
    Private LogFile As String
    ''' <summary>
    ''' Demo starts False, as every uninitialized Boolean field does, until some code sets it.
    ''' </summary>
    Private Demo As Boolean
    Private Pfad As String
    ''' <summary>
    ''' CreateGraphics runs as a field initializer, right after MyBase.New and before
    ''' InitializeComponent, so it binds to the form's window before any child controls are added.
    ''' The one Graphics object is then kept for the form's lifetime instead of being created per
    ''' paint.
    ''' </summary>
    Private formGraphics As System.Drawing.Graphics = Me.CreateGraphics()
    ''' <summary>
    ''' The explicit False matches the Boolean default, so DemoMsg and Demo both start False.
    ''' </summary>
    Private DemoMsg As Boolean = False
    ''' <summary>
    ''' Shared means one slot for the whole class, not one per form. A second Form1 instance sees
    ''' and can overwrite the same reference. It stays Nothing until something assigns it.
    ''' </summary>
    Private Shared MainWindow As Form1
    ''' <summary>
    ''' Splash is also Shared and explicitly starts as Nothing. Code reading it must check for
    ''' Nothing before use.
    ''' </summary>
    Private Shared Splash As Splashscreen = Nothing

    ''' <summary>
    ''' On New Form1(), the steps run in this order: MyBase.New, then the instance initializers in
    ''' declaration order (Signature, LogDB, UnitCalc, Profil, Reg, CheckCode, lngDLL, Units,
    ''' formGraphics, DemoMsg), then InitializeComponent. The Shared fields are not set here; they
    ''' are initialized once for the class.
    ''' </summary>
    Public Sub New()
        ' MyBase.New must be the first statement. VB runs the instance field initializers
        ' immediately after it returns, before the next line.
        MyBase.New()
        InitializeComponent()
    End Sub

#Region "Windows CE Designer Generierter Code"

    ''' <summary>
    ''' This override only forwards the flag to the base form, which releases the window and its
    ''' child controls. The flag is True when reached through Dispose() and False when reached from
    ''' the finalizer.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
End Namespace
