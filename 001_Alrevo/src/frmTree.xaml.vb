' Builds a window that browses dives by category in a tree on the left and a ListView on the
' right. LoadRootTree creates one root per eTreeType in enum order, and the Tree* helper objects
' supply its child nodes. Deeper levels start as an empty placeholder node, and ExpandFolder
' replaces it when the node is expanded or selected. Each node carries a NodeData in its Tag,
' whose Tag string decides which query runs. ListFolder then shows either the node's children as
' summary rows (ColItem1) or its dives (ColItem2), which feed sorting, copying and opening the
' logbook.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Media
Imports Alrevo.Controls
Imports Alrevo.Statistics

Namespace Alrevo
Public Class frmTree

	' Declare structures
	Public Structure NodeData
		''' <summary>
		''' Text is the raw key passed back to the tree queries, such as a country name, a year, or
		''' a month number as a string; it is not always what the node displays.
		''' </summary>
		Dim Text As String
		''' <summary>
		''' Number of dives under this node, shown in parentheses and in the count column.
		''' </summary>
		Dim Count As Integer
		''' <summary>
		''' Kind of node, such as "Country", "City", "Year" or "Trip"; every Select Case in
		''' ExpandFolder, ListFolder and the double-click handler branches on this string.
		''' </summary>
		Dim Tag As String
		''' <summary>
		''' Only Trip, Shop and Fish nodes set a real ID, used to fetch their dives; all other nodes
		''' keep -1.
		''' </summary>
		Dim ID As Integer

		''' <summary>
		''' Used for every kind that is looked up by text, so ID is set to -1.
		''' </summary>
		Sub New(ByVal pText As String, ByVal pCount As Integer, ByVal pTag As String)
			Text = pText
			Count = pCount
			Tag = pTag
			ID = -1
		End Sub

		Sub New(ByVal pText As String, ByVal pCount As Integer, ByVal pTag As String, ByVal pID As Integer)
			Text = pText
			Count = pCount
			Tag = pTag
			ID = pID
		End Sub

		''' <summary>
		''' Builds the default node caption, e.g. Text "Egypt" with Count 12 gives "Egypt (12)".
		''' </summary>
		Public Overrides Function ToString() As String
			Return String.Format("{0} ({1})", Text, Count)
		End Function
	End Structure

	''' <summary>
	''' Common shape of both row types, so copy, double-click and selection code can treat any
	''' ListView row alike.
	''' </summary>
	Private Interface IColItem
		''' <summary>
		''' Text is compared with child node captions on double-click.
		''' </summary>
		ReadOnly Property Text() As String
		''' <summary>
		''' Tag holds a kind string for summary rows and a dive ID for dive rows; IsNumeric on it
		''' tells the two apart.
		''' </summary>
		Property Tag() As Object
		Function ToArray() As String()
	End Interface

	''' <summary>
	''' Summary row: a child node's caption and its dive count.
	''' </summary>
	Private Class ColItem1
		Implements IColItem

		''' <summary>
		''' Property names must stay in step with the "Col1"/"Col2" bindings and header Tags,
		''' because sorting uses the header Tag as the property name.
		''' </summary>
		Public Property Col1() As String
		Public Property Col2() As Integer
		Private _Tag As Object

		Public ReadOnly Property Text() As String Implements IColItem.Text
			Get
				Return Col1
			End Get
		End Property

		Public Property Tag() As Object Implements IColItem.Tag
			Get
				Return _Tag
			End Get
			Set(ByVal Value As Object)
				_Tag = Value
			End Set
		End Property

		''' <summary>
		''' Returns the values in column order for the clipboard export.
		''' </summary>
		Public Function ToArray() As String() Implements IColItem.ToArray
			Return New String() {Col1, Col2.ToString}
		End Function
	End Class

	''' <summary>
	''' Dive row: number, date, dive time, depth and place, matching the five columns ListFolder
	''' builds for leaf nodes.
	''' </summary>
	Private Class ColItem2
		Implements IColItem

		Public Property Col1() As Long
		Public Property Col2() As String
		Public Property Col3() As String
		''' <summary>
		''' Depth already converted to feet or rounded metres by ListFolder.
		''' </summary>
		Public Property Col4() As Double
		Public Property Col5() As String
		Private _Tag As Object

		Public ReadOnly Property Text() As String Implements IColItem.Text
			Get
				Return Col1.ToString
			End Get
		End Property

		Public Property Tag() As Object Implements IColItem.Tag
			Get
				Return _Tag
			End Get
			Set(ByVal Value As Object)
				_Tag = Value
			End Set
		End Property

		''' <summary>
		''' Returns the values in the same order as the five dive columns.
		''' </summary>
		Public Function ToArray() As String() Implements IColItem.ToArray
			Return New String() {Col1.ToString, Col2, Col3.ToString, Col4.ToString, Col5}
		End Function
	End Class

	' Declare sort class
	Private Class SortAdorner
		Inherits Adorner

		''' <summary>
		''' Direction is fixed at construction; a new adorner is made for each sort.
		''' </summary>
		Private m_Direction As ComponentModel.ListSortDirection
		''' <summary>
		''' Two 7 by 4 triangles: ascending points up, descending points down.
		''' </summary>
		Private Shared ascGeometry As Geometry = Geometry.Parse("M 0 4 L 3.5 0 L 7 4 Z")
		Private Shared descGeometry As Geometry = Geometry.Parse("M 0 0 L 3.5 4 L 7 0 Z")

		Public Property Direction() As ComponentModel.ListSortDirection
			Get
				Return m_Direction
			End Get
			Private Set(ByVal Value As ComponentModel.ListSortDirection)
				m_Direction = Value
			End Set
		End Property

		''' <summary>
		''' Attaches to the clicked column header.
		''' </summary>
		Public Sub New(ByVal element As UIElement, ByVal dir As ComponentModel.ListSortDirection)
			MyBase.New(element)
			Me.Direction = dir
		End Sub

		Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)
			MyBase.OnRender(drawingContext)

			' Skips drawing on headers narrower than 20 so the arrow never covers the header text.
			If (AdornedElement.RenderSize.Width >= 20) Then
				' Puts the arrow 15 from the right edge and roughly centred vertically, e.g. a
				' header 80 by 25 gives an offset of (65, 10).
				Dim transform As TranslateTransform = New TranslateTransform(AdornedElement.RenderSize.Width - 15, (AdornedElement.RenderSize.Height - 5) \ 2)
				drawingContext.PushTransform(transform)
				Dim geometry As Geometry = ascGeometry
				If (Me.Direction = ComponentModel.ListSortDirection.Descending) Then
					geometry = descGeometry
				End If
				drawingContext.DrawGeometry(Brushes.Black, Nothing, geometry)
				drawingContext.Pop()
			End If
		End Sub
	End Class

	''' <summary>
	''' Enum order must match the order in which LoadRootTree adds roots, because ExpandedTree uses
	''' the value as a root index.
	''' </summary>
	Enum eTreeType
		Locations
		Buddies
		DiveTypes
		Dates
		Equipment
		Trips
		Shops
		Fish
	End Enum
	''' <summary>
	''' Set on Loaded and cleared on first Closing so the window size is saved once.
	''' </summary>
	Private MeIsOpen As Boolean
	''' <summary>
	''' Data sources for each category; ExpandFolder and ListFolder query them by the NodeData text
	''' of the node and its ancestors.
	''' </summary>
	Private LocTree As New TreeLocations
	Private BuddyTree As New TreeBuddies
	Private TypeTree As New TreeDiveTypes
	Private DateTree As New TreeDates
	Private EquipTree As New TreeEquipment
	Private TripTree As New TreeTrips
	Private ShopTree As New TreeShops
	Private FishTree As New TreeFish
	''' <summary>
	''' Header and adorner of the current sort; both are replaced on every header click.
	''' </summary>
	Private ListViewSortCol As GridViewColumnHeader = Nothing
	Private ListViewSortAdorner As SortAdorner = Nothing
	''' <summary>
	''' Root expanded and selected by LoadRootTree; it is Locations unless set earlier.
	''' </summary>
	Private m_ExpandedTree As eTreeType = eTreeType.Locations
	Property ExpandedTree As eTreeType
		Get
			Return m_ExpandedTree
		End Get
		Set(ByVal Value As eTreeType)
			m_ExpandedTree = Value
			' When the roots are not built yet, only the stored value takes effect, and
			' LoadRootTree applies it later.
			If TreeView1.Items.Count > Value Then
				With CType(TreeView1.Items.Item(Value), TreeNode)
					.IsExpanded = True
					.IsSelected = True
				End With
			End If
		End Set
	End Property

	''' <summary>
	''' Translate runs before LoadRootTree so the root captions come from the loaded texts.
	''' </summary>
	Private Sub frmTree_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
		MeIsOpen = True
		' Restore size and location
		Tools.SystemTools.GetWindowSize(Me, System.Windows.WindowState.Normal, New Size(718, 508), Tools.SystemTools.GetCenterParent(Common.MainForm, Me))
		' Translate
		Translate()
		' Load tree
		LoadRootTree()

		' Change style for touch pads
		If Tools.SystemTools.RunsOnWin8 Then
			' Bases the item style on the application's ListViewItem style resource.
			ListView1.ItemContainerStyle.BasedOn = CType(Application.Current.TryFindResource(GetType(ListViewItem)), Style)
		End If
	End Sub

	' Handle key shortcuts
	Private Sub frmTree_KeyUp(ByVal sender As Object, ByVal e As Input.KeyEventArgs) Handles Me.KeyUp
		' Reload tree
		If e.Key = Input.Key.F5 Then
			LoadRootTree()
		End If
	End Sub

	' Remember size and location
	Private Sub frmTree_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
		' Prevents a second save of the window size if Closing fires again.
		If MeIsOpen Then
			MeIsOpen = False
			Tools.SystemTools.SetWindowSize(Me)
		End If
	End Sub

	''' <summary>
	''' Pulls captions for the title and toolbar buttons from the language texts; the refresh
	''' tooltip also shows the F5 shortcut.
	''' </summary>
	Private Sub Translate()
		With Common.lngDLL
			Title = .LoadText(11099)
			tbbExpandAll.Text = .LoadText(11100)
			tbbCollapseAll.Text = .LoadText(11101)
			tbbRefresh.Text = .LoadText(5203)
			tbbRefresh.ToolTip = Tools.SystemTools.GetShortcutString(.LoadText(5203), System.Windows.Forms.Shortcut.F5)
			tbbCopy.Text = .LoadText(18096)  ' Copy
			tbbLogbook.Text = .LoadText(11057)
		End With
	End Sub

	' Load root nodes
	Private Sub LoadRootTree()
		' Rebuilds the whole tree, so any lazily filled levels are discarded and reloaded on
		' demand. Each root gets a NodeData with count 0 and a kind string of its own.
		Dim NextNode As TreeNode
		Dim PlaceData As NodeData

		' Empty tree
		TreeView1.Items.Clear()

		' Locations
		Dim NewNode As New TreeNode(Common.lngDLL.LoadText(9000))
		' Every node gets the Expanding handler so placeholder levels are filled on demand.
		AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
		NewNode.Tag = New NodeData("Locations", 0, "Locations")
		TreeView1.Items.Add(NewNode)
		' Countries get a placeholder child, so they show an expander until their cities are
		' loaded.
		For Each cntItem As KeyValuePair(Of Logbook.Country, Integer) In LocTree.GetCountries
			PlaceData = New NodeData(cntItem.Key.ToString, cntItem.Value, "Country")
			NextNode = New TreeNode(PlaceData.ToString)
			AddHandler NextNode.Expanding, AddressOf TreeView1_BeforeExpand
			NextNode.Tag = PlaceData
			' Placeholder
			NextNode.Items.Add(New TreeNode)
			NewNode.Items.Add(NextNode)
		Next cntItem
		' Only the root matching m_ExpandedTree is opened and selected, and that selection also
		' lists its children.
		If m_ExpandedTree = eTreeType.Locations Then
			NewNode.IsExpanded = True
			NewNode.IsSelected = True
		End If

		' Buddies
		NewNode = New TreeNode(Common.lngDLL.LoadText(10000))
		AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
		NewNode.Tag = New NodeData("Buddies", 0, "Buddies")
		TreeView1.Items.Add(NewNode)
		' Buddy nodes get no placeholder, so they stay leaves and selecting one lists that buddy's
		' dives.
		For Each cntItem As KeyValuePair(Of String, Integer) In BuddyTree.GetBuddies
			PlaceData = New NodeData(cntItem.Key, cntItem.Value, "Buddy")
			NextNode = New TreeNode(PlaceData.ToString)
			AddHandler NextNode.Expanding, AddressOf TreeView1_BeforeExpand
			NextNode.Tag = PlaceData
			NewNode.Items.Add(NextNode)
		Next cntItem
		If m_ExpandedTree = eTreeType.Buddies Then
			NewNode.IsExpanded = True
			NewNode.IsSelected = True
		End If

		' Dive Types
		NewNode = New TreeNode(Common.lngDLL.LoadText(11065))
		AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
		NewNode.Tag = New NodeData("Dive Types", 0, "Divetypes")
		TreeView1.Items.Add(NewNode)
		For Each cntItem As KeyValuePair(Of String, Integer) In TypeTree.GetDiveTypes
			PlaceData = New NodeData(cntItem.Key, cntItem.Value, "Divetype")
			NextNode = New TreeNode(PlaceData.ToString)
			AddHandler NextNode.Expanding, AddressOf TreeView1_BeforeExpand
			NextNode.Tag = PlaceData
			NewNode.Items.Add(NextNode)
		Next cntItem
		If m_ExpandedTree = eTreeType.DiveTypes Then
			NewNode.IsExpanded = True
			NewNode.IsSelected = True
		End If

		' Dates
		NewNode = New TreeNode(Common.lngDLL.LoadText(18008, True))
		AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
		NewNode.Tag = New NodeData("Years", 0, "Dates")
		TreeView1.Items.Add(NewNode)
		' Years get a placeholder so their months load only when needed.
		For Each cntItem As KeyValuePair(Of Integer, Integer) In DateTree.GetYears
			PlaceData = New NodeData(cntItem.Key.ToString, cntItem.Value, "Year")
			NextNode = New TreeNode(PlaceData.ToString)
			AddHandler NextNode.Expanding, AddressOf TreeView1_BeforeExpand
			NextNode.Tag = PlaceData
			' Placeholder
			NextNode.Items.Add(New TreeNode)
			NewNode.Items.Add(NextNode)
		Next cntItem
		If m_ExpandedTree = eTreeType.Dates Then
			NewNode.IsExpanded = True
			NewNode.IsSelected = True
		End If

		' Equipment
		NewNode = New TreeNode(Common.lngDLL.LoadText(2066))
		AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
		NewNode.Tag = New NodeData("Equipment", 0, "Equipment")
		TreeView1.Items.Add(NewNode)
		For Each cntItem As KeyValuePair(Of String, Integer) In EquipTree.GetEquipment
			PlaceData = New NodeData(cntItem.Key, cntItem.Value, "Equipment")
			' The caption is formatted for display, while NodeData.Text keeps the raw equipment
			' key used by GetDives.
			NextNode = New TreeNode(EquipTree.FormatEquipment(PlaceData.ToString))
			AddHandler NextNode.Expanding, AddressOf TreeView1_BeforeExpand
			NextNode.Tag = PlaceData
			NewNode.Items.Add(NextNode)
		Next cntItem
		If m_ExpandedTree = eTreeType.Equipment Then
			NewNode.IsExpanded = True
			NewNode.IsSelected = True
		End If

		' Trips
		NewNode = New TreeNode(Common.lngDLL.LoadText(4587))
		AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
		NewNode.Tag = New NodeData("Trips", 0, "Trips")
		TreeView1.Items.Add(NewNode)
		For Each cntItem As KeyValuePair(Of Logbook.Trip, Integer) In TripTree.GetTrip
			' Trips are stored with their ID because their dives are fetched by ID, not by
			' caption.
			PlaceData = New NodeData(cntItem.Key.ToString, cntItem.Value, "Trip", cntItem.Key.ID)
			NextNode = New TreeNode(PlaceData.ToString)
			AddHandler NextNode.Expanding, AddressOf TreeView1_BeforeExpand
			NextNode.Tag = PlaceData
			NewNode.Items.Add(NextNode)
		Next cntItem
		If m_ExpandedTree = eTreeType.Trips Then
			NewNode.IsExpanded = True
			NewNode.IsSelected = True
		End If

		' Shops
		NewNode = New TreeNode(Common.lngDLL.LoadText(4586))
		AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
		NewNode.Tag = New NodeData("Shops", 0, "Shops")
		TreeView1.Items.Add(NewNode)
		For Each cntItem As KeyValuePair(Of Logbook.Shop, Integer) In ShopTree.GetShop
			PlaceData = New NodeData(cntItem.Key.ToString, cntItem.Value, "Shop", cntItem.Key.ID)
			NextNode = New TreeNode(PlaceData.ToString)
			AddHandler NextNode.Expanding, AddressOf TreeView1_BeforeExpand
			NextNode.Tag = PlaceData
			NewNode.Items.Add(NextNode)
		Next cntItem
		If m_ExpandedTree = eTreeType.Shops Then
			NewNode.IsExpanded = True
			NewNode.IsSelected = True
		End If

		' Fish
		NewNode = New TreeNode(Common.lngDLL.LoadText(4594))
		AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
		NewNode.Tag = New NodeData("Fish", 0, "Fish")
		TreeView1.Items.Add(NewNode)
		For Each cntItem As KeyValuePair(Of Logbook.Fish, Integer) In FishTree.GetFish
			PlaceData = New NodeData(cntItem.Key.ToString, cntItem.Value, "Fish", cntItem.Key.ID)
			NextNode = New TreeNode(PlaceData.ToString)
			AddHandler NextNode.Expanding, AddressOf TreeView1_BeforeExpand
			NextNode.Tag = PlaceData
			NewNode.Items.Add(NextNode)
		Next cntItem
		If m_ExpandedTree = eTreeType.Fish Then
			NewNode.IsExpanded = True
			NewNode.IsSelected = True
		End If
	End Sub

	' Expand folder
	Private Sub ExpandFolder(ByVal CurNode As TreeNode, ByVal ExpandTree As Boolean)
		' Replaces the node's children, normally the placeholder, with real child nodes built from
		' the tree query for the node's kind. Kinds not listed leave the node empty.
		Dim NewNode As TreeNode

		' Clear tree
		CurNode.Items.Clear()

		' NodeData is a structure, so the boxed Tag is cast back to read its kind.
		Select Case CType(CurNode.Tag, NodeData).Tag
			Case "Country"
				Dim PlaceData As NodeData
				For Each cntItem As KeyValuePair(Of Logbook.City, Integer) In LocTree.GetCities(CType(CurNode.Tag, NodeData).Text)

					' Add node
					PlaceData = New NodeData(cntItem.Key.ToString, cntItem.Value, "City")
					NewNode = New TreeNode(PlaceData.ToString)
					AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
					NewNode.Tag = PlaceData

					' Placeholder
					NewNode.Items.Add(New TreeNode)

					CurNode.Items.Add(NewNode)
				Next cntItem
			Case "City"
				Dim PlaceData As NodeData

				' Places need both the country, from the parent node, and the city, since city
				' names alone are not used as keys. Places get no placeholder and are leaves.
				For Each cntItem As KeyValuePair(Of Logbook.Place, Integer) In LocTree.GetPlaces(CType(CurNode.ParentNode.Tag, NodeData).Text, CType(CurNode.Tag, NodeData).Text)

					' Add node
					PlaceData = New NodeData(cntItem.Key.ToString, cntItem.Value, "Place")
					NewNode = New TreeNode(PlaceData.ToString)
					AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
					NewNode.Tag = PlaceData

					CurNode.Items.Add(NewNode)
				Next cntItem
			Case "Buddy"
				Dim PlaceData As NodeData

				For Each cntItem As KeyValuePair(Of String, Integer) In BuddyTree.GetCountries(CType(CurNode.Tag, NodeData).Text)

					' Add node
					PlaceData = New NodeData(cntItem.Key, cntItem.Value, "BuddyCountry")
					NewNode = New TreeNode(PlaceData.ToString)
					AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
					NewNode.Tag = PlaceData

					' Placeholder
					NewNode.Items.Add(New TreeNode)

					CurNode.Items.Add(NewNode)
				Next cntItem
			Case "BuddyCountry"
				Dim PlaceData As NodeData

				' Buddy cities are queried by buddy (parent) and country (this node).
				For Each cntItem As KeyValuePair(Of String, Integer) In BuddyTree.GetCities(CType(CurNode.ParentNode.Tag, NodeData).Text, CType(CurNode.Tag, NodeData).Text)

					' Add node
					PlaceData = New NodeData(cntItem.Key, cntItem.Value, "BuddyCity")
					NewNode = New TreeNode(PlaceData.ToString)
					AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
					NewNode.Tag = PlaceData

					' Placeholder
					NewNode.Items.Add(New TreeNode)

					CurNode.Items.Add(NewNode)
				Next cntItem
			Case "BuddyCity"
				Dim PlaceData As NodeData

				' Walks two levels up for the buddy and one up for the country, so the node depth
				' must stay buddy, country, city.
				For Each cntItem As KeyValuePair(Of String, Integer) In BuddyTree.GetPlaces(CType(CurNode.ParentNode.ParentNode.Tag, NodeData).Text, CType(CurNode.ParentNode.Tag, NodeData).Text, CType(CurNode.Tag, NodeData).Text)

					' Add node
					PlaceData = New NodeData(cntItem.Key, cntItem.Value, "BuddyPlace")
					NewNode = New TreeNode(PlaceData.ToString)
					AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
					NewNode.Tag = PlaceData

					CurNode.Items.Add(NewNode)
				Next cntItem
			Case "Year"
				Dim PlaceData As NodeData
				Dim CurDate As DateTime
				Dim MonthID As Integer

				' The year text is converted back to a number to query its months.
				For Each cntItem As KeyValuePair(Of Integer, Integer) In DateTree.GetMonth(CInt(CType(CurNode.Tag, NodeData).Text))

					' Return month name
					MonthID = cntItem.Key
					PlaceData = New NodeData(MonthID.ToString, cntItem.Value, "Month")
					' Builds a date only to get the month name, e.g. year "2015" and key 3 give
					' the first of March 2015, shown as the culture's name for March.
					CurDate = New DateTime(CInt(CType(CurNode.Tag, NodeData).Text), cntItem.Key, 1)

					' Add node
					NewNode = New TreeNode(CurDate.ToString("MMMM") + " (" + PlaceData.Count.ToString + ")")
					AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
					NewNode.Tag = PlaceData

					CurNode.Items.Add(NewNode)
				Next cntItem
			Case "Month"
				Dim PlaceData As NodeData
				Dim CurDate As DateTime
				Dim DiveDay As Integer

				' Days need the year from the parent node and the month from this node.
				For Each cntItem As KeyValuePair(Of Integer, Integer) In DateTree.GetDays(CInt(CType(CurNode.ParentNode.Tag, NodeData).Text), CInt(CType(CurNode.Tag, NodeData).Text))

					DiveDay = cntItem.Key
					PlaceData = New NodeData(DiveDay.ToString, cntItem.Value, "Day")
					CurDate = New DateTime(CInt(CType(CurNode.ParentNode.Tag, NodeData).Text), CInt(CType(CurNode.Tag, NodeData).Text), cntItem.Key)

					' Add node
					NewNode = New TreeNode(CurDate.ToShortDateString + " (" + PlaceData.Count.ToString + ")")
					AddHandler NewNode.Expanding, AddressOf TreeView1_BeforeExpand
					NewNode.Tag = PlaceData

					CurNode.Items.Add(NewNode)
				Next cntItem
		End Select
	End Sub

	''' <summary>
	''' Fills the ListView for the selected node. A node with children shows one summary row per
	''' child; a leaf shows its dives.
	''' </summary>
	Private Sub ListFolder(ByVal CurNode As TreeNode)
		Dim NodeTitle As String
		Dim CurDate As DateTime
		Dim PlaceData As NodeData

		' Empty list
		ListView1.Items.Clear()
		grdColumns.Columns.Clear()

		' Add items
		If CurNode.Items.Count > 0 Then
			' The logbook button only applies to dive lists.
			tbbLogbook.Visibility = Visibility.Collapsed

			' The first column is titled with the node's own caption, and its header Tag names the
			' property to sort on.
			Dim hdrColumn As New GridViewColumnHeader() With {.Content = CurNode.Header, .Tag = "Col1"}
			AddHandler hdrColumn.Click, AddressOf ListView1_ColumnHeaderClick
			grdColumns.Columns.Add(New GridViewColumn() With {.Header = hdrColumn, .Width = 300, .DisplayMemberBinding = New Binding("Col1")})
			hdrColumn = New GridViewColumnHeader() With {.Content = Common.lngDLL.LoadText(11080), .Tag = "Col2"}
			AddHandler hdrColumn.Click, AddressOf ListView1_ColumnHeaderClick
			' The count column uses the right-aligned template and header style from ListView1's
			' resources.
			grdColumns.Columns.Add(New GridViewColumn() With {.Header = hdrColumn, .Width = 80, .CellTemplate = CType(ListView1.Resources("RightColumn"), DataTemplate), .HeaderContainerStyle = CType(ListView1.Resources("RightColumnHeader"), Style)})

			For Each defNode As TreeNode In CurNode.Items
				PlaceData = CType(defNode.Tag, NodeData)
				' Rebuilds each child caption without its count so the row text matches what the
				' double-click handler recomputes.
				Select Case CType(CurNode.Tag, NodeData).Tag
					Case "Year"
						CurDate = New DateTime(CInt(CType(CurNode.Tag, NodeData).Text), CInt(CType(defNode.Tag, NodeData).Text), 1)
						NodeTitle = CurDate.ToString("MMMM")    ' Month
					Case "Month"
						CurDate = New DateTime(CInt(CType(CurNode.ParentNode.Tag, NodeData).Text), CInt(CType(CurNode.Tag, NodeData).Text), CInt(CType(defNode.Tag, NodeData).Text))
						NodeTitle = CurDate.ToShortDateString
					Case "Equipment"
						NodeTitle = EquipTree.FormatEquipment(PlaceData.Text)    ' Equipment
					Case Else
						NodeTitle = PlaceData.Text
				End Select
				' Tag gets the kind string, which is not numeric, so selecting a summary row opens
				' nothing.
				Dim NewItem As New ColItem1 With {.Col1 = NodeTitle, .Col2 = PlaceData.Count, .Tag = PlaceData.Tag}
				ListView1.Items.Add(NewItem)
			Next defNode
		Else
			Dim lstDives As List(Of Logbook.Dive)

			tbbLogbook.Visibility = Visibility.Visible

			' Add columns
			Dim hdrColumn As New GridViewColumnHeader() With {.Content = Common.lngDLL.LoadText(18503), .Tag = "Col1"}
			AddHandler hdrColumn.Click, AddressOf ListView1_ColumnHeaderClick
			grdColumns.Columns.Add(New GridViewColumn() With {.Header = hdrColumn, .Width = 80, .DisplayMemberBinding = New Binding("Col1")})
			hdrColumn = New GridViewColumnHeader() With {.Content = Common.lngDLL.LoadText(18008, True), .Tag = "Col2"}
			AddHandler hdrColumn.Click, AddressOf ListView1_ColumnHeaderClick
			grdColumns.Columns.Add(New GridViewColumn() With {.Header = hdrColumn, .Width = 100, .DisplayMemberBinding = New Binding("Col2")})
			hdrColumn = New GridViewColumnHeader() With {.Content = Common.lngDLL.LoadText(18010, True), .Tag = "Col3"}
			AddHandler hdrColumn.Click, AddressOf ListView1_ColumnHeaderClick
			grdColumns.Columns.Add(New GridViewColumn() With {.Header = hdrColumn, .Width = 90, .DisplayMemberBinding = New Binding("Col3")})
			hdrColumn = New GridViewColumnHeader() With {.Content = Common.lngDLL.LoadText(18011, True), .Tag = "Col4"}
			AddHandler hdrColumn.Click, AddressOf ListView1_ColumnHeaderClick
			grdColumns.Columns.Add(New GridViewColumn() With {.Header = hdrColumn, .Width = 90, .DisplayMemberBinding = New Binding("Col4")})
			hdrColumn = New GridViewColumnHeader() With {.Content = Common.lngDLL.LoadText(18014, True), .Tag = "Col5"}
			AddHandler hdrColumn.Click, AddressOf ListView1_ColumnHeaderClick
			grdColumns.Columns.Add(New GridViewColumn() With {.Header = hdrColumn, .Width = 180, .DisplayMemberBinding = New Binding("Col5")})

			' Get dives
			Select Case CType(CurNode.Tag, NodeData).Tag
				' A place needs country (grandparent), city (parent) and place text.
				Case "Place"
					lstDives = LocTree.GetDives(CType(CurNode.ParentNode.ParentNode.Tag, NodeData).Text, CType(CurNode.ParentNode.Tag, NodeData).Text, CType(CurNode.Tag, NodeData).Text)
				Case "Buddy"
					lstDives = BuddyTree.GetDives(CType(CurNode.Tag, NodeData).Text)
				Case "BuddyPlace"
					' Buddy places need four levels: buddy, country, city and place.
					lstDives = BuddyTree.GetDives(CType(CurNode.ParentNode.ParentNode.ParentNode.Tag, NodeData).Text, CType(CurNode.ParentNode.ParentNode.Tag, NodeData).Text, CType(CurNode.ParentNode.Tag, NodeData).Text, CType(CurNode.Tag, NodeData).Text)
				Case "Divetype"
					lstDives = TypeTree.GetDives(CType(CurNode.Tag, NodeData).Text)
				Case "Month"
					lstDives = DateTree.GetDives(CInt(CType(CurNode.ParentNode.Tag, NodeData).Text), CInt(CType(CurNode.Tag, NodeData).Text))
				Case "Day"
					' Day dives are found by the full date rebuilt from the year, month and day
					' nodes.
					CurDate = New DateTime(CInt(CType(CurNode.ParentNode.ParentNode.Tag, NodeData).Text), CInt(CType(CurNode.ParentNode.Tag, NodeData).Text), CInt(CType(CurNode.Tag, NodeData).Text))
					lstDives = DateTree.GetDives(CurDate)
				Case "Equipment"
					lstDives = EquipTree.GetDives(CType(CurNode.Tag, NodeData).Text)
				Case "Trip"
					' Trip, Shop and Fish look up dives by stored ID.
					lstDives = TripTree.GetDives(CType(CurNode.Tag, NodeData).ID)
				Case "Shop"
					lstDives = ShopTree.GetDives(CType(CurNode.Tag, NodeData).ID)
				Case "Fish"
					lstDives = FishTree.GetDives(CType(CurNode.Tag, NodeData).ID)
				Case Else
					' Unknown kinds, including empty roots, give an empty list rather than leaving
					' lstDives unset.
					lstDives = New List(Of Logbook.Dive)
			End Select

			For Each cntDive As Logbook.Dive In lstDives
				' Tag holds the dive ID, which selection and double-click pass on to the main
				' window.
				Dim NewItem As New ColItem2 With {.Tag = cntDive.ID, .Col1 = cntDive.Number, .Col2 = Converter.Format.ToDateString(cntDive.Divedate), .Col3 = Converter.Format.ToDiveTimeString(cntDive.Divetime, Common.DiveTimeSeconds)}
				If Common.UnitFeet Then
					' In feet the depth is rounded to a whole number; in metres it keeps one
					' decimal, e.g. 18.34 becomes 18.3.
					NewItem.Col4 = Math.Round(Calculations.Units.ToFeet(cntDive.Depth))
				Else
					NewItem.Col4 = Math.Round(cntDive.Depth, 1)
				End If
				NewItem.Col5 = cntDive.Place
				ListView1.Items.Add(NewItem)
			Next cntDive
		End If
	End Sub

	''' <summary>
	''' Recursively sets IsExpanded on every node of the collection and on each node's children.
	''' </summary>
	Private Sub ExpandAllNodes(ByVal Nodes As ItemCollection, ByVal IsExpanded As Boolean)
		For Each cntNode As TreeNode In Nodes
			cntNode.IsExpanded = IsExpanded
			If cntNode.Items.Count > 0 Then ExpandAllNodes(cntNode.Items, IsExpanded)
		Next cntNode
	End Sub

	' Fill node before it expands
	Private Sub TreeView1_BeforeExpand(ByVal sender As Object, ByVal e As RoutedEventArgs)
		' Handler for every node's Expanding event.
		Dim CurNode As TreeNode = CType(sender, TreeNode)

		If CurNode.Items.Count > 0 Then
			' Expand node if the first item is a placeholder
			If CurNode.Items(0).Tag Is Nothing Then
				ExpandFolder(CurNode, True)
			End If
		End If
	End Sub

	Private Sub TreeView1_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object)) Handles TreeView1.SelectedItemChanged
		' NewValue can be Nothing, for example while LoadRootTree clears the tree.
		Dim NewNode As TreeNode = CType(e.NewValue, TreeNode)

		If Not NewNode Is Nothing Then
			If NewNode.Items.Count > 0 Then
				' Check if node contains a placeholder
				If CType(NewNode.Items.Item(0), TreeNode).Tag Is Nothing Then
					ExpandFolder(NewNode, False)
				End If
			End If

			ListFolder(NewNode)
		End If
	End Sub

	Private Sub ListView1_MouseDoubleClick(ByVal sender As Object, ByVal e As Input.MouseButtonEventArgs)
		' On a summary list, moves the tree to the child matching the row; on a dive list, opens
		' the logbook at that dive.
		Dim CurNode As TreeNode = CType(TreeView1.SelectedItem, TreeNode)
		Dim ListItem As IColItem = CType(ListView1.SelectedItem, IColItem)

		If Not ListItem Is Nothing Then
			If CurNode.Items.Count > 0 Then
				Dim CurDate As DateTime
				Dim CurText As String
				Dim NodeText As String
				Dim PlaceData As NodeData

				For Each cntNode As TreeNode In CurNode.Items
					' The caption is rebuilt the same way ListFolder did, so the row text and the
					' node text compare equal.
					CurText = ListItem.Text
					PlaceData = CType(cntNode.Tag, NodeData)
					Select Case CType(CurNode.Tag, NodeData).Tag
						Case "Year"
							CurDate = New DateTime(CInt(CType(CurNode.Tag, NodeData).Text), CInt(CType(cntNode.Tag, NodeData).Text), 1)
							NodeText = CurDate.ToString("MMMM")    ' Month
						Case "Month"
							CurDate = New DateTime(CInt(CType(CurNode.ParentNode.Tag, NodeData).Text), CInt(CType(CurNode.Tag, NodeData).Text), CInt(CType(cntNode.Tag, NodeData).Text))
							NodeText = CurDate.ToShortDateString
						Case "Equipment"
							NodeText = EquipTree.FormatEquipment(PlaceData.Text)    ' Equipment
						Case Else
							NodeText = PlaceData.Text
					End Select

					If CurText = NodeText Then
						' Selecting the child raises SelectedItemChanged, which fills and lists
						' it.
						cntNode.IsSelected = True
						' The parent is the current node; it is expanded so the newly selected
						' child is visible.
						cntNode.ParentNode.IsExpanded = True
						Exit For
					End If
				Next cntNode
			ElseIf IsNumeric(ListItem.Tag) Then
				Common.MainForm.OpenLogbookWindow(CInt(ListItem.Tag))
			End If
		End If
	End Sub

	Private Sub ListView1_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles ListView1.SelectionChanged
		' Only dive lists, shown for leaf nodes, sync the main window to the selected dive.
		If CType(TreeView1.SelectedItem, TreeNode).Items.Count = 0 Then
			If ListView1.SelectedItems.Count > 0 Then
				If IsNumeric(CType(ListView1.SelectedItem, IColItem).Tag) Then Common.MainForm.ShowDiveInLogbookWindow(CInt(CType(ListView1.SelectedItem, IColItem).Tag))
			End If
		End If
	End Sub

	' Sort list by column
	Private Sub ListView1_ColumnHeaderClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
		' The header Tag, such as "Col3", is the row property to sort by.
		Dim newSortCol As GridViewColumnHeader = TryCast(sender, GridViewColumnHeader)
		Dim newSortTag As String = newSortCol.Tag.ToString
		Dim adLayer As AdornerLayer

		' Removes the previous arrow and sort before applying the new one, so only one sort is
		' ever active.
		If Not ListViewSortCol Is Nothing Then
			adLayer = AdornerLayer.GetAdornerLayer(ListViewSortCol)
			If Not adLayer Is Nothing Then adLayer.Remove(ListViewSortAdorner)
			ListView1.Items.SortDescriptions.Clear()
		End If

		' Find sort direction
		Dim sortDir As ListSortDirection = ListSortDirection.Ascending
		' Toggles direction when the same column is clicked while ascending; a second click
		' returns it to ascending, and a new column always starts ascending.
		If ListViewSortCol Is newSortCol AndAlso ListViewSortAdorner.Direction = sortDir Then sortDir = ListSortDirection.Descending

		ListViewSortCol = newSortCol
		ListViewSortAdorner = New SortAdorner(ListViewSortCol, sortDir)
		AdornerLayer.GetAdornerLayer(ListViewSortCol).Add(ListViewSortAdorner)
		' Sorts through the items' default view by property name, so the Tag must match a ColItem
		' property.
		ListView1.Items.SortDescriptions.Add(New ComponentModel.SortDescription(newSortTag, sortDir))
	End Sub

	Private Sub tbbExpandAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles tbbExpandAll.Click
		' Shows a wait cursor while every node is expanded; setting Nothing restores the normal
		' cursor.
		Cursor = Input.Cursors.Wait
		ExpandAllNodes(TreeView1.Items, True)
		Cursor = Nothing
	End Sub

	Private Sub tbbCollapseAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles tbbCollapseAll.Click
		Cursor = Input.Cursors.Wait
		ExpandAllNodes(TreeView1.Items, False)
		Cursor = Nothing
	End Sub

	Private Sub tbbRefresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles tbbRefresh.Click
		LoadRootTree()
	End Sub

	''' <summary>
	''' Copies the current rows and column titles to the clipboard through the export helper.
	''' </summary>
	Private Sub tbbCopy_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles tbbCopy.Click
		Dim lstItems As New List(Of String())
		' This local collection shadows the grid field, which is reached below through
		' Me.grdColumns.
		Dim grdColumns As New GridViewColumnCollection

		For Each cntItem As IColItem In ListView1.Items
			lstItems.Add(cntItem.ToArray)
		Next cntItem

		For Each cntColumn As GridViewColumn In Me.grdColumns.Columns
			' Only the header content is copied into new columns, since a column header belongs to
			' one view at a time.
			grdColumns.Add(New GridViewColumn() With {.Header = CType(cntColumn.Header, GridViewColumnHeader).Content})
		Next cntColumn

		Export.ListViewData.ToClipboard(lstItems, grdColumns)
	End Sub

	' Open Logbook window
	Private Sub tbbLogbook_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles tbbLogbook.Click
		If ListView1.SelectedItems.Count = 0 AndAlso ListView1.Items.Count > 0 Then
			' Selecting the first row also raises SelectionChanged, which shows that dive in the
			' logbook window.
			ListView1.SelectedIndex = 0
		End If

		If ListView1.SelectedItems.Count > 0 Then
			' The Tag is numeric only on dive rows, so summary rows open nothing.
			If IsNumeric(CType(ListView1.SelectedItems(0), IColItem).Tag) Then
				Common.MainForm.OpenLogbookWindow(CInt(CType(ListView1.SelectedItems(0), IColItem).Tag))
			End If
		End If
	End Sub

End Class
End Namespace
