' Hosts a tabbed grid of dive-profile rows, with one column layout for each of six profile views
' plus export commands. LoadData keeps the builder and Refresh asks the Logbook.Data instance to
' load rows from it. The ProfileDataLoaded handler then binds the rows of the current ProfileID to
' the list. Each export or print call briefly switches ProfileID and the columns to the requested
' profile, so headers and bindings match the rows being written. It then switches back and rebinds
' the list.
Imports System.Windows
Imports System.Windows.Controls
Imports Alrevo.Export


Namespace Alrevo.Controls

Partial Public Class ProfileDataPanel

#Region "Properties"

	''' <summary>
	''' Declared WithEvents so ProfileData_ProfileDataLoaded can subscribe through its Handles
	''' clause; indexing it by a profile number yields the rows for that view.
	''' </summary>
	Private WithEvents ProfileData As New Logbook.Data
	''' <summary>
	''' Selects both the column layout in LoadGrid and the row set bound to the list; LoadGrid
	''' builds columns only for the values 1 to 6.
	''' </summary>
	Private ProfileID As Integer = 1

#End Region

#Region "Local variables"

	''' <summary>
	''' Holds the builder from the last LoadData call so Refresh and the tab clicks can reload the
	''' data without receiving it again.
	''' </summary>
	Private TempBuilder As Logbook.ProfileBuilder

#End Region

