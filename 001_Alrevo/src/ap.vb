Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.Editors
Imports GMap.NET.WindowsPresentation
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports DevExpress.Xpf.Printing
Imports Alrevo.Controls
Imports DevExpress.DocumentView
Imports DevExpress.Data.Camera
Imports DevExpress.XtraPrinting.Native
Imports Alrevo.Export
Imports System.Management
Imports System.Windows.Markup
Imports System.Runtime.Serialization.Formatters.Binary
Imports ThoughtWorks.QRCode.Codec
Imports ThoughtWorks.QRCode.Codec.Data
Imports System.Windows.Threading

Namespace Alrevo
<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ap
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

#Region "Private Variables"

    ''' <summary>
    ''' Public, so other windows can subscribe. RaiseEvent does nothing when there are no
    ''' subscribers, so raising it needs no Nothing check.
    ''' </summary>
    Public Event DataHasChanged As DataHasChangedEventHandler

    ''' <summary>
    ''' Dim at class level declares a Private field. Without WithEvents, no Handles clause can name
    ''' it, so its events need AddHandler.
    ''' </summary>
    Dim tpDives As Global.System.Windows.Controls.TabItem

    ''' <summary>
    ''' Boolean fields start as False, so every flag in this block reads as off until it is set.
    ''' </summary>
    Dim MeIsOpen As Boolean
    ''' <summary>
    ''' String fields start as Nothing, not "". In Visual Basic, Nothing = "" compares True, but
    ''' calling a member such as Length on Nothing throws.
    ''' </summary>
    Dim TableName As String
    ''' <summary>
    ''' Starts at 0 until a record is selected or loaded.
    ''' </summary>
    Dim CurrentID As Integer
    Dim DataChanged As Boolean
    Dim WhereString As String
    Dim CurPushPin As GMapMarker
    Dim NewPushPin As GMapMarker
    ''' <summary>
    ''' PointLatLng is a structure, so this field is never Nothing. Before assignment it holds
    ''' latitude 0 and longitude 0.
    ''' </summary>
    Dim CurMapPos As PointLatLng
    Dim AlphaFlag As Boolean
    Dim PosTracking As Boolean
    Dim IsRelativePath As Boolean

#Region "Startup parameters"

    ''' <summary>
    ''' An array field is Nothing until assigned. Reading its Length or looping over it before then
    ''' throws.
    ''' </summary>
    Private m_StartupIDs() As String

#End Region

