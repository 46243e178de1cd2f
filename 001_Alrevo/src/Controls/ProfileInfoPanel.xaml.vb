Namespace Alrevo.Controls

Partial Public Class ProfileInfoPanel

End Class

End Namespace
