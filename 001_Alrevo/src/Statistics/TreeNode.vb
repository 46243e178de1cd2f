Imports System.Windows
Imports System.Windows.Controls

Namespace Alrevo.Statistics
	''' <summary>
	''' A node of the statistics trees: a TreeViewItem whose header is its text. A node without a
	''' Tag is the placeholder that makes a node expandable; Expanding is raised before the node
	''' opens, so the placeholder can be replaced by the real children first.
	''' </summary>
	Public Class TreeNode
		Inherits TreeViewItem

		Public Event Expanding As RoutedEventHandler

		Public Sub New()
		End Sub

		Public Sub New(Text As String)
			Header = Text
		End Sub

		Public ReadOnly Property ParentNode As TreeNode
			Get
				Return TryCast(Parent, TreeNode)
			End Get
		End Property

		Protected Overrides Sub OnExpanded(e As RoutedEventArgs)
			RaiseEvent Expanding(Me, e)
			MyBase.OnExpanded(e)
		End Sub
	End Class
End Namespace
