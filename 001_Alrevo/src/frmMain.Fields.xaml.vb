' Adds a public logbook field to the main window's partial class.
Imports System.Windows.Controls
Imports Alrevo.Controls
Imports Alrevo.Tools

Namespace Alrevo
Partial Public Class frmMain
    Inherits System.Windows.Window

    ''' <summary>
    ''' Declared without an initializer, so it holds Nothing until assigned.
    ''' </summary>
    Public frmLog As frmLogbook

End Class
End Namespace
