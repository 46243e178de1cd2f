Imports System.Windows
Imports System.Windows.Controls

Namespace Alrevo
Partial Public Class ao
    Inherits Window

End Class
End Namespace
