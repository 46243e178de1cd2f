Imports DevExpress.Export
Imports DevExpress.Office.Utils
Imports DevExpress.Printing
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils
Imports DevExpress.Xpf.DocumentViewer
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Printing
Imports Alrevo.Controls
Imports GMap.NET
Imports GMap.NET.WindowsPresentation
Imports Microsoft.Toolkit.Uwp.Notifications
Imports Alrevo.Converter
Imports Alrevo.Helper
Imports Alrevo.Helper.Extensions
Imports System.Windows.Markup
Imports ThoughtWorks.QRCode.Codec
Imports DevExpress.Xpf.Core
Imports vCard
Imports Alrevo.Devices

Namespace Alrevo
Partial Public Class frmLogbook
    Inherits DevExpress.Xpf.Ribbon.DXRibbonWindow

End Class
End Namespace
