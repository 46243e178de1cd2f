' Holds the Friend WithEvents fields that the main ribbon window uses to reach the controls of its
' logbook entry form. These include the layout groups, the LayoutItem wrapping each field, the
' editors inside those items, and the photo tab's controls and context menu items. Because the
' fields are WithEvents, any method of this class with a Handles clause on one of them is attached
' to whichever control the field currently holds. Assigning a new control to a field moves those
' handlers over to it.
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Ribbon

Namespace Alrevo
Partial Public Class Window_Main
    Inherits DXRibbonWindow

    Friend WithEvents cmbPlace As Controls.ComboBoxPanel
    ''' <summary>
    ''' Each li-prefixed LayoutItem is declared just before the editor whose name shares its ending.
    ''' The pairs are gathered under the numbered LogbookGroup fields.
    ''' </summary>
    Friend WithEvents liBuddy As LayoutItem
    Friend WithEvents cmbBuddy As Controls.ComboBoxPanel
    Friend WithEvents LogbookGroup4 As LayoutGroup
    Friend WithEvents liTanktype As LayoutItem
    ''' <summary>
    ''' Some fields are plain WPF controls and others are the custom Controls panels, so code that
    ''' reads or sets a value must use the members of the declared type.
    ''' </summary>
    Friend WithEvents cmbTanktype As System.Windows.Controls.ComboBox
    Friend WithEvents liTanksize As LayoutItem
    Friend WithEvents cmbTanksize As Controls.TanksizePanel
    Friend WithEvents liWeather As LayoutItem
    Friend WithEvents cmbWeather As Controls.EditableComboBox
    Friend WithEvents liWeight As LayoutItem
    Friend WithEvents cmbWeight As Controls.EditableComboBox
    Friend WithEvents LogbookGroup5 As LayoutGroup
    Friend WithEvents liPresS As LayoutItem
    Friend WithEvents cmbPresS As Controls.EditableComboBox
    Friend WithEvents liPresE As LayoutItem
    Friend WithEvents cmbPresE As Controls.EditableComboBox
    Friend WithEvents liDivesuit As LayoutItem
    Friend WithEvents cmbDivesuit As Controls.EditableComboBox
    Friend WithEvents liAirtemp As LayoutItem
    Friend WithEvents txtAirtemp As System.Windows.Controls.TextBox
    Friend WithEvents LogbookGroup6 As LayoutGroup
    Friend WithEvents liDeco As LayoutItem
    Friend WithEvents cmbDeco As System.Windows.Controls.ComboBox
    Friend WithEvents liVisibility As LayoutItem
    Friend WithEvents cmbVisibility As System.Windows.Controls.ComboBox
    Friend WithEvents liAltitude As LayoutItem
    Friend WithEvents cmbAltitude As Controls.EditableComboBox
    Friend WithEvents liWatertemp As LayoutItem
    Friend WithEvents txtWatertemp As System.Windows.Controls.TextBox
    Friend WithEvents LogbookGroup7 As LayoutGroup
    Friend WithEvents liRep As LayoutItem
    Friend WithEvents cmbRep As System.Windows.Controls.ComboBox
    Friend WithEvents liWater As LayoutItem
    Friend WithEvents cmbWater As System.Windows.Controls.ComboBox
    Friend WithEvents liComputer As LayoutItem
    Friend WithEvents cmbComputer As Controls.EditableComboBox
    Friend WithEvents liEntry As LayoutItem
    Friend WithEvents cmbEntry As System.Windows.Controls.ComboBox
    Friend WithEvents tabComments As LayoutGroup
    Friend WithEvents liComments As LayoutItem
    ''' <summary>
    ''' Comments have two editors, a RichTextBox and a plain TextBox, so code that loads or saves
    ''' comments must choose which one holds the text.
    ''' </summary>
    Friend WithEvents txtCommentsRTF As System.Windows.Controls.RichTextBox
    Friend WithEvents txtCommentsText As System.Windows.Controls.TextBox
    Friend WithEvents tabPhotos As LayoutGroup
    Friend WithEvents PhotoGroup1 As LayoutGroup
    Friend WithEvents liPhotoDropdown As LayoutItem
    Friend WithEvents cmbPhotoDropdown As System.Windows.Controls.ComboBox
    Friend WithEvents liPhotoDesc As LayoutItem
    Friend WithEvents txtPhotoDesc As System.Windows.Controls.TextBox
    Friend WithEvents liPhotoExif As LayoutItem
    Friend WithEvents txtPhotoExif As Controls.TextBoxPanel
    Friend WithEvents liPhoto As LayoutItem
    Friend WithEvents imgPhoto As System.Windows.Controls.Image
    Friend WithEvents liPhotoThumbs As LayoutItem
    Friend WithEvents lstPhotoThumbs As System.Windows.Controls.ListBox
    ''' <summary>
    ''' These photo menu items are WithEvents, so their Click handlers can be bound with Handles
    ''' clauses.
    ''' </summary>
    Friend WithEvents cmnuPhotoOpen As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuPhotoAdd As System.Windows.Controls.MenuItem
    Friend WithEvents cmnuPhotoAddURL As System.Windows.Controls.MenuItem

End Class
End Namespace
