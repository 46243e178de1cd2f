Imports System.Windows.Controls
Imports Alrevo.Controls

Namespace Alrevo

Partial Public Class ao
   Inherits System.Windows.Window

End Class


End Namespace