#Region "Data management"

	''' <summary>
	''' Rebuilds the columns for the current ProfileID, so it must run after ProfileID changes and
	''' before the rows are bound or exported. Any other ProfileID leaves the grid with no columns.
	''' </summary>
	Private Sub LoadGrid ()
		' Unbinds the rows first so they are not shown under a half-built or mismatched column
		' set; callers rebind afterwards.
		lstProfileData.ItemsSource = Nothing
		grdProfileData.Columns.Clear ()

		' Every column binds by position ("[0]", "[1]", ...) into a row, so each row must have at
		' least as many entries as its layout. Profiles 1 and 5 use seven entries, 2 and 3 use
		' five, 4 uses four and 6 uses three.
		Select Case ProfileID
			Case 1
				' Every layout starts with this same first column, bound to index 0, which is the
				' field ExportToExcel checks for a colon.
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18051, True), .Width = 70, .DisplayMemberBinding = New System.Windows.Data.Binding ("[0]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18052, True), .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[1]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18053, True), .Width = 70, .DisplayMemberBinding = New System.Windows.Data.Binding ("[2]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18054, True), .Width = 70, .DisplayMemberBinding = New System.Windows.Data.Binding ("[3]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18055, True), .Width = 70, .DisplayMemberBinding = New System.Windows.Data.Binding ("[4]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18056, True), .Width = 70, .DisplayMemberBinding = New System.Windows.Data.Binding ("[5]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18057, True), .Width = 70, .DisplayMemberBinding = New System.Windows.Data.Binding ("[6]")})
			Case 2
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18051, True), .Width = 70, .DisplayMemberBinding = New System.Windows.Data.Binding ("[0]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18215), .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[1]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18216) + " 1", .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[2]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = "Tank ID", .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[3]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18217), .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[4]")})
			Case 3
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18051, True), .Width = 70, .DisplayMemberBinding = New System.Windows.Data.Binding ("[0]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18216) + " 2", .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[1]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18216) + " 3", .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[2]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18218), .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[3]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18219), .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[4]")})
			Case 4
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18051, True), .Width = 70, .DisplayMemberBinding = New System.Windows.Data.Binding ("[0]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = "NDL", .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[1]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = "Stop Time", .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[2]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = "Stop Depth", .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[3]")})
			Case 5
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18051, True), .Width = 70, .DisplayMemberBinding = New System.Windows.Data.Binding ("[0]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = "PO2-1", .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[1]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = "PO2-2", .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[2]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = "PO2-3", .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[3]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = "OTU", .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[4]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = "CNS", .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[5]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = "Setpoint", .Width = 80, .DisplayMemberBinding = New System.Windows.Data.Binding ("[6]")})
			Case 6
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18051, True), .Width = 70, .DisplayMemberBinding = New System.Windows.Data.Binding ("[0]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18332), .Width = 200, .DisplayMemberBinding = New System.Windows.Data.Binding ("[1]")})
				grdProfileData.Columns.Add (New GridViewColumn() With {.Header = lngDLL.LoadText (18001), .Width = 250, .DisplayMemberBinding = New System.Windows.Data.Binding ("[2]")})
		End Select

	End Sub

	''' <summary>
	''' Updates only the captions of the six tab buttons; the headers of columns that are already
	''' built keep the text they had when LoadGrid ran.
	''' </summary>
	Public Sub Translate ()
		With lngDLL
			tbbProfile1.Text = .LoadText (18004) + " 1"
			tbbProfile2.Text = .LoadText (18004) + " 2"
			tbbProfile3.Text = .LoadText (18004) + " 3"
			tbbProfile4.Text = .LoadText (18004) + " 4"
			tbbProfile5.Text = .LoadText (18004) + " 5"
			' The sixth tab gets the same caption text as the others with the suffix " 6",
			' although its click selects ProfileID 6 and its own column layout.
			tbbBookmarks.Text = .LoadText (18004) + " 6"
		End With
	End Sub

	''' <summary>
	''' Stores the builder and loads its data at once; the list fills later, when ProfileDataLoaded
	''' is raised.
	''' </summary>
	Public Sub LoadData (ByVal ProfileB As Logbook.ProfileBuilder)
		TempBuilder = ProfileB
		Refresh ()
	End Sub

	''' <summary>
	''' Builds columns only on the first call, while the grid is still empty; after that the tab
	''' clicks rebuild the columns themselves before calling Refresh.
	''' </summary>
	Public Sub Refresh ()
		If grdProfileData.Columns.Count = 0 Then
			LoadGrid ()
		End If
		ProfileData.GetProfileData (TempBuilder)
	End Sub

	''' <summary>
	''' A ProfID equal to the current ProfileID leaves TempProfID at -1, so nothing is rebuilt
	''' before or after the copy. Otherwise the grid switches to ProfID's columns and then back.
	''' </summary>
	Public Sub CopyToClipboard (ByVal ProfID As Integer)
		Dim TempProfID As Integer = -1

		' For example, with profile 2 shown and ProfID 5, TempProfID becomes 2. The grid is then
		' built with profile 5's seven columns for the copy, and the restore step rebuilds the
		' columns for profile 2 and rebinds its rows.
		If ProfileID <> ProfID Then
			TempProfID = ProfileID
			ProfileID = ProfID
			LoadGrid ()
		End If

		ListViewData.ToClipboard (ProfileData (ProfID), grdProfileData.Columns)

		If TempProfID > -1 Then
			ProfileID = TempProfID
			LoadGrid ()
			' LoadGrid cleared ItemsSource, so the shown profile's rows must be bound again here.
			lstProfileData.ItemsSource = ProfileData (ProfileID)
		End If

	End Sub

	''' <summary>
	''' Uses the same temporary switch and restore of ProfileID as CopyToClipboard, so the printed
	''' headers belong to ProfID.
	''' </summary>
	Public Sub Print (ByVal ProfID As Integer, ByVal Title As String)
		Dim TempProfID As Integer = -1

		If ProfileID <> ProfID Then
			TempProfID = ProfileID
			ProfileID = ProfID
			LoadGrid ()
		End If

		Printing.Print.ListView (ProfileData (ProfID), grdProfileData.Columns, Title)

		If TempProfID > -1 Then
			ProfileID = TempProfID
			LoadGrid ()
			lstProfileData.ItemsSource = ProfileData (ProfileID)
		End If
	End Sub

	''' <summary>
	''' Same temporary column switch as CopyToClipboard; the CSV is written with ProfID's headers
	''' and rows.
	''' </summary>
	Public Sub ExportToCSV (ByVal ProfID As Integer, ByVal Filename As String)
		Dim TempProfID As Integer = -1

		If ProfileID <> ProfID Then
			TempProfID = ProfileID
			ProfileID = ProfID
			LoadGrid ()
		End If

		ListViewData.ToCSVFile (ProfileData (ProfID), grdProfileData.Columns, Filename)

		If TempProfID > -1 Then
			ProfileID = TempProfID
			LoadGrid ()
			lstProfileData.ItemsSource = ProfileData (ProfileID)
		End If
	End Sub

	''' <summary>
	''' Same column switch as the other exports. This one also rewrites the first field of some rows
	''' in place before writing and undoes that change afterwards.
	''' </summary>
	Public Sub ExportToExcel (ByVal ProfID As Integer, ByVal Filename As String)
		Dim TempProfID As Integer = -1

		If ProfileID <> ProfID Then
			TempProfID = ProfileID
			ProfileID = ProfID
			LoadGrid ()
		End If

		Dim TempData() As String
		' Records exactly which rows got the prefix so that only those are trimmed back, even if
		' other rows already begin with "00:".
		Dim Prefixed As New System.Collections.Generic.List(Of String())
		For Each TempData In ProfileData (ProfID)
			' Only a first field with exactly one colon is prefixed, e.g. "12:30" becomes
			' "00:12:30", while "01:12:30" is left alone. The prefix is removed again after
			' the export, so the shared rows keep their original values.
			If TempData (0).Count (Function (f As Char) f = ":"c) = 1 Then
				TempData (0) = "00:" + TempData (0)
				Prefixed.Add (TempData)
			End If
		Next
		' Finally runs the trim even when the Excel export throws, so the shared rows are never
		' left carrying the prefix.
		Try
			ListViewData.ToExcelFile (ProfileData (ProfID), grdProfileData.Columns, Filename)
		Finally
			For Each TempData In Prefixed
				' Substring(3) drops the three characters "00:" added above, e.g. "00:12:30"
				' returns to "12:30".
				TempData (0) = TempData (0).Substring (3)
			Next
		End Try

		If TempProfID > -1 Then
			ProfileID = TempProfID
			LoadGrid ()
			lstProfileData.ItemsSource = ProfileData (ProfileID)
		End If
	End Sub

	''' <summary>
	''' Same temporary column switch as CopyToClipboard, writing ProfID's rows as a text file.
	''' </summary>
	Public Sub ExportToText (ByVal ProfID As Integer, ByVal Filename As String)
		Dim TempProfID As Integer = -1

		If ProfileID <> ProfID Then
			TempProfID = ProfileID
			ProfileID = ProfID
			LoadGrid ()
		End If


		ListViewData.ToTextFile (ProfileData (ProfID), grdProfileData.Columns, Filename)

		If TempProfID > -1 Then
			ProfileID = TempProfID
			LoadGrid ()
			lstProfileData.ItemsSource = ProfileData (ProfileID)
		End If
	End Sub

#End Region

#Region "WithEvents"

	''' <summary>
	''' Rebinds the list to the rows of whichever profile is current when the data finishes loading.
	''' </summary>
	Private Sub ProfileData_ProfileDataLoaded () Handles ProfileData.ProfileDataLoaded
		Try
			' Setting ItemsSource to Nothing first makes the list drop its old binding even if the
			' same collection object comes back.
			lstProfileData.ItemsSource = Nothing
			lstProfileData.ItemsSource = ProfileData (ProfileID)
		Catch ex As Exception
		End Try
	End Sub

#End Region

#Region "RibbonChanges"

	''' <summary>
	''' The six tab handlers keep exactly one tab checked, set ProfileID, rebuild the columns and
	''' reload from TempBuilder. The order matters because Refresh skips LoadGrid once columns
	''' exist.
	''' </summary>
	Private Sub tbbProfile1_Click (sender As Object, e As RoutedEventArgs) Handles tbbProfile1.Click
		tbbProfile1.IsChecked = True
		tbbProfile2.IsChecked = False
		tbbProfile3.IsChecked = False
		tbbProfile4.IsChecked = False
		tbbProfile5.IsChecked = False
		tbbBookmarks.IsChecked = False

		ProfileID = 1

		LoadGrid ()
		Refresh ()
	End Sub

	''' <summary>
	''' Same pattern as the first tab, selecting the five-column layout of profile 2.
	''' </summary>
	Private Sub tbbProfile2_Click (sender As Object, e As RoutedEventArgs) Handles tbbProfile2.Click
		tbbProfile1.IsChecked = False
		tbbProfile2.IsChecked = True
		tbbProfile3.IsChecked = False
		tbbProfile4.IsChecked = False
		tbbProfile5.IsChecked = False
		tbbBookmarks.IsChecked = False

		ProfileID = 2

		LoadGrid ()
		Refresh ()
	End Sub

	''' <summary>
	''' Same pattern, selecting profile 3's five-column layout.
	''' </summary>
	Private Sub tbbProfile3_Click (sender As Object, e As RoutedEventArgs) Handles tbbProfile3.Click
		tbbProfile1.IsChecked = False
		tbbProfile2.IsChecked = False
		tbbProfile3.IsChecked = True
		tbbProfile4.IsChecked = False
		tbbProfile5.IsChecked = False
		tbbBookmarks.IsChecked = False

		ProfileID = 3

		LoadGrid ()
		Refresh ()
	End Sub

	''' <summary>
	''' Same pattern, selecting profile 4's four-column layout.
	''' </summary>
	Private Sub tbbProfile4_Click (sender As Object, e As RoutedEventArgs) Handles tbbProfile4.Click
		tbbProfile1.IsChecked = False
		tbbProfile2.IsChecked = False
		tbbProfile3.IsChecked = False
		tbbProfile4.IsChecked = True
		tbbProfile5.IsChecked = False
		tbbBookmarks.IsChecked = False

		ProfileID = 4

		LoadGrid ()
		Refresh ()
	End Sub

	''' <summary>
	''' Same pattern, selecting profile 5's seven-column layout.
	''' </summary>
	Private Sub tbbProfile5_Click (sender As Object, e As RoutedEventArgs) Handles tbbProfile5.Click
		tbbProfile1.IsChecked = False
		tbbProfile2.IsChecked = False
		tbbProfile3.IsChecked = False
		tbbProfile4.IsChecked = False
		tbbProfile5.IsChecked = True
		tbbBookmarks.IsChecked = False

		ProfileID = 5

		LoadGrid ()
		Refresh ()
	End Sub

	''' <summary>
	''' Same pattern, selecting ProfileID 6 and its three-column layout with wider columns.
	''' </summary>
	Private Sub tbbBookmarks_Click (sender As Object, e As RoutedEventArgs) Handles tbbBookmarks.Click
		tbbProfile1.IsChecked = False
		tbbProfile2.IsChecked = False
		tbbProfile3.IsChecked = False
		tbbProfile4.IsChecked = False
		tbbProfile5.IsChecked = False
		tbbBookmarks.IsChecked = True

		ProfileID = 6

		LoadGrid ()
		Refresh ()
	End Sub

#End Region

End Class

End Namespace
