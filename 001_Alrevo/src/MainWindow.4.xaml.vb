Imports System.Windows.Controls
Imports Alrevo.Controls

Namespace Alrevo

Partial Public Class frmMain
   Inherits System.Windows.Window

End Class


End Namespace
