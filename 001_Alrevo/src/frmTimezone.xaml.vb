' Collects a signed timezone correction as days, hours and minutes. On load, the numeric boxes are
' limited to whole values and the captions are filled from the text library. Clicking the sign
' label flips the sign, and TimeAdjustment reads the current sign and boxes when it is called. OK
' and Cancel end a modal dialog or just close the window.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop

Namespace Alrevo
Public Class frmTimezone

	Private Sub frmTimezone_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
		' Theme errors are swallowed so the form still opens when applying the theme throws.
		Try
			' Set the form theme
			DevExpress.Xpf.Core.ThemeManager.SetTheme(txtDays, Common.DevExpressTheme)
			DevExpress.Xpf.Core.ThemeManager.SetTheme(txtHours, Common.DevExpressTheme)
			DevExpress.Xpf.Core.ThemeManager.SetTheme(txtMinutes, Common.DevExpressTheme)
		Catch ex As Exception
			' do nothing
		End Try

	End Sub

	Private Sub frmTimezone_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

		' Days has no upper bound, and all minimums are zero, so the sign label alone makes the
		' value negative.
		With txtDays
			.IsFloatValue = False
			.MinValue = 0
		End With

		With txtHours
			.IsFloatValue = False
			.MinValue = 0
			.MaxValue = 23			' can you have half a timezone?
		End With

		With txtMinutes
			.IsFloatValue = False
			.MinValue = 0
			.MaxValue = 59			' can you have half a timezone?
		End With


		With Common.lngDLL

			lblDesc.Text = .LoadText(18307)		' "You can enter a negative or positive value for the timezone correction"
			lblDays.Text = .LoadText(18308) & ":"		' "Days"
			lblHours.Text = .LoadText(18309) & ":"		' "Hours"
			lblMinutes.Text = .LoadText(18310) & ":"	' "Minutes"

			Me.Title = .LoadText(18008, True) & " & " & .LoadText(18009, True)		' "Dive Timezone & Dive Timezone Offset"

			btnOK.Content = .LoadText(4559)			' "OK"
			btnCancel.Content = .LoadText(20047)	' "Cancel"

		End With

	End Sub

	Public ReadOnly Property TimeAdjustment() As TimeSpan
		Get
			' Return the timezone correction
			If lblSign.Text = "+" Then
				Return (New TimeSpan(CInt(txtDays.Value), CInt(txtHours.Value), CInt(txtMinutes.Value), 0))
			Else
				Return (New TimeSpan(CInt(-txtDays.Value), CInt(-txtHours.Value), CInt(-txtMinutes.Value), 0))
			End If
		End Get
	End Property

	Private Sub lblSign_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles lblSign.MouseUp

		If lblSign.Text = "+" Then
			lblSign.Text = "‒"
		Else
			lblSign.Text = "+"
		End If

	End Sub

	Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
		' DialogResult may only be set when the window was shown with ShowDialog, and setting it
		' also closes the window.
		If ComponentDispatcher.IsThreadModal Then
			Me.DialogResult = True
		Else
			Me.Close()
		End If
	End Sub

	Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
		If ComponentDispatcher.IsThreadModal Then
			Me.DialogResult = False
		Else
			Me.Close()
		End If
	End Sub

End Class
End Namespace
