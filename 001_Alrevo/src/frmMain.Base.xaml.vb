Imports System.Windows
Imports System.Windows.Controls

Namespace Alrevo
Partial Public Class frmMain
    Inherits Window

End Class
End Namespace
