Namespace Alrevo
Partial Public Class frmDetails
    Inherits System.Windows.Window

End Class
End Namespace
