Namespace Alrevo

Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

End Class

End Namespace
