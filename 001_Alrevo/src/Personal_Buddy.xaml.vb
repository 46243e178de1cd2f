Namespace Alrevo
Partial Public Class ap
    Inherits System.Windows.Window

End Class
End Namespace
