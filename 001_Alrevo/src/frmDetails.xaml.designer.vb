Namespace Alrevo
Partial Public Class frmDetails
    Inherits System.Windows.Window
    
    Friend WithEvents lstData As System.Windows.Controls.ListView
    
    Friend WithEvents brdToolbar As System.Windows.Controls.Border
    
    Friend WithEvents tbbPrint As Alrevo.Controls.ToolbarButton
    
    Friend WithEvents tbbRefresh As Alrevo.Controls.ToolbarButton
    
    Friend WithEvents tbbFilter As Alrevo.Controls.ToolbarButton
    
    Friend WithEvents tbbSort As Alrevo.Controls.ToolbarButton
    
    Friend WithEvents tbbSave As Alrevo.Controls.ToolbarButton
    
    Friend WithEvents tbbAdd As Alrevo.Controls.ToolbarButton
    
    Friend WithEvents tbbTripAddDives As Alrevo.Controls.ToolbarButton
    
    Friend WithEvents tbbImport As Alrevo.Controls.ToolbarButton
    
    Friend WithEvents tbbExport As Alrevo.Controls.ToolbarButton
    
    Friend WithEvents tbbDelete As Alrevo.Controls.ToolbarButton
    
    Friend WithEvents txtSearch As Alrevo.Controls.SearchTextBox
    
    Friend WithEvents panContent As System.Windows.Controls.HeaderedContentControl
    
    Friend WithEvents tabCountry As System.Windows.Controls.TabControl
    
    Friend WithEvents tpCountry1 As System.Windows.Controls.TabItem
    
    Friend WithEvents lblCtryName As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblCtryCurrency As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblCtryCurFactor As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblCtryGmt As System.Windows.Controls.TextBlock
    
    Friend WithEvents txtCtryName As System.Windows.Controls.TextBox
    
    Friend WithEvents txtCtryCurrency As System.Windows.Controls.TextBox
    
    Friend WithEvents txtCtryCurFactor As System.Windows.Controls.TextBox
    
    Friend WithEvents cmbCtryGmt As Alrevo.Controls.EditableComboBox
    
    Friend WithEvents brdCtryFlag As System.Windows.Controls.Border
    
    Friend WithEvents lblCtryFlag As System.Windows.Controls.TextBlock
    
    Friend WithEvents picCtryFlag As System.Windows.Controls.Image
    
    Friend WithEvents btnCtryURL As System.Windows.Controls.Button
    
    Friend WithEvents tpCountry2 As System.Windows.Controls.TabItem
    
    Friend WithEvents txtCtryComments As System.Windows.Controls.TextBox
    
    Friend WithEvents tabCity As System.Windows.Controls.TabControl
    
    Friend WithEvents tpCity1 As System.Windows.Controls.TabItem
    
    Friend WithEvents lblCityName As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblCityType As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblCityComments As System.Windows.Controls.TextBlock
    
    Friend WithEvents txtCityName As System.Windows.Controls.TextBox
    
    Friend WithEvents cmbCityType As System.Windows.Controls.ComboBox
    
    Friend WithEvents txtCityComments As System.Windows.Controls.TextBox
    
    Friend WithEvents tpCity2 As System.Windows.Controls.TabItem
    
    Friend WithEvents grdCityMap As System.Windows.Controls.Grid
    
    Friend WithEvents lblCityMap As System.Windows.Controls.TextBlock
    
    Friend WithEvents picCityMap As System.Windows.Controls.Image
    
    Friend WithEvents btnCityMap As System.Windows.Controls.Button
    
    Friend WithEvents btnCityURL As System.Windows.Controls.Button
    
    Friend WithEvents tabPlace As System.Windows.Controls.TabControl
    
    Friend WithEvents tpPlace1 As System.Windows.Controls.TabItem
    
    Friend WithEvents lblPlaceName As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblPlaceLat As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblPlaceLon As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblPlaceRating As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblPlaceDepth As System.Windows.Controls.TextBlock
    
    Friend WithEvents txtPlaceName As System.Windows.Controls.TextBox
End Class
End Namespace
