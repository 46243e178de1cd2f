Namespace Alrevo
Partial Public Class frmLogbook
    Inherits Global.DevExpress.Xpf.Ribbon.DXRibbonWindow

#Region "Declare"

#End Region

End Class
End Namespace
