Option Strict Off
Option Explicit On


Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow
    
    ''' <summary>
    ''' Declares WithEvents fields for the logbook window's editor controls, so Handles clauses
    ''' elsewhere in the partial class can bind to them. Most controls come as a LayoutItem field
    ''' followed by the control it hosts. These pairs sit under LayoutGroup fields for the
    ''' additional, dive type, fish, equipment, user-defined, profile and profile data sections. The
    ''' photo context-menu entries are plain WPF MenuItems rather than DevExpress bar items. Nothing
    ''' here creates or assigns the objects.
    ''' </summary>
    Friend WithEvents cmnuPhotoRemove As System.Windows.Controls.MenuItem
    
    Friend WithEvents cmnuPhotoDateTime As System.Windows.Controls.MenuItem
    
    Friend WithEvents cmnuPhotoSubAdd As System.Windows.Controls.MenuItem
    
    Friend WithEvents cmnuPhotoSubRemove As System.Windows.Controls.MenuItem
    
    Friend WithEvents tabAdditional As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    Friend WithEvents AdditionalGroup1 As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    Friend WithEvents AdditionalGroup2 As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    Friend WithEvents liSurfint As DevExpress.Xpf.LayoutControl.LayoutItem
    
    ''' <summary>
    ''' txtSurfint is typed as a SurfIntPanel, not a text box, despite its prefix.
    ''' </summary>
    Friend WithEvents txtSurfint As Controls.SurfIntPanel
    
    Friend WithEvents liShop As DevExpress.Xpf.LayoutControl.LayoutItem
    
    ''' <summary>
    ''' Shop and trip use ComboBoxPanel, while divemaster, boat, surface, current and both
    ''' visibility fields use EditableComboBox.
    ''' </summary>
    Friend WithEvents cmbShop As Controls.ComboBoxPanel
    
    Friend WithEvents liTrip As DevExpress.Xpf.LayoutControl.LayoutItem
    
    Friend WithEvents cmbTrip As Controls.ComboBoxPanel
    
    Friend WithEvents liDivemaster As DevExpress.Xpf.LayoutControl.LayoutItem
    
    Friend WithEvents cmbDivemaster As Controls.EditableComboBox
    
    Friend WithEvents liBoat As DevExpress.Xpf.LayoutControl.LayoutItem
    
    Friend WithEvents cmbBoat As Controls.EditableComboBox
    
    Friend WithEvents AdditionalGroup3 As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    Friend WithEvents liRating As DevExpress.Xpf.LayoutControl.LayoutItem
    
    Friend WithEvents ratRating As Controls.Rating
    
    Friend WithEvents liSurface As DevExpress.Xpf.LayoutControl.LayoutItem
    
    Friend WithEvents cmbSurface As Controls.EditableComboBox
    
    Friend WithEvents liUWCurrent As DevExpress.Xpf.LayoutControl.LayoutItem
    
    Friend WithEvents cmbUWCurrent As Controls.EditableComboBox
    
    Friend WithEvents liVisHor As DevExpress.Xpf.LayoutControl.LayoutItem
    
    Friend WithEvents cmbVisHor As Controls.EditableComboBox
    
    Friend WithEvents liVisVer As DevExpress.Xpf.LayoutControl.LayoutItem
    
    Friend WithEvents cmbVisVer As Controls.EditableComboBox
    
    Friend WithEvents AdditionalGroup4 As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    ''' <summary>
    ''' The tab-named sections are LayoutGroups like the rest. When one is selected during layout
    ''' customization, the group buttons can switch its view between group, group box and tabs.
    ''' </summary>
    Friend WithEvents tabDivetype As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    Friend WithEvents liDivetype As DevExpress.Xpf.LayoutControl.LayoutItem
    
    Friend WithEvents lstDivetype As Controls.DivetypePanel
    
    Friend WithEvents tabFish As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    Friend WithEvents liFish As DevExpress.Xpf.LayoutControl.LayoutItem
    
    Friend WithEvents lstFish As Controls.FishPanel
    
    Friend WithEvents tabEquipment As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    Friend WithEvents liEquipment As DevExpress.Xpf.LayoutControl.LayoutItem
    
    Friend WithEvents lstEquipment As Controls.EquipmentPanel
    
    Friend WithEvents tabUserdefined As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    Friend WithEvents liUserdefined As DevExpress.Xpf.LayoutControl.LayoutItem
    
    Friend WithEvents lstUserdefined As Controls.UserdefinedPanel
    
    Friend WithEvents tabProfile As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    Friend WithEvents ProfileGroup1 As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    Friend WithEvents ProfileGroup2 As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    Friend WithEvents panProfileInfo As Controls.ProfileInfoPanel
    
    ''' <summary>
    ''' Profile1 is the chart that the profile compare button passes to the compare window, together
    ''' with the dive number.
    ''' </summary>
    Friend WithEvents Profile1 As Controls.Profile
    
    Friend WithEvents Profile2 As Controls.Profile
    
    Friend WithEvents Profile3 As Controls.Profile
    
    Friend WithEvents ProfileGroup3 As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    Friend WithEvents PressureGauge As Controls.PressureGaugeControl
    
    Friend WithEvents DepthGauge As Controls.DepthGaugeControl
    
    ''' <summary>
    ''' Unlike the li fields, EmptyGaugePanel is typed as a LayoutItemPanel rather than a
    ''' LayoutItem.
    ''' </summary>
    Friend WithEvents EmptyGaugePanel As DevExpress.Xpf.LayoutControl.LayoutItemPanel
    
    Friend WithEvents tabProfileData As DevExpress.Xpf.LayoutControl.LayoutGroup
    
    Friend WithEvents liProfileData As DevExpress.Xpf.LayoutControl.LayoutItem
    
    Friend WithEvents lstProfileData As Controls.ProfileDataPanel
End Class
End Namespace
