Imports System.Windows.Media.Animation
Imports System.Windows.Ink
Imports System.Windows.Markup
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports System.Windows.Forms
Imports System.Windows.Controls.Primitives
Imports DevExpress.Export
Imports DevExpress.XtraExport
Imports DevExpress.Mvvm.UI
Imports DevExpress.Xpf.Core
Imports DevExpress.Printing.Preview
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting.Control
Imports DevExpress.Xpf.DocumentViewer
Imports System.Printing
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.Grid
Imports System.Data.SQLite
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.Gauges
Imports System.Windows

Namespace Alrevo
Partial Public Class LogbookWindow
    Inherits DXRibbonWindow

    ''' <summary>
    ''' Every field here is declared WithEvents, which is what lets a Handles clause in any part of
    ''' LogbookWindow name it. Assigning a new object to such a field moves those handlers from the
    ''' old object to the new one. Assigning Nothing detaches them. So a control replaced at run
    ''' time keeps its handlers only if the new instance goes into the same field. Because the
    ''' fields are Friend, any code in the assembly can make that assignment. Renaming a field
    ''' breaks every Handles clause that names it. frmLogbook itself holds a LogbookWindow of its
    ''' own: a Handles frmLogbook clause listens to whatever window is stored in this field, not to
    ''' Me, and to nothing while it is Nothing.
    ''' </summary>
    Friend WithEvents frmLogbook As LogbookWindow
    ''' <summary>
    ''' The four navigation buttons are separate BarButtonItem instances, each raising its own
    ''' ItemClick. The event arguments carry the clicked item in e.Item. One handler whose Handles
    ''' clause lists all four fields can therefore tell them apart by comparing e.Item with each
    ''' field.
    ''' </summary>
    Friend WithEvents tbbDiveFirst As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbDivePrevious As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbDiveNext As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbDiveLast As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' LayoutCtrl is a DevExpress LayoutControl. It arranges LayoutGroup and LayoutItem elements
    ''' and sizes them itself, so the position and width of an editor inside it are set through its
    ''' group and item rather than on the editor.
    ''' </summary>
    Friend WithEvents LayoutCtrl As DevExpress.Xpf.LayoutControl.LayoutControl
    ''' <summary>
    ''' A LayoutItem shows a label next to one content element. The caption comes from the item's
    ''' Label, not from the editor. Hiding or collapsing the item removes label and editor together.
    ''' </summary>
    Friend WithEvents liExittime As DevExpress.Xpf.LayoutControl.LayoutItem
    ''' <summary>
    ''' WPF control types are written out in full because System.Windows.Forms is imported at the
    ''' top of this file. That namespace also defines TextBox, ComboBox, ListBox, Label,
    ''' ContextMenu, MenuItem, RichTextBox and ListView, so a short name could bind to the Windows
    ''' Forms type or be ambiguous.
    ''' </summary>
    Friend WithEvents txtExittime As System.Windows.Controls.TextBox
    ''' <summary>
    ''' These text fields are plain WPF TextBox controls, which accept any characters. Any figure
    ''' read from them has to be parsed and can fail to parse. TextChanged is raised when code
    ''' assigns Text as well as when the user types, so filling the form from code runs the same
    ''' handlers.
    ''' </summary>
    Friend WithEvents liCumDivetime As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtCumDivetime As System.Windows.Controls.TextBox
    Friend WithEvents liConsumption As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtConsumption As System.Windows.Controls.TextBox
    Friend WithEvents liSAC As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtSAC As System.Windows.Controls.TextBox
    Friend WithEvents liPresW As DevExpress.Xpf.LayoutControl.LayoutItem
    ''' <summary>
    ''' The cmb prefix does not fix the type. cmbPresW is an application EditableComboBox,
    ''' cmbPGStart and cmbPGEnd below are plain WPF ComboBox controls, and cmbDivedate is a
    ''' DevExpress DateEdit. Code that reads or sets one of these fields has to use the members and
    ''' events of its declared type.
    ''' </summary>
    Friend WithEvents cmbPresW As Alrevo.Controls.EditableComboBox
    Friend WithEvents liO2 As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbO2 As Alrevo.Controls.EditableComboBox
    Friend WithEvents liHe As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbHe As Alrevo.Controls.EditableComboBox
    Friend WithEvents liMinPPO2 As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbMinPPO2 As Alrevo.Controls.EditableComboBox
    Friend WithEvents liMaxPPO2 As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbMaxPPO2 As Alrevo.Controls.EditableComboBox
    Friend WithEvents liPGStart As DevExpress.Xpf.LayoutControl.LayoutItem
    ''' <summary>
    ''' A plain WPF ComboBox has IsEditable False unless changed, so the user can only pick one of
    ''' its items. With nothing picked, SelectedIndex is -1 and SelectedItem is Nothing, and readers
    ''' must allow for that. SelectionChanged fires for selections made by code as well as by the
    ''' user.
    ''' </summary>
    Friend WithEvents cmbPGStart As System.Windows.Controls.ComboBox
    Friend WithEvents liPGEnd As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbPGEnd As System.Windows.Controls.ComboBox
    Friend WithEvents liCNS As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtCNS As System.Windows.Controls.TextBox
    Friend WithEvents liDesaturationTime As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtDesaturationTime As System.Windows.Controls.TextBox
    Friend WithEvents liNoFlyTime As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtNoFlyTime As System.Windows.Controls.TextBox
    Friend WithEvents liScrubberTime As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtScrubberTime As System.Windows.Controls.TextBox
    Friend WithEvents liGasDetails As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtGasDetails As System.Windows.Controls.TextBox
    Friend WithEvents liDecoDetails As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtDecoDetails As System.Windows.Controls.TextBox
    Friend WithEvents liRepNumber As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtRepNumber As System.Windows.Controls.TextBox
    Friend WithEvents liDepthAvg As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtDepthAvg As System.Windows.Controls.TextBox
    Friend WithEvents tabSignature As DevExpress.Xpf.LayoutControl.LayoutGroup
    ''' <summary>
    ''' Signature1, Signature2 and Signature3 are three separate instances of one control type. A
    ''' Handles clause covers only the fields it names, so a handler meant for all three has to list
    ''' each one.
    ''' </summary>
    Friend WithEvents Signature1 As Alrevo.Controls.Signature
    Friend WithEvents CompassGauge As Alrevo.Controls.CompassGaugeControl
    Friend WithEvents imgStamp As Alrevo.Controls.ImagePanel1
    ''' <summary>
    ''' A Viewbox scales its single child to fit the space it is given. Sizes and mouse positions
    ''' read relative to that child are in the child's own unscaled units, not in window pixels.
    ''' </summary>
    Friend WithEvents DiveComputerBox As System.Windows.Controls.Viewbox
    ''' <summary>
    ''' A ContextMenu opens in its own popup window, outside this window's visual tree. Its
    ''' PlacementTarget gives the element it was opened on, which lets a handler learn where the
    ''' menu was invoked.
    ''' </summary>
    Friend WithEvents cMenuDiveComputer As System.Windows.Controls.ContextMenu
    Friend WithEvents cmnuComputerOpen As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuComputerRestore As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuComputerDownload As System.Windows.Controls.MenuItem
    Friend WithEvents DiveComputer As Alrevo.Controls.DiveComputer
    ''' <summary>
    ''' Profile4 and Profile5 are declared apart from Profile1 to Profile3 but have the same chart
    ''' type. A handler meant for every chart has to name these two as well.
    ''' </summary>
    Friend WithEvents Profile4 As Alrevo.Controls.Profile
    Friend WithEvents Profile5 As Alrevo.Controls.Profile
    Friend WithEvents tabMap As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liMapControl As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cMenuMap As System.Windows.Controls.ContextMenu
    Friend WithEvents cmnuMapAdd As System.Windows.Controls.MenuItem
    ''' <summary>
    ''' The seven provider MenuItems are independent of one another. A WPF MenuItem with IsCheckable
    ''' set toggles only its own IsChecked and never clears its siblings. Keeping a single provider
    ''' marked needs code that unchecks the other six.
    ''' </summary>
    Friend WithEvents cmnuMapProviderOSM As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMapProviderBingStr As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMapProviderBingSat As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMapProviderBingHyb As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMapProviderGoogleStr As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMapProviderGoogleSat As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMapProviderGoogleHyb As System.Windows.Controls.MenuItem
    Friend WithEvents tabTank As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liTank As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents lstTank As Alrevo.Controls.TankPanel
    Friend WithEvents liSupplyType As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbSupplyType As System.Windows.Controls.ComboBox
    ''' <summary>
    ''' lstDives is a WPF ListView. SelectedItem is Nothing and SelectedIndex is -1 when no row is
    ''' chosen. SelectionChanged is raised whenever the selection changes, including when code sets
    ''' it or the selected item leaves the list. A handler here has to expect to run during reloads
    ''' and with nothing selected.
    ''' </summary>
    Friend WithEvents lstDives As System.Windows.Controls.ListView
    ''' <summary>
    ''' A WPF GridView only takes effect as the View of a ListView. The column set, order and widths
    ''' live in its Columns collection, so column changes go through grdDives.Columns rather than
    ''' through lstDives.
    ''' </summary>
    Friend WithEvents grdDives As System.Windows.Controls.GridView
    ''' <summary>
    ''' These dive-list entries are separate MenuItem objects, each with its own Click. A context
    ''' menu can be opened over an empty part of the list, so a command that acts on the chosen dive
    ''' has to check lstDives for a selection itself.
    ''' </summary>
    Friend WithEvents cmnuInsertDive As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuDeleteDive As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuCopyDive As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMergeDive As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuRefresh As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuListColumns As System.Windows.Controls.MenuItem
    ''' <summary>
    ''' A DevExpress LayoutGroup can show its children as a plain group, a bordered box or a set of
    ''' tabs, depending on its View. The fields named tab... in this class are LayoutGroup objects
    ''' too. Showing, hiding or reordering one goes through the LayoutGroup, not through a tab
    ''' control.
    ''' </summary>
    Friend WithEvents tabgMain As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents tabLogbook As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents LogbookGroup1 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liNumber As DevExpress.Xpf.LayoutControl.LayoutItem
    ''' <summary>
    ''' txtNumber holds text. Comparing or sorting its values as strings puts "10" before "9", so
    ''' any numeric use has to parse the text first.
    ''' </summary>
    Friend WithEvents txtNumber As System.Windows.Controls.TextBox
    Friend WithEvents liDivedate As DevExpress.Xpf.LayoutControl.LayoutItem
    ''' <summary>
    ''' DateEdit keeps its value in EditValue, which is typed Object and is Nothing while the field
    ''' is empty. Check it for Nothing before reading it as a date.
    ''' </summary>
    Friend WithEvents cmbDivedate As DevExpress.Xpf.Editors.DateEdit
    Friend WithEvents liEntrytime As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtEntrytime As System.Windows.Controls.TextBox
    Friend WithEvents liDivetime As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtDivetime As System.Windows.Controls.TextBox
    Friend WithEvents liDepth As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtDepth As System.Windows.Controls.TextBox
    Friend WithEvents LogbookGroup2 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liCountry As DevExpress.Xpf.LayoutControl.LayoutItem
    ''' <summary>
    ''' cmbCountry, cmbCity, cmbPlace and cmbBuddy share the application ComboBoxPanel type. They
    ''' are separate instances with separate events, and a Handles clause on one does not reach the
    ''' others.
    ''' </summary>
    Friend WithEvents cmbCountry As Alrevo.Controls.ComboBoxPanel
    Friend WithEvents liCity As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbCity As Alrevo.Controls.ComboBoxPanel
    Friend WithEvents LogbookGroup3 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liPlace As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbPlace As Alrevo.Controls.ComboBoxPanel
    Friend WithEvents liBuddy As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbBuddy As Alrevo.Controls.ComboBoxPanel
    Friend WithEvents LogbookGroup4 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liTanktype As DevExpress.Xpf.LayoutControl.LayoutItem
    ''' <summary>
    ''' cmbTanktype is a plain WPF ComboBox, while cmbTanksize next to it is a TanksizePanel. The
    ''' two are read and set through different members.
    ''' </summary>
    Friend WithEvents cmbTanktype As System.Windows.Controls.ComboBox
    Friend WithEvents liTanksize As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbTanksize As Alrevo.Controls.TanksizePanel
    Friend WithEvents liWeather As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbWeather As Alrevo.Controls.EditableComboBox
    Friend WithEvents liWeight As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbWeight As Alrevo.Controls.EditableComboBox
    Friend WithEvents LogbookGroup5 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liPresS As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbPresS As Alrevo.Controls.EditableComboBox
    Friend WithEvents liPresE As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbPresE As Alrevo.Controls.EditableComboBox
    Friend WithEvents liDivesuit As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbDivesuit As Alrevo.Controls.EditableComboBox
    Friend WithEvents liAirtemp As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtAirtemp As System.Windows.Controls.TextBox
    Friend WithEvents LogbookGroup6 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liDeco As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbDeco As System.Windows.Controls.ComboBox
    Friend WithEvents liVisibility As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbVisibility As System.Windows.Controls.ComboBox
    Friend WithEvents liAltitude As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbAltitude As Alrevo.Controls.EditableComboBox
    Friend WithEvents liWatertemp As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtWatertemp As System.Windows.Controls.TextBox
    Friend WithEvents LogbookGroup7 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liRep As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbRep As System.Windows.Controls.ComboBox
    Friend WithEvents liWater As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbWater As System.Windows.Controls.ComboBox
    Friend WithEvents liComputer As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbComputer As Alrevo.Controls.EditableComboBox
    Friend WithEvents liEntry As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbEntry As System.Windows.Controls.ComboBox
    Friend WithEvents tabComments As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liComments As DevExpress.Xpf.LayoutControl.LayoutItem
    ''' <summary>
    ''' The RichTextBox keeps its content as a FlowDocument, not a string. Moving the comments
    ''' between it and txtCommentsText needs an explicit conversion, and going to the plain box
    ''' drops all formatting.
    ''' </summary>
    Friend WithEvents txtCommentsRTF As System.Windows.Controls.RichTextBox
    ''' <summary>
    ''' txtCommentsText is a plain TextBox. Unless AcceptsReturn is set to True, Enter does not add
    ''' a line break in it. Its Text holds characters only, so rich content passed through it comes
    ''' back to txtCommentsRTF unformatted.
    ''' </summary>
    Friend WithEvents txtCommentsText As System.Windows.Controls.TextBox
    Friend WithEvents tabPhotos As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents PhotoGroup1 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liPhotoDropdown As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbPhotoDropdown As System.Windows.Controls.ComboBox
    Friend WithEvents liPhotoDesc As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtPhotoDesc As System.Windows.Controls.TextBox
    Friend WithEvents liPhotoExif As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtPhotoExif As Alrevo.Controls.TextBoxPanel
    Friend WithEvents liPhoto As DevExpress.Xpf.LayoutControl.LayoutItem
    ''' <summary>
    ''' A WPF Image draws its Source with Stretch set to Uniform unless changed. A photo therefore
    ''' keeps its aspect ratio and can leave empty bands beside or above it.
    ''' </summary>
    Friend WithEvents imgPhoto As System.Windows.Controls.Image
    Friend WithEvents liPhotoThumbs As DevExpress.Xpf.LayoutControl.LayoutItem
    ''' <summary>
    ''' lstPhotoThumbs is a WPF ListBox. With no thumbnail chosen, SelectedIndex is -1.
    ''' SelectionChanged also fires when code changes the selection or clears the items.
    ''' </summary>
    Friend WithEvents lstPhotoThumbs As System.Windows.Controls.ListBox
    ''' <summary>
    ''' A MenuItem's Click is a routed event that bubbles up to its parent MenuItem. A Handles
    ''' clause on an entry that has sub-entries also runs for clicks on those sub-entries. Comparing
    ''' e.OriginalSource with the field tells whose click it was.
    ''' </summary>
    Friend WithEvents cmnuPhotoOpen As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuPhotoAdd As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuPhotoAddURL As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuPhotoRemove As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuPhotoDateTime As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuPhotoSubAdd As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuPhotoSubRemove As System.Windows.Controls.MenuItem
    Friend WithEvents tabAdditional As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents AdditionalGroup1 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents AdditionalGroup2 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liSurfint As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents txtSurfint As Alrevo.Controls.SurfIntPanel
    Friend WithEvents liShop As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbShop As Alrevo.Controls.ComboBoxPanel
    Friend WithEvents liTrip As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbTrip As Alrevo.Controls.ComboBoxPanel
    Friend WithEvents liDivemaster As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbDivemaster As Alrevo.Controls.EditableComboBox
    Friend WithEvents liBoat As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbBoat As Alrevo.Controls.EditableComboBox
    Friend WithEvents AdditionalGroup3 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liRating As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents ratRating As Alrevo.Controls.Rating
    Friend WithEvents liSurface As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbSurface As Alrevo.Controls.EditableComboBox
    Friend WithEvents liUWCurrent As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbUWCurrent As Alrevo.Controls.EditableComboBox
    Friend WithEvents liVisHor As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbVisHor As Alrevo.Controls.EditableComboBox
    Friend WithEvents liVisVer As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents cmbVisVer As Alrevo.Controls.EditableComboBox
    Friend WithEvents AdditionalGroup4 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents tabDivetype As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liDivetype As DevExpress.Xpf.LayoutControl.LayoutItem
    ''' <summary>
    ''' The lst prefix here does not mean a ListBox. lstDivetype, lstFish, lstEquipment and
    ''' lstUserdefined each have their own application panel type, as do lstTank and lstProfileData.
    ''' Each is handled through that type's own members.
    ''' </summary>
    Friend WithEvents lstDivetype As Alrevo.Controls.DivetypePanel
    Friend WithEvents tabFish As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liFish As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents lstFish As Alrevo.Controls.FishPanel
    Friend WithEvents tabEquipment As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liEquipment As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents lstEquipment As Alrevo.Controls.EquipmentPanel
    Friend WithEvents tabUserdefined As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liUserdefined As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents lstUserdefined As Alrevo.Controls.UserdefinedPanel
    Friend WithEvents tabProfile As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents ProfileGroup1 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents ProfileGroup2 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents panProfileInfo As Alrevo.Controls.ProfileInfoPanel
    ''' <summary>
    ''' Profile1 to Profile5 are separate instances of the same chart control. A Handles clause
    ''' names fields, not types, so a handler meant for every chart has to list each field.
    ''' </summary>
    Friend WithEvents Profile1 As Alrevo.Controls.Profile
    Friend WithEvents Profile2 As Alrevo.Controls.Profile
    Friend WithEvents Profile3 As Alrevo.Controls.Profile
    Friend WithEvents ProfileGroup3 As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents PressureGauge As Alrevo.Controls.PressureGaugeControl
    Friend WithEvents DepthGauge As Alrevo.Controls.DepthGaugeControl
    Friend WithEvents EmptyGaugePanel As DevExpress.Xpf.LayoutControl.LayoutItemPanel
    Friend WithEvents tabProfileData As DevExpress.Xpf.LayoutControl.LayoutGroup
    Friend WithEvents liProfileData As DevExpress.Xpf.LayoutControl.LayoutItem
    Friend WithEvents lstProfileData As Alrevo.Controls.ProfileDataPanel
    ''' <summary>
    ''' Ribbon is the DevExpress RibbonControl. It holds RibbonPage objects, each page holds
    ''' RibbonPageGroup objects, and each group holds bar items. Moving a button to another group
    ''' changes where it shows, but its field and its Handles clauses stay the same.
    ''' </summary>
    Friend WithEvents Ribbon As DevExpress.Xpf.Ribbon.RibbonControl
    Friend WithEvents tbbOpen As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbPrint As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' A BarSplitButtonItem raises ItemClick only for its main part. Each entry in its drop-down is
    ''' a separate item with its own events and handlers.
    ''' </summary>
    Friend WithEvents tbbDetails As DevExpress.Xpf.Bars.BarSplitButtonItem
    ''' <summary>
    ''' mnuDetails is a DevExpress PopupMenu, which shows bar items as a drop-down list. The items
    ''' it holds keep their own fields and their own ItemClick handlers.
    ''' </summary>
    Friend WithEvents mnuDetails As DevExpress.Xpf.Bars.PopupMenu
    Friend WithEvents tbbMap As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbStatistics As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbDownload As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbImport As DevExpress.Xpf.Bars.BarSplitButtonItem
    Friend WithEvents mnuImport As DevExpress.Xpf.Bars.PopupMenu
    Friend WithEvents tbbSettings As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbClose As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' lblHistory is a WPF Label. Unlike a TextBlock, a Label can show an access key marked with an
    ''' underscore and move focus to its Target when that key is pressed. An underscore meant to be
    ''' shown as text has to be doubled, so "a__b" displays as "a_b".
    ''' </summary>
    Friend WithEvents lblHistory As System.Windows.Controls.Label
    Friend WithEvents lstHistory As System.Windows.Controls.ListBox
    Friend WithEvents RibbonHomeTab As DevExpress.Xpf.Ribbon.RibbonPage
    Friend WithEvents RibbonHomeGroup1 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbDiveJump As DevExpress.Xpf.Bars.BarSplitButtonItem
    ''' <summary>
    ''' txtJump is a DevExpress TextEdit. It exposes both Text, a String, and EditValue, which is
    ''' typed Object and can be Nothing. A number typed here has to be parsed, and input that does
    ''' not parse must be handled before use.
    ''' </summary>
    Friend WithEvents txtJump As DevExpress.Xpf.Editors.TextEdit
    ''' <summary>
    ''' A WrapPanel lays out its children in a row and starts a new row when the width runs out. The
    ''' number of rows depends on the space the panel gets, not only on how many children it has.
    ''' </summary>
    Friend WithEvents panJump As System.Windows.Controls.WrapPanel
    Friend WithEvents tbbDiveRefresh As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonHomeGroup2 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbDiveNew As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbDiveSave As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' IsChecked on a BarCheckItem is a nullable Boolean, so it can be Nothing as well as True or
    ''' False. This applies to every BarCheckItem below.
    ''' </summary>
    Friend WithEvents tbbDiveAutoSave As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbDiveCopy As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbDiveDelete As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbDiveSort As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbDiveTimezone As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonHomeGroup3 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbTemplateSave As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbTemplateApply As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' BarEditItem values come from EditValue, which is typed Object and is Nothing until a value
    ''' is set. Readers have to test for Nothing and convert before use. The same holds for the
    ''' search items that follow.
    ''' </summary>
    Friend WithEvents cmbTemplates As DevExpress.Xpf.Bars.BarEditItem
    Friend WithEvents RibbonHomeGroup4 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents cmbSearchField As DevExpress.Xpf.Bars.BarEditItem
    Friend WithEvents cmbSearchParameter As DevExpress.Xpf.Bars.BarEditItem
    Friend WithEvents txtSearchValue As DevExpress.Xpf.Bars.BarEditItem
    Friend WithEvents tbbFilter As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonCommentsTab As DevExpress.Xpf.Ribbon.RibbonPage
    Friend WithEvents RibbonCommentsGroup1 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbCommentsOpen As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbCommentsSave As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbCommentsPrint As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' Both comment boxes derive from TextBoxBase. That class provides Undo, Redo, Cut, Copy, Paste
    ''' and SelectAll, plus CanUndo and CanRedo to report whether a step is available. Each box
    ''' keeps its own undo stack, so these commands have to go to the box being edited.
    ''' </summary>
    Friend WithEvents tbbCommentsUndo As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbCommentsRedo As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' In WPF, spelling checking is switched on per TextBoxBase through SpellCheck.IsEnabled. A
    ''' setting meant for both comment boxes has to be applied to each of them.
    ''' </summary>
    Friend WithEvents tbbCommentsSpellCheck As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents RibbonCommentsGroup2 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbCommentsPaste As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbCommentsCut As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbCommentsCopy As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbCommentsSelectAll As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' RibbonCommentsGroup6 is declared between groups 2 and 3, but the order of these field
    ''' declarations has no effect on the ribbon. The order on screen comes from where each group
    ''' sits in its page's collection.
    ''' </summary>
    Friend WithEvents RibbonCommentsGroup6 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbCommentsRTFText As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents RibbonCommentsGroup3 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    ''' <summary>
    ''' WPF measures FontSize in device-independent units of 1/96 inch, while type sizes are usually
    ''' given in points of 1/72 inch. A size in points must be multiplied by 96/72 before use, so 12
    ''' pt becomes 16 and 9 pt becomes 12. Like the other BarEditItem fields, its value is read from
    ''' EditValue.
    ''' </summary>
    Friend WithEvents cmbFontsize As DevExpress.Xpf.Bars.BarEditItem
    Friend WithEvents cmbFontfamily As DevExpress.Xpf.Bars.BarEditItem
    Friend WithEvents tbbFontIncrease As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbFontDecrease As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' In a RichTextBox, asking the selection for a formatting property returns
    ''' DependencyProperty.UnsetValue when the selected text mixes values, for example part bold and
    ''' part normal. Code that sets these style items from the selection has to handle that third
    ''' case besides the two plain values.
    ''' </summary>
    Friend WithEvents tbbFontBold As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbFontItalic As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbFontUnderline As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbFontStrikethrough As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbFontSubscript As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbFontSuperscript As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbFontColor As DevExpress.Xpf.Bars.BarSplitButtonItem
    ''' <summary>
    ''' FontColor and FontBackcolor are DevExpress ColorEdit editors and are separate objects from
    ''' the split buttons beside them. The split buttons raise ItemClick, while a newly chosen
    ''' colour is reported by the editor through EditValueChanged.
    ''' </summary>
    Friend WithEvents FontColor As DevExpress.Xpf.Editors.ColorEdit
    Friend WithEvents tbbFontBackcolor As DevExpress.Xpf.Bars.BarSplitButtonItem
    Friend WithEvents FontBackcolor As DevExpress.Xpf.Editors.ColorEdit
    Friend WithEvents RibbonCommentsGroup4 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbFontIndentDec As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbFontIndentInc As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbFontBullets As DevExpress.Xpf.Bars.BarCheckItem
    ''' <summary>
    ''' The three alignment items are separate BarCheckItem objects. BarCheckItems act as one
    ''' exclusive set only when they share a GroupIndex. Without that, checking one leaves the
    ''' others checked, and code has to keep the shown state consistent.
    ''' </summary>
    Friend WithEvents tbbFontAlignLeft As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbFontAlignCenter As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbFontAlignRight As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents RibbonCommentsGroup5 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbCommentsInsertImage As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbCommentsInsertDate As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' tbbCommentsInsertLink is a split button. Inserting a URL, an e-mail address or a file uses
    ''' three separate BarButtonItem fields, each with its own ItemClick.
    ''' </summary>
    Friend WithEvents tbbCommentsInsertLink As DevExpress.Xpf.Bars.BarSplitButtonItem
    Friend WithEvents tbbCommentsInsertURL As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbCommentsInsertEmail As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbCommentsInsertFile As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonPhotoTab As DevExpress.Xpf.Ribbon.RibbonPage
    Friend WithEvents RibbonPhotoGroup1 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbPhotoAdd As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbPhotoAddURL As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbPhotoRemove As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbPhotoManager As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbPhotoRemoveAll As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbPhotoPrint As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonPhotoGroup2 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    ''' <summary>
    ''' As with the dive navigation buttons, one handler can serve all four photo buttons by
    ''' checking e.Item against each field.
    ''' </summary>
    Friend WithEvents tbbPhotoFirst As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbPhotoPrevious As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbPhotoNext As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbPhotoLast As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonPhotoGroup3 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbShareDive As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbPhotoOpen As DevExpress.Xpf.Bars.BarSplitButtonItem
    Friend WithEvents tbbPhotoOpenImageViewer As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbPhotoOpenDefault As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbPhotoOpenFolder As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbPhotoSlideshow As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonProfileTab As DevExpress.Xpf.Ribbon.RibbonPage
    Friend WithEvents RibbonProfileGroup1 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbProfileDataExport As DevExpress.Xpf.Bars.BarSplitButtonItem
    Friend WithEvents tbbProfileToClipboard As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileToText As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileToCSV As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileToExcel As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileToPrint As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileGraphicExport As DevExpress.Xpf.Bars.BarSplitButtonItem
    Friend WithEvents tbbProfileGToClipboard As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileGToImage As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileGToPrint As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileDataImport As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonProfileGroup2 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbProfileCopy As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfilePaste As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonProfileGroup3 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    ''' <summary>
    ''' These profile display options are independent BarCheckItem objects. CheckedChanged is raised
    ''' whenever IsChecked changes, also when code sets it, so loading saved options from code runs
    ''' the same handlers as user clicks. Setting all eleven items in this block from code raises up
    ''' to eleven events, one per item changed.
    ''' </summary>
    Friend WithEvents tbbProfileCrosshair As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileAverage As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileGrid As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileCursor As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileCursorAuto As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileDeco As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileLabels As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileMeasure As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileGasColors As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfilePhotos As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileFill As DevExpress.Xpf.Bars.BarCheckItem
    ''' <summary>
    ''' tbbProfile2 and tbbProfileStatus are split buttons, and popProfile2 and popProfile3 are
    ''' PopupMenu objects. The check items declared after each are independent fields, and nothing
    ''' in their declarations limits how many can be checked at once.
    ''' </summary>
    Friend WithEvents tbbProfile2 As DevExpress.Xpf.Bars.BarSplitButtonItem
    Friend WithEvents popProfile2 As DevExpress.Xpf.Bars.PopupMenu
    Friend WithEvents tbbProfileDepth As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileAscentRate As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileTemperature As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileTank1 As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileTank2 As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileTank3 As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileTankComb As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileTankCalc As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileSAC As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileRBT As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileHeartRate As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileppO2 As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileDecoTime As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileOTU As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileCNS As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileStatus As DevExpress.Xpf.Bars.BarSplitButtonItem
    Friend WithEvents popProfile3 As DevExpress.Xpf.Bars.PopupMenu
    Friend WithEvents tbbProfileWarning As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbProfileGas As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbDecoCalc As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileCompare As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonProfileGroup4 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbProfileTank As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileEditor As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileBookmark As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileInterval As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileGasReset As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileGasSwitch As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileDelete As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileMerge As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbProfileSplit As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents RibbonLayoutTab As DevExpress.Xpf.Ribbon.RibbonPage
    Friend WithEvents RibbonLayoutGroup1 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbLayoutOpen As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbLayoutSave As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbLayoutSpace As DevExpress.Xpf.Ribbon.RibbonSpacingSelectorItem
    Friend WithEvents RibbonLayoutGroup2 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    Friend WithEvents tbbLayoutListColums As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbLayoutCustomize As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbLayoutRestore As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' These are bar edit items, not BarCheckItem entries. Their state is read from EditValue,
    ''' which can be Nothing, because they have no IsChecked property.
    ''' </summary>
    Friend WithEvents chkLayoutSizingHor As DevExpress.Xpf.Bars.BarEditItem
    Friend WithEvents chkLayoutSizingVer As DevExpress.Xpf.Bars.BarEditItem
    Friend WithEvents tbbLayoutLabel As DevExpress.Xpf.Bars.BarSplitButtonItem
    ''' <summary>
    ''' tbbLayoutLabelTop and tbbLayoutLabelLeft, like the three group-style items below them, are
    ''' BarCheckItem objects. They behave as alternatives only through a shared GroupIndex or
    ''' through code that clears the other items.
    ''' </summary>
    Friend WithEvents tbbLayoutLabelTop As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbLayoutLabelLeft As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbLayoutGroup As DevExpress.Xpf.Bars.BarSplitButtonItem
    Friend WithEvents tbbLayoutGroupNone As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbLayoutGroupBox As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents tbbLayoutGroupTab As DevExpress.Xpf.Bars.BarCheckItem
    Friend WithEvents RibbonLayoutGroup3 As DevExpress.Xpf.Ribbon.RibbonPageGroup
    ''' <summary>
    ''' LayoutItems is a GalleryItemGroup. It holds GalleryItem entries in its Items collection, so
    ''' adding, removing or refreshing entries means changing that collection. The group is shown
    ''' only as part of a Gallery.
    ''' </summary>
    Friend WithEvents LayoutItems As DevExpress.Xpf.Bars.GalleryItemGroup
    Friend WithEvents tbbLayoutRefresh As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbLayoutFolder As DevExpress.Xpf.Bars.BarButtonItem
    Friend WithEvents tbbLayoutDownload As DevExpress.Xpf.Bars.BarButtonItem
    ''' <summary>
    ''' A WPF Popup stays open until IsOpen is set to False, because StaysOpen is True unless
    ''' changed. Its content is shown in its own top-level window, so it is not part of this
    ''' window's visual tree and is not found by walking that tree.
    ''' </summary>
    Friend WithEvents popPhotoExif As System.Windows.Controls.Primitives.Popup
    ''' <summary>
    ''' txtPhotoExif2 is a TextBlock, not a TextBox, so it displays text without allowing selection
    ''' or copying. It is a separate object from txtPhotoExif, which has the application
    ''' TextBoxPanel type.
    ''' </summary>
    Friend WithEvents txtPhotoExif2 As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' Each Popup field holds a single Child. Changing what a popup shows means changing that child
    ''' or the content inside it. Keyboard focus inside an open Popup belongs to the popup's own
    ''' window, not to this one.
    ''' </summary>
    Friend WithEvents popCountry As System.Windows.Controls.Primitives.Popup
    Friend WithEvents popCountryDetails As Alrevo.Controls.DetailsCountryPopup
    Friend WithEvents popCity As System.Windows.Controls.Primitives.Popup
    Friend WithEvents popCityDetails As Alrevo.Controls.DetailsCityPopup
    Friend WithEvents popPlace As System.Windows.Controls.Primitives.Popup
    Friend WithEvents popPlaceDetails As Alrevo.Controls.DetailsPlacePopup
    Friend WithEvents popBuddy As System.Windows.Controls.Primitives.Popup
    ''' <summary>
    ''' A ScrollViewer holds one content element and scrolls it when the content is larger than the
    ''' visible area. A StackPanel gives its children unlimited room in the stacking direction and
    ''' never scrolls by itself. A list built in stkBuddyDetails can scroll only if it sits inside a
    ''' ScrollViewer such as scrBuddyDetails.
    ''' </summary>
    Friend WithEvents scrBuddyDetails As System.Windows.Controls.ScrollViewer
    Friend WithEvents stkBuddyDetails As System.Windows.Controls.StackPanel
    Friend WithEvents Signature2 As Alrevo.Controls.Signature
    Friend WithEvents popLinked As System.Windows.Controls.Primitives.Popup
    ''' <summary>
    ''' The three mnuLinked fields are application RoundButton controls, not MenuItem objects,
    ''' despite their prefix. Their handlers use the events of that control type.
    ''' </summary>
    Friend WithEvents mnuLinkedSelect As Alrevo.Controls.RoundButton
    Friend WithEvents mnuLinkedConvert As Alrevo.Controls.RoundButton
    Friend WithEvents mnuLinkedConvertAll As Alrevo.Controls.RoundButton
    ''' <summary>
    ''' brdSignature3 is a WPF Border. It holds exactly one child and draws a frame and background
    ''' around it, so hiding the border hides its child as well.
    ''' </summary>
    Friend WithEvents brdSignature3 As System.Windows.Controls.Border
    Friend WithEvents Signature3 As Alrevo.Controls.Signature
    Friend WithEvents popShop As System.Windows.Controls.Primitives.Popup
    Friend WithEvents popShopDetails As Alrevo.Controls.DetailsShopPopup
    Friend WithEvents popTrip As System.Windows.Controls.Primitives.Popup
    Friend WithEvents popTripDetails As Alrevo.Controls.DetailsTripPopup
    Friend WithEvents popEquipment As System.Windows.Controls.Primitives.Popup
    ''' <summary>
    ''' btnEquipmentSetNew is a RoundButton. lblEquipmentSetNew and lblEquipmentSet are TextBlock
    ''' fields, which, unlike the Label lblHistory, have no access key and no Target.
    ''' </summary>
    Friend WithEvents btnEquipmentSetNew As Alrevo.Controls.RoundButton
    Friend WithEvents lblEquipmentSetNew As System.Windows.Controls.TextBlock
    ''' <summary>
    ''' lstEquipmentSet is a WPF ListBox, like lstPhotoThumbs. With nothing chosen, SelectedItem is
    ''' Nothing and SelectedIndex is -1. SelectionChanged runs for changes made by code as well as
    ''' by the user.
    ''' </summary>
    Friend WithEvents lstEquipmentSet As System.Windows.Controls.ListBox
    Friend WithEvents lblEquipmentSet As System.Windows.Controls.TextBlock

End Class
End Namespace