#End Region

    ''' <summary>
    ''' The fields from here on are the named elements of the window's markup, connected through the
    ''' IComponentConnector and IStyleConnector interfaces this partial class implements. Renaming
    ''' one means renaming the element in the markup as well. Each starts as Nothing until that
    ''' connection has run.
    ''' </summary>
    Friend WithEvents frmDetails As Global.Alrevo.ap
    Friend WithEvents grdMain As Global.System.Windows.Controls.Grid
    Friend WithEvents brdSidebar As Global.System.Windows.Controls.Border
    Friend WithEvents LocPanel As Global.Alrevo.Controls.LocationPanel
    Friend WithEvents ratPlace As Global.Alrevo.Controls.Rating
    Friend WithEvents txtPlaceDepth As Global.System.Windows.Controls.TextBox
    Friend WithEvents lblPlaceDepthUnit As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tpPlace2 As Global.System.Windows.Controls.TabItem
    Friend WithEvents lblPlaceWaterName As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblPlaceWaterType As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblPlaceAltitude As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblPlaceDifficulty As Global.System.Windows.Controls.TextBlock
    Friend WithEvents cmbPlaceWaterName As Global.Alrevo.Controls.EditableComboBox
    Friend WithEvents cmbPlaceWaterType As Global.System.Windows.Controls.ComboBox
    Friend WithEvents cmbPlaceAltitude As Global.Alrevo.Controls.EditableComboBox
    Friend WithEvents cmbPlaceDifficulty As Global.Alrevo.Controls.EditableComboBox
    Friend WithEvents tpPlace3 As Global.System.Windows.Controls.TabItem
    Friend WithEvents txtPlaceComments As Global.System.Windows.Controls.TextBox
    Friend WithEvents tpPlace4 As Global.System.Windows.Controls.TabItem
    Friend WithEvents grdPlaceMap As Global.System.Windows.Controls.Grid
    Friend WithEvents lblPlaceMap As Global.System.Windows.Controls.TextBlock
    Friend WithEvents picPlaceMap As Global.System.Windows.Controls.Image
    Friend WithEvents btnPlaceMap As Global.System.Windows.Controls.Button
    Friend WithEvents btnPlaceURL As Global.System.Windows.Controls.Button
    Friend WithEvents tpPlace5 As Global.System.Windows.Controls.TabItem
    Friend WithEvents cMenuMap As Global.System.Windows.Controls.ContextMenu
    Friend WithEvents cmnuMapSet As Global.System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMapProviderOSM As Global.System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMapProviderBingStr As Global.System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMapProviderBingSat As Global.System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMapProviderBingHyb As Global.System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMapProviderGoogleStr As Global.System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMapProviderGoogleSat As Global.System.Windows.Controls.MenuItem
    Friend WithEvents cmnuMapProviderGoogleHyb As Global.System.Windows.Controls.MenuItem
    Friend WithEvents tabBuddy As Global.System.Windows.Controls.TabControl
    Friend WithEvents tpBuddy1 As Global.System.Windows.Controls.TabItem
    Friend WithEvents lblBuddyFirstname As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblBuddyLastname As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblBuddyStreet As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblBuddyZip As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblBuddyCity As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblBuddyState As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblBuddyCountry As Global.System.Windows.Controls.TextBlock
    Friend WithEvents txtBuddyFirstname As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtBuddyLastname As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmbShopType As Global.Alrevo.Controls.EditableComboBox
    Friend WithEvents txtBuddyStreet As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtBuddyZip As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtBuddyCity As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmbBuddyState As Global.Alrevo.Controls.EditableComboBox
    Friend WithEvents cmbBuddyCountry As Global.Alrevo.Controls.EditableComboBox
    Friend WithEvents brdBuddyPhoto As Global.System.Windows.Controls.Border
    Friend WithEvents lblBuddyPhoto As Global.System.Windows.Controls.TextBlock
    Friend WithEvents picBuddyPhoto As Global.System.Windows.Controls.Image
    Friend WithEvents btnBuddyURL As Global.System.Windows.Controls.Button
    Friend WithEvents ratShop As Global.Alrevo.Controls.Rating
    Friend WithEvents btnPopBuddyAddress As Global.System.Windows.Controls.Button
    Friend WithEvents tpBuddy2 As Global.System.Windows.Controls.TabItem
    Friend WithEvents lblBuddyPhone As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblBuddyMobile As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblBuddyFax As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblBuddyEmail As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblBuddyWebsite As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblBuddyBirthdate As Global.System.Windows.Controls.TextBlock
    Friend WithEvents txtBuddyPhone As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtBuddyMobile As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtBuddyFax As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtBuddyEmail As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtBuddyUrl As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmbBuddyBirthdate As Global.System.Windows.Controls.DatePicker
    Friend WithEvents btnPopBuddyPhone As Global.System.Windows.Controls.Button
    Friend WithEvents btnPopBuddyMobile As Global.System.Windows.Controls.Button
    Friend WithEvents btnPopBuddyFax As Global.System.Windows.Controls.Button
    Friend WithEvents btnPopBuddyEmail As Global.System.Windows.Controls.Button
    Friend WithEvents btnPopBuddyUrl As Global.System.Windows.Controls.Button
    Friend WithEvents tpBuddy3 As Global.System.Windows.Controls.TabItem
    Friend WithEvents txtBuddyComments As Global.System.Windows.Controls.TextBox
    Friend WithEvents tabEquipment As Global.System.Windows.Controls.TabControl
    Friend WithEvents tpEquipment1 As Global.System.Windows.Controls.TabItem
    Friend WithEvents lblEquipObject As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblEquipManufacturer As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblEquipDateP As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblEquipDateR As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblEquipRevision As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblEquipDateRN As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblEquipDateRNO As Global.System.Windows.Controls.TextBlock
    Friend WithEvents txtEquipObject As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmbEquipManufacturer As Global.Alrevo.Controls.EditableComboBox
    Friend WithEvents cmbEquipDateP As Global.System.Windows.Controls.DatePicker
    Friend WithEvents cmbEquipDateR As Global.System.Windows.Controls.DatePicker
    Friend WithEvents cmbEquipDateRN As Global.System.Windows.Controls.DatePicker
    Friend WithEvents cmbEquipDateRNO As Global.System.Windows.Controls.DatePicker
    Friend WithEvents chkEquipRevision As Global.System.Windows.Controls.CheckBox
    Friend WithEvents chkEquipInactive As Global.System.Windows.Controls.CheckBox
    Friend WithEvents tpEquipment2 As Global.System.Windows.Controls.TabItem
    Friend WithEvents lbEquiplSerial As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblEquipWarranty As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblEquipShop As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblEquipPrice As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblEquipPrice3 As Global.System.Windows.Controls.TextBlock
    Friend WithEvents lblEquipWeight As Global.System.Windows.Controls.TextBlock
    Friend WithEvents txtEquipSerial As Global.System.Windows.Controls.TextBox
    Friend WithEvents txtEquipWarranty As Global.System.Windows.Controls.TextBox
    Friend WithEvents cmbEquipShop As Global.Alrevo.Controls.EditableComboBox
    Friend WithEvents txtEquipPrice As Global.System.Windows.Controls.TextBox
    Friend WithEvents lblEquipPrice2 As Global.System.Windows.Controls.TextBlock
    Friend WithEvents txtEquipWeight As Global.System.Windows.Controls.TextBox
    Friend WithEvents lblEquipWeight2 As Global.System.Windows.Controls.TextBlock
    Friend WithEvents tpEquipment3 As Global.System.Windows.Controls.TabItem
    Friend WithEvents txtEquipComments As Global.System.Windows.Controls.TextBox
    Friend WithEvents tpEquipment4 As Global.System.Windows.Controls.TabItem
    Friend WithEvents grdEquipPhoto As Global.System.Windows.Controls.Grid
    Friend WithEvents lblEquipPhoto As Global.System.Windows.Controls.TextBlock
    Friend WithEvents picEquipPhoto As Global.System.Windows.Controls.Image
    Friend WithEvents btnEquipPhoto As Global.System.Windows.Controls.Button
    Friend WithEvents btnEquipURL As Global.System.Windows.Controls.Button
    Friend WithEvents tabTrip As Global.System.Windows.Controls.TabControl
    Friend WithEvents tpTrip1 As Global.System.Windows.Controls.TabItem
    Friend WithEvents lblTripName As Global.System.Windows.Controls.TextBlock
    Friend WithEvents stkTripBuddies As Global.System.Windows.Controls.StackPanel
    Friend WithEvents btnRemoveBuddy As Global.System.Windows.Controls.Button
    Friend WithEvents btnAddBuddy As Global.System.Windows.Controls.Button
    Friend WithEvents popQR As Global.System.Windows.Controls.Primitives.Popup
    Friend WithEvents picQR As Global.System.Windows.Controls.Image
    Friend WithEvents btnQRSkype As Global.Alrevo.Controls.RoundButton
    Friend WithEvents btnQRWebsite As Global.Alrevo.Controls.RoundButton
    Friend WithEvents btnQREmail As Global.Alrevo.Controls.RoundButton
    Friend WithEvents btnQRMap As Global.Alrevo.Controls.RoundButton
    Friend WithEvents btnQRCopy As Global.Alrevo.Controls.RoundButton
    Friend WithEvents btnQRSave As Global.Alrevo.Controls.RoundButton
    Friend WithEvents btnQRPrint As Global.Alrevo.Controls.RoundButton
    Friend WithEvents popImage As Global.System.Windows.Controls.Primitives.Popup
    Friend WithEvents btnImageAdd As Global.Alrevo.Controls.RoundButton
    Friend WithEvents btnImageAddURL As Global.Alrevo.Controls.RoundButton
    Friend WithEvents btnImageRemove As Global.Alrevo.Controls.RoundButton
    Friend WithEvents btnImageView As Global.Alrevo.Controls.RoundButton
    Friend WithEvents popCountry As Global.System.Windows.Controls.Primitives.Popup
    Friend WithEvents popCountryDetails As Global.Alrevo.Controls.DetailsCountryPopup
    Friend WithEvents popShop As Global.System.Windows.Controls.Primitives.Popup
    Friend WithEvents popShopDetails As Global.Alrevo.Controls.DetailsShopPopup
    Friend WithEvents lnkInfo As Global.Alrevo.Controls.LinkLabel
    Friend WithEvents btnOK As Global.System.Windows.Controls.Button
    Friend WithEvents btnCancel As Global.System.Windows.Controls.Button

End Class
End Namespace
