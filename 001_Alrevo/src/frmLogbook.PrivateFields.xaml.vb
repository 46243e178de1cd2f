Imports System.ComponentModel
Imports System.Windows
Imports GMap.NET
Imports GMap.NET.WindowsPresentation

Namespace Alrevo
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector


#Region "Events"

#End Region

#Region "Fields"

    ''' <summary>
    ''' A Boolean field starts False, so this flag stays False until code elsewhere in the class
    ''' sets it. Nothing in the declaration links it to a WPF Loaded event, so any meaning comes
    ''' only from where it is assigned.
    ''' </summary>
    Private FormLoaded As Boolean
    ''' <summary>
    ''' This field and the next two have class types and start as Nothing. Code that uses their
    ''' members before assigning an instance would throw a NullReferenceException, so they must be
    ''' created first or checked before use.
    ''' </summary>
    Private clsSearch As Logbook.Search
    Private clsTemplates As Logbook.Templates
    Private clsStats As Statistics.General
    ''' <summary>
    ''' This Boolean also starts False, and, like FormLoaded, it has no effect by itself. Its effect
    ''' comes only from the code that reads it, so changing when it is set changes that code's
    ''' behaviour.
    ''' </summary>
    Private CloseForm As Boolean
    ''' <summary>
    ''' This field is typed as FrameworkElement so that it can hold a LayoutItem or a LayoutGroup
    ''' alike. It is Nothing when no element is held.
    ''' </summary>
    Private SelectedLayoutItem As FrameworkElement
    ''' <summary>
    ''' A GMapMarker is drawn only while it is in the map control's Markers collection. Holding it
    ''' in this field neither shows it nor keeps it on the map.
    ''' </summary>
    Private CurPushPin As GMapMarker
    ''' <summary>
    ''' PointLatLng is a structure, so this field starts at latitude 0, longitude 0 rather than
    ''' Nothing. A test against Nothing cannot tell an unset position from that point.
    ''' </summary>
    Private CurMapPos As PointLatLng
    ''' <summary>
    ''' Date fields default to Date.MinValue (1 January 0001, midnight). In Visual Basic, comparing
    ''' a Date with Nothing compares it with that value.
    ''' </summary>
    Private StartDate As Date
    ''' <summary>
    ''' This field has the same default as StartDate. The field itself does not enforce EndDate
    ''' &gt;= StartDate; any ordering has to come from the code that sets them.
    ''' </summary>
    Private EndDate As Date

#End Region

    ''' <summary>
    ''' A Friend WithEvents field binds any Handles clauses in this class to whatever object it
    ''' currently holds. Assigning a different object moves those handlers to it, and assigning
    ''' Nothing detaches them, so replacing the control in code keeps event wiring intact.
    ''' </summary>
    Friend WithEvents tabMap As DevExpress.Xpf.LayoutControl.LayoutGroup

    ''' <summary>
    ''' A ContextMenu appears only once it is assigned to an element's ContextMenu property or is
    ''' opened from code. Holding it in this field does neither.
    ''' </summary>
    Friend WithEvents cMenuMap As System.Windows.Controls.ContextMenu

    Friend WithEvents cmnuMapAdd As System.Windows.Controls.MenuItem

    ''' <summary>
    ''' This item and the provider items below it are independent MenuItems. Nothing declared here
    ''' makes them mutually exclusive, so keeping only one IsChecked at a time is up to the handlers
    ''' that respond to them.
    ''' </summary>
    Friend WithEvents cmnuMapProviderOSM As System.Windows.Controls.MenuItem

    Friend WithEvents cmnuMapProviderBingStr As System.Windows.Controls.MenuItem

    Friend WithEvents cmnuMapProviderBingSat As System.Windows.Controls.MenuItem

    Friend WithEvents cmnuMapProviderBingHyb As System.Windows.Controls.MenuItem

    Friend WithEvents cmnuMapProviderGoogleStr As System.Windows.Controls.MenuItem

    Friend WithEvents cmnuMapProviderGoogleSat As System.Windows.Controls.MenuItem

    Friend WithEvents cmnuMapProviderGoogleHyb As System.Windows.Controls.MenuItem

    ''' <summary>
    ''' LayoutGroup is a DevExpress container. The nesting of groups and items comes from the
    ''' markup, not from these declarations, so moving a field here does not move its element on
    ''' screen.
    ''' </summary>
    Friend WithEvents tabTank As DevExpress.Xpf.LayoutControl.LayoutGroup

    Friend WithEvents liTank As DevExpress.Xpf.LayoutControl.LayoutItem

    Friend WithEvents lstTank As Alrevo.Controls.TankPanel

    Friend WithEvents liSupplyType As DevExpress.Xpf.LayoutControl.LayoutItem

    Friend WithEvents cmbSupplyType As System.Windows.Controls.ComboBox

    Friend WithEvents cmnuInsertDive As System.Windows.Controls.MenuItem

    Friend WithEvents cmnuDeleteDive As System.Windows.Controls.MenuItem

    Friend WithEvents cmnuCopyDive As System.Windows.Controls.MenuItem

    Friend WithEvents cmnuMergeDive As System.Windows.Controls.MenuItem

    Friend WithEvents cmnuRefresh As System.Windows.Controls.MenuItem

    Friend WithEvents cmnuListColumns As System.Windows.Controls.MenuItem

    Friend WithEvents tabgMain As DevExpress.Xpf.LayoutControl.LayoutGroup

    Friend WithEvents tabLogbook As DevExpress.Xpf.LayoutControl.LayoutGroup

    Friend WithEvents LogbookGroup1 As DevExpress.Xpf.LayoutControl.LayoutGroup

    ''' <summary>
    ''' A DevExpress LayoutItem pairs a label with one content element. The control declared after
    ''' it is normally its content, but only the markup fixes that pairing.
    ''' </summary>
    Friend WithEvents liNumber As DevExpress.Xpf.LayoutControl.LayoutItem

    ''' <summary>
    ''' TextBox.Text is always a String and may be empty. Code that needs a number from this box has
    ''' to parse it and handle text that does not parse.
    ''' </summary>
    Friend WithEvents txtNumber As System.Windows.Controls.TextBox

    Friend WithEvents liDivedate As DevExpress.Xpf.LayoutControl.LayoutItem

    Friend WithEvents liEntrytime As DevExpress.Xpf.LayoutControl.LayoutItem

    Friend WithEvents liDivetime As DevExpress.Xpf.LayoutControl.LayoutItem

    Friend WithEvents liDepth As DevExpress.Xpf.LayoutControl.LayoutItem

    Friend WithEvents LogbookGroup2 As DevExpress.Xpf.LayoutControl.LayoutGroup

    Friend WithEvents liCountry As DevExpress.Xpf.LayoutControl.LayoutItem

    Friend WithEvents liCity As DevExpress.Xpf.LayoutControl.LayoutItem

    Friend WithEvents LogbookGroup3 As DevExpress.Xpf.LayoutControl.LayoutGroup

    Friend WithEvents liPlace As DevExpress.Xpf.LayoutControl.LayoutItem

    Friend WithEvents liBuddy As DevExpress.Xpf.LayoutControl.LayoutItem

    Friend WithEvents cmbBuddy As Alrevo.Controls.ComboBoxPanel

    Friend WithEvents LogbookGroup4 As DevExpress.Xpf.LayoutControl.LayoutGroup

    Friend WithEvents liTanktype As DevExpress.Xpf.LayoutControl.LayoutItem

    ''' <summary>
    ''' When nothing is selected in a WPF ComboBox, SelectedIndex is -1 and SelectedItem is Nothing.
    ''' Reading the selection therefore needs that case handled, for example before a first record
    ''' is shown.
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

    ''' <summary>
    ''' Like the other TextBox fields, this box holds free text. An empty string is possible and has
    ''' to be told apart from a parsed zero.
    ''' </summary>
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

    ''' <summary>
    ''' This LayoutGroup is a container like tabMap and tabTank. Its child items become visible only
    ''' where the markup places them inside tabgMain.
    ''' </summary>
    Friend WithEvents tabComments As DevExpress.Xpf.LayoutControl.LayoutGroup

    Friend WithEvents liComments As DevExpress.Xpf.LayoutControl.LayoutItem

    ''' <summary>
    ''' Two separate editors exist for the comments. Text typed in one is not reflected in the other
    ''' unless code copies it across.
    ''' </summary>
    Friend WithEvents txtCommentsRTF As System.Windows.Controls.RichTextBox

    ''' <summary>
    ''' A plain TextBox holds no formatting, so formatting from the rich text editor is dropped in
    ''' any text that ends up here.
    ''' </summary>
    Friend WithEvents txtCommentsText As System.Windows.Controls.TextBox

    Friend WithEvents tabPhotos As DevExpress.Xpf.LayoutControl.LayoutGroup

    Friend WithEvents PhotoGroup1 As DevExpress.Xpf.LayoutControl.LayoutGroup

    Friend WithEvents liPhotoDropdown As DevExpress.Xpf.LayoutControl.LayoutItem

    ''' <summary>
    ''' With no items loaded, this ComboBox has no selection, and the fields that show details for a
    ''' selection have nothing to read.
    ''' </summary>
    Friend WithEvents cmbPhotoDropdown As System.Windows.Controls.ComboBox

    Friend WithEvents liPhotoDesc As DevExpress.Xpf.LayoutControl.LayoutItem

    Friend WithEvents txtPhotoDesc As System.Windows.Controls.TextBox

    Friend WithEvents liPhotoExif As DevExpress.Xpf.LayoutControl.LayoutItem

    Friend WithEvents txtPhotoExif As Alrevo.Controls.TextBoxPanel

    Friend WithEvents liPhoto As DevExpress.Xpf.LayoutControl.LayoutItem

    ''' <summary>
    ''' An Image with a Source of Nothing draws nothing but still takes its layout slot. Clearing
    ''' Source is one way to blank the picture without removing the control.
    ''' </summary>
    Friend WithEvents imgPhoto As System.Windows.Controls.Image

    Friend WithEvents liPhotoThumbs As DevExpress.Xpf.LayoutControl.LayoutItem

    Friend WithEvents cmnuPhotoOpen As System.Windows.Controls.MenuItem

    Friend WithEvents cmnuPhotoAdd As System.Windows.Controls.MenuItem

    Friend WithEvents cmnuPhotoAddURL As System.Windows.Controls.MenuItem

    ''' <summary>
    ''' DevExpress bar items raise ItemClick rather than the Click event of WPF buttons, so handlers
    ''' for these fields have to handle ItemClick.
    ''' </summary>
    Friend WithEvents tbbCommentsInsertDate As DevExpress.Xpf.Bars.BarButtonItem

    ''' <summary>
    ''' A BarSplitButtonItem has a main part and a drop-down part. The items inside its drop-down,
    ''' such as the next three, raise their own ItemClick events, separately from the main part.
    ''' </summary>
    Friend WithEvents tbbCommentsInsertLink As DevExpress.Xpf.Bars.BarSplitButtonItem

    Friend WithEvents tbbCommentsInsertURL As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbCommentsInsertEmail As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbCommentsInsertFile As DevExpress.Xpf.Bars.BarButtonItem

    ''' <summary>
    ''' A RibbonPage shows as a tab in the ribbon, and its RibbonPageGroup children arrange the bar
    ''' items under that tab.
    ''' </summary>
    Friend WithEvents RibbonPhotoTab As DevExpress.Xpf.Ribbon.RibbonPage

    Friend WithEvents RibbonPhotoGroup1 As DevExpress.Xpf.Ribbon.RibbonPageGroup

    Friend WithEvents tbbPhotoAdd As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbPhotoAddURL As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbPhotoRemove As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbPhotoManager As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbPhotoRemoveAll As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbPhotoPrint As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents RibbonPhotoGroup2 As DevExpress.Xpf.Ribbon.RibbonPageGroup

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

    ''' <summary>
    ''' This split button and the items after it are separate objects. The drop-down entries raise
    ''' their own events, so a handler on the split button alone does not cover them.
    ''' </summary>
    Friend WithEvents tbbProfileDataExport As DevExpress.Xpf.Bars.BarSplitButtonItem

    Friend WithEvents tbbProfileToClipboard As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbProfileToText As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbProfileToCSV As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbProfileToExcel As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents tbbProfileToPrint As DevExpress.Xpf.Bars.BarButtonItem

    Friend WithEvents mnuLinkedSelect As Alrevo.Controls.RoundButton

    Friend WithEvents mnuLinkedConvert As Alrevo.Controls.RoundButton

    Friend WithEvents Signature3 As Alrevo.Controls.Signature

    ''' <summary>
    ''' A WPF Popup shows its child only while IsOpen is True, and it draws that child in its own
    ''' window above the ribbon window. Closing it means setting IsOpen back to False.
    ''' </summary>
    Friend WithEvents popShop As System.Windows.Controls.Primitives.Popup

    Friend WithEvents popShopDetails As Alrevo.Controls.DetailsShopPopup

    Friend WithEvents popTrip As System.Windows.Controls.Primitives.Popup

    Friend WithEvents popTripDetails As Alrevo.Controls.DetailsTripPopup

    ''' <summary>
    ''' This Popup follows the same IsOpen rule as popShop. The list and labels declared after it
    ''' are separate fields and can be changed while it is closed.
    ''' </summary>
    Friend WithEvents popEquipment As System.Windows.Controls.Primitives.Popup

    Friend WithEvents btnEquipmentSetNew As Alrevo.Controls.RoundButton

    Friend WithEvents lblEquipmentSetNew As System.Windows.Controls.TextBlock

    ''' <summary>
    ''' A ListBox with no selection returns Nothing from SelectedItem and -1 from SelectedIndex.
    ''' Code that reads it has to allow for that, including when the list is empty.
    ''' </summary>
    Friend WithEvents lstEquipmentSet As System.Windows.Controls.ListBox

    Friend WithEvents lblEquipmentSet As System.Windows.Controls.TextBlock

    ''' <summary>
    ''' In the usual WPF InitializeComponent pattern, a flag like this is set True on the first call
    ''' so that later calls return without loading the markup again. It starts False.
    ''' </summary>
    Private _contentLoaded As Boolean
End Class
End Namespace
