Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports GMap.NET
Imports Alrevo.Controls
Imports GMap.NET.WindowsPresentation
Imports Microsoft.Win32

Namespace Alrevo
Partial Public Class frmDetails
    Inherits Window

End Class
End Namespace
