Namespace Alrevo
''' <summary>
''' The print window's list of tables, in the order of its navigation list (frmPrint.SelectedIndex).
''' </summary>
Public Enum eTable
    tbCountry = 1
    tbCity = 2
    tbPlace = 3
    tbBuddy = 4
    tbEquipment = 6
    tbShop = 8
    tbTrip = 9
    tbFish = 10
End Enum
End Namespace
