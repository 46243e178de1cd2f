' Wires a double-click handler onto each row of the trip buddies list by giving its items a
' container style when the list initializes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Namespace Alrevo
Partial Public Class frmDetails
	Inherits System.Windows.Window

#Region "Controls"

#End Region

#Region "TripBuddies"

	Private Sub lstTripBuddies_Initialized(sender As Object, e As EventArgs) Handles lstTripBuddies.Initialized

		Dim itemStyle As New Style(GetType(ListViewItem))
		' Because the EventSetter lives in the item container style, the handler fires per row,
		' with the clicked ListViewItem as sender.
		itemStyle.Setters.Add(New EventSetter(Control.MouseDoubleClickEvent, New MouseButtonEventHandler(AddressOf lstTripBuddies_MouseDoubleClick)))
		' Assigning this replaces any item container style already set on the list.
		lstTripBuddies.ItemContainerStyle = itemStyle

	End Sub

#End Region

End Class
End Namespace
