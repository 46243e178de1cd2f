Namespace Alrevo

Partial Public Class w
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

End Class

End Namespace
