' Holds the flag that mutes check-change handling during batch updates.
Namespace Alrevo.Controls
Partial Public Class EquipmentPanel
   Private SuppressEvent As Boolean = False


End Class
End Namespace
