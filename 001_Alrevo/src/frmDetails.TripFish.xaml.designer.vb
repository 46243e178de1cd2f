Namespace Alrevo
Partial Public Class frmDetails
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
    
    
    Friend WithEvents lblTripDate As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblTripRating As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblTripCountry As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblTripShop As System.Windows.Controls.TextBlock
    
    Friend WithEvents txtTripName As System.Windows.Controls.TextBox
    
    Friend WithEvents cmbTripDateS As System.Windows.Controls.DatePicker
    
    Friend WithEvents lblTripDate2 As System.Windows.Controls.TextBlock
    
    Friend WithEvents cmbTripDateE As System.Windows.Controls.DatePicker
    
    Friend WithEvents ratTrip As Alrevo.Controls.Rating
    
    Friend WithEvents cmbTripCountry As Alrevo.Controls.ComboBoxPanel
    
    Friend WithEvents cmbTripShop As Alrevo.Controls.ComboBoxPanel
    
    Friend WithEvents tpTrip2 As System.Windows.Controls.TabItem
    
    Friend WithEvents grdTripBuddies As System.Windows.Controls.Grid
    
    Friend WithEvents lstTripBuddies As System.Windows.Controls.ListView
    
    Friend WithEvents cmnuAdd As System.Windows.Controls.MenuItem
    
    Friend WithEvents cmnuOpen As System.Windows.Controls.MenuItem
    
    Friend WithEvents cmnuDelete As System.Windows.Controls.MenuItem
    
    Friend WithEvents lblTripBuddies As System.Windows.Controls.TextBlock
    
    Friend WithEvents tpTrip3 As System.Windows.Controls.TabItem
    
    Friend WithEvents txtTripComments As System.Windows.Controls.TextBox
    
    Friend WithEvents tpTrip4 As System.Windows.Controls.TabItem
    
    Friend WithEvents grdTripPhoto As System.Windows.Controls.Grid
    
    Friend WithEvents lblTripPhoto As System.Windows.Controls.TextBlock
    
    Friend WithEvents picTripPhoto As System.Windows.Controls.Image
    
    Friend WithEvents btnTripPhoto As System.Windows.Controls.Button
    
    Friend WithEvents btnTripURL As System.Windows.Controls.Button
    
    Friend WithEvents tabFish As System.Windows.Controls.TabControl
    
    Friend WithEvents tpFish1 As System.Windows.Controls.TabItem
    
    Friend WithEvents lblFishCommonName As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblFishCommonCat As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblFishPhoto As System.Windows.Controls.TextBlock
    
    Friend WithEvents txtFishCommonName As System.Windows.Controls.TextBox
    
    Friend WithEvents cmbFishCommonCat As Alrevo.Controls.EditableComboBox
    
    Friend WithEvents brdFishPhoto As System.Windows.Controls.Border
    
    Friend WithEvents grdFishPhoto As System.Windows.Controls.Grid
    
    Friend WithEvents lblFishPhoto2 As System.Windows.Controls.TextBlock
    
    Friend WithEvents picFishPhoto As System.Windows.Controls.Image
    
    Friend WithEvents btnFishPhoto As System.Windows.Controls.Button
    
    Friend WithEvents btnFishURL As System.Windows.Controls.Button
    
    Friend WithEvents tpFish2 As System.Windows.Controls.TabItem
    
    Friend WithEvents lblFishScientificName As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblFishKingdom As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblFishPhylum As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblFishClass As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblFishOrder As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblFishFamily As System.Windows.Controls.TextBlock
    
    Friend WithEvents lblFishGenus As System.Windows.Controls.TextBlock
    
    Friend WithEvents lnkFishUrl As Alrevo.Controls.LinkLabel
    
    Friend WithEvents txtFishScientificName As System.Windows.Controls.TextBox
    
    Friend WithEvents cmbFishKingdom As Alrevo.Controls.EditableComboBox
    
    Friend WithEvents cmbFishPhylum As Alrevo.Controls.EditableComboBox
    
    Friend WithEvents cmbFishClass As Alrevo.Controls.EditableComboBox
    
    Friend WithEvents cmbFishOrder As Alrevo.Controls.EditableComboBox
    
    Friend WithEvents cmbFishFamily As Alrevo.Controls.EditableComboBox
    
    Friend WithEvents cmbFishGenus As Alrevo.Controls.EditableComboBox
    
    Friend WithEvents tpFish3 As System.Windows.Controls.TabItem
    
    Friend WithEvents txtFishComments As System.Windows.Controls.TextBox
    
End Class
End Namespace
