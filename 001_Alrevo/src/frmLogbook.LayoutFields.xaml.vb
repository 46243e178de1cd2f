Imports GeoFramework
Imports Alrevo.MathHelper
Imports Alrevo.GlobalFunctions
Imports System.Data.SQLite
Imports System.Windows.Forms
Imports DevExpress
Imports System.ServiceModel.Configuration
Imports System.ServiceModel.Channels
Imports ThoughtWorks.QRCode.Codec
Imports System.Drawing.Text
Imports DevExpress.Xpf.Editors
Imports Alrevo.Controls.Maps
Imports GMap.NET.Internals.RectLngLat
Imports DevExpress.Services.Internal
Imports Alrevo.Profiles
Imports DevExpress.Xpf.Printing
Imports DevExpress.Office.Drawing
Imports DevExpress.Mvvm.Native
Imports DevExpress.XtraCharts
Imports DevExpress.Incremental.Selection
Imports System.Web.Configuration
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrintingLinks
Imports WpfColorPicker
Imports System.Windows.Media.Animation
Imports PropertyGridEx
Imports DevExpress.Xpf.Controls
Imports DevExpress.Pdf
Imports System.Web.UI.WebControls
Imports DevExpress.DocumentView
Imports DevExpress.Utils.Filtering.Internal
Imports DevExpress.Xpf.Docking
Imports System.Web
Imports DevExpress.Internal.Services
Imports DevExpress.Office.Model
Imports System.Windows.Media.Media3D
Imports Alrevo.Controls.PDC
Imports System.Windows.Media.Effects
Imports DevExpress.Xpf.Bars
Imports DevExpress.Data.Helpers
Imports DevExpress.XtraPdfViewer
Imports DevExpress.Utils.DragDrop
Imports DevExpress.XtraRichEdit.Layout
Namespace Alrevo
Partial Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

    '''<summary>
    '''tbbProfileGasReset control.
    '''</summary>
    Friend WithEvents tbbProfileGasReset As Global.DevExpress.Xpf.Bars.BarButtonItem

    '''<summary>
    '''tbbProfileGasSwitch control.
    '''</summary>
    Friend WithEvents tbbProfileGasSwitch As Global.DevExpress.Xpf.Bars.BarButtonItem

    '''<summary>
    '''tbbProfileDelete control.
    '''</summary>
    Friend WithEvents tbbProfileDelete As Global.DevExpress.Xpf.Bars.BarButtonItem

    '''<summary>
    '''tbbProfileMerge control.
    '''</summary>
    Friend WithEvents tbbProfileMerge As Global.DevExpress.Xpf.Bars.BarButtonItem

    '''<summary>
    '''tbbProfileSplit control.
    '''</summary>
    Friend WithEvents tbbProfileSplit As Global.DevExpress.Xpf.Bars.BarButtonItem

    '''<summary>
    '''RibbonLayoutTab control.
    '''</summary>
    Friend WithEvents RibbonLayoutTab As Global.DevExpress.Xpf.Ribbon.RibbonPage

    '''<summary>
    '''RibbonLayoutGroup1 control.
    '''</summary>
    Friend WithEvents RibbonLayoutGroup1 As Global.DevExpress.Xpf.Ribbon.RibbonPageGroup

    '''<summary>
    '''tbbLayoutOpen control.
    '''</summary>
    Friend WithEvents tbbLayoutOpen As Global.DevExpress.Xpf.Bars.BarButtonItem

    '''<summary>
    '''tbbLayoutSave control.
    '''</summary>
    Friend WithEvents tbbLayoutSave As Global.DevExpress.Xpf.Bars.BarButtonItem

    '''<summary>
    '''tbbLayoutSpace control.
    '''</summary>
    Friend WithEvents tbbLayoutSpace As Global.DevExpress.Xpf.Ribbon.RibbonSpacingSelectorItem

    '''<summary>
    '''RibbonLayoutGroup2 control.
    '''</summary>
    Friend WithEvents RibbonLayoutGroup2 As Global.DevExpress.Xpf.Ribbon.RibbonPageGroup

    '''<summary>
    '''tbbLayoutListColums control.
    '''</summary>
    Friend WithEvents tbbLayoutListColums As Global.DevExpress.Xpf.Bars.BarButtonItem

    '''<summary>
    '''tbbLayoutCustomize control.
    '''</summary>
    Friend WithEvents tbbLayoutCustomize As Global.DevExpress.Xpf.Bars.BarCheckItem

    '''<summary>
    '''tbbLayoutRestore control.
    '''</summary>
    Friend WithEvents tbbLayoutRestore As Global.DevExpress.Xpf.Bars.BarButtonItem

    '''<summary>
    '''chkLayoutSizingHor control.
    '''</summary>
    Friend WithEvents chkLayoutSizingHor As Global.DevExpress.Xpf.Bars.BarEditItem

    '''<summary>
    '''chkLayoutSizingVer control.
    '''</summary>
    Friend WithEvents chkLayoutSizingVer As Global.DevExpress.Xpf.Bars.BarEditItem

    '''<summary>
    '''tbbLayoutLabel control.
    '''</summary>
    Friend WithEvents tbbLayoutLabel As Global.DevExpress.Xpf.Bars.BarSplitButtonItem

    '''<summary>
    '''tbbLayoutLabelTop control.
    '''</summary>
    Friend WithEvents tbbLayoutLabelTop As Global.DevExpress.Xpf.Bars.BarCheckItem

    '''<summary>
    '''tbbLayoutLabelLeft control.
    '''</summary>
    Friend WithEvents tbbLayoutLabelLeft As Global.DevExpress.Xpf.Bars.BarCheckItem

    '''<summary>
    '''tbbLayoutGroup control.
    '''</summary>
    Friend WithEvents tbbLayoutGroup As Global.DevExpress.Xpf.Bars.BarSplitButtonItem

    '''<summary>
    '''tbbLayoutGroupNone control.
    '''</summary>
    Friend WithEvents tbbLayoutGroupNone As Global.DevExpress.Xpf.Bars.BarCheckItem

    '''<summary>
    '''tbbLayoutGroupBox control.
    '''</summary>
    Friend WithEvents tbbLayoutGroupBox As Global.DevExpress.Xpf.Bars.BarCheckItem

    '''<summary>
    '''tbbLayoutGroupTab control.
    '''</summary>
    Friend WithEvents tbbLayoutGroupTab As Global.DevExpress.Xpf.Bars.BarCheckItem

    '''<summary>
    '''RibbonLayoutGroup3 control.
    '''</summary>
    Friend WithEvents RibbonLayoutGroup3 As Global.DevExpress.Xpf.Ribbon.RibbonPageGroup

    '''<summary>
    '''LayoutItems control.
    '''</summary>
    Friend WithEvents LayoutItems As Global.DevExpress.Xpf.Bars.GalleryItemGroup

    '''<summary>
    '''tbbLayoutRefresh control.
    '''</summary>
    Friend WithEvents tbbLayoutRefresh As Global.DevExpress.Xpf.Bars.BarButtonItem

    '''<summary>
    '''tbbLayoutFolder control.
    '''</summary>
    Friend WithEvents tbbLayoutFolder As Global.DevExpress.Xpf.Bars.BarButtonItem

    '''<summary>
    '''tbbLayoutDownload control.
    '''</summary>
    Friend WithEvents tbbLayoutDownload As Global.DevExpress.Xpf.Bars.BarButtonItem

    '''<summary>
    '''popPhotoExif control.
    '''</summary>
    Friend WithEvents popPhotoExif As Global.System.Windows.Controls.Primitives.Popup

    '''<summary>
    '''txtPhotoExif2 control.
    '''</summary>
    Friend WithEvents txtPhotoExif2 As Global.System.Windows.Controls.TextBlock

    '''<summary>
    '''popCountry control.
    '''</summary>
    Friend WithEvents popCountry As Global.System.Windows.Controls.Primitives.Popup

    '''<summary>
    '''popCountryDetails control.
    '''</summary>
    Friend WithEvents popCountryDetails As Global.Alrevo.Controls.DetailsCountryPopup

    '''<summary>
    '''popCity control.
    '''</summary>
    Friend WithEvents popCity As Global.System.Windows.Controls.Primitives.Popup

    '''<summary>
    '''popCityDetails control.
    '''</summary>
    Friend WithEvents popCityDetails As Global.Alrevo.Controls.DetailsCityPopup

    '''<summary>
    '''popPlace control.
    '''</summary>
    Friend WithEvents popPlace As Global.System.Windows.Controls.Primitives.Popup

    '''<summary>
    '''popPlaceDetails control.
    '''</summary>
    Friend WithEvents popPlaceDetails As Global.Alrevo.Controls.DetailsPlacePopup

    '''<summary>
    '''popBuddy control.
    '''</summary>
    Friend WithEvents popBuddy As Global.System.Windows.Controls.Primitives.Popup

    '''<summary>
    '''scrBuddyDetails control.
    '''</summary>
    Friend WithEvents scrBuddyDetails As Global.System.Windows.Controls.ScrollViewer

    '''<summary>
    '''stkBuddyDetails control.
    '''</summary>
    Friend WithEvents stkBuddyDetails As Global.System.Windows.Controls.StackPanel

    '''<summary>
    '''Signature2 control.
    '''</summary>
    Friend WithEvents Signature2 As Global.Alrevo.Controls.Signature

    '''<summary>
    '''popLinked control.
    '''</summary>
    Friend WithEvents popLinked As Global.System.Windows.Controls.Primitives.Popup
End Class
End Namespace
