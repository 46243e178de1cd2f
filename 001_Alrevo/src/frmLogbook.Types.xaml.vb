' Declares helper types for the logbook window: a delegate for change notifications that carries
' the originating window, the export targets, and a descendant walker over the element tree.
Imports System.Windows.Threading
Imports DevExpress.Data.Filtering
Imports DevExpress.Mvvm.Native
Imports DevExpress.Printing.ExportHelpers
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Ribbon
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports GMap.NET.WindowsPresentation
Imports Microsoft.Toolkit.Uwp.Notifications
Imports ThoughtWorks.QRCode.Codec
Imports Point = System.Windows.Point

Namespace Alrevo
Partial Class frmLogbook
	Inherits DXRibbonWindow

	Public Delegate Sub DataHasChangedEventHandler(ByVal SourceForm As Window)
	''' <summary>
	''' Clipboard, print and file targets, with clipboard and print each offered either as data or
	''' as graphic.
	''' </summary>
	Private Enum eExportFormat
		ClipboardData
		ClipboardGraphic
		Text
		CSV
		Excel
		Image
		PrintData
		PrintGraphic
	End Enum

	''' <summary>
	''' Walks the logical tree depth-first in pre-order: each child is yielded before its own
	''' descendants, and the root itself is never yielded.
	''' </summary>
	Private Iterator Function GetVisuals(ByVal root As DependencyObject) As IEnumerable(Of DependencyObject)
		' OfType skips logical children that are not DependencyObjects, such as plain strings, so
		' recursion only descends into elements.
		For Each child As DependencyObject In LogicalTreeHelper.GetChildren(root).OfType(Of DependencyObject)()
			Yield child
			For Each descendant As DependencyObject In GetVisuals(child)
				Yield descendant
			Next
		Next
	End Function

End Class
End Namespace
