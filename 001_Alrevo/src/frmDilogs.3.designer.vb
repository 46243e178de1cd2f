Namespace Alrevo
Partial Class frmDilogs
    Inherits System.Windows.Forms.Form

End Class
End Namespace
