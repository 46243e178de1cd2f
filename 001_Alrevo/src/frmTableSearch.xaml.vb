' A search-and-replace dialog that only gathers options and hands them to its owner through
' events; it never searches itself. One shared input grid, grdSearch, is moved between the Search
' and Replace tabs, and the replace-only controls are shown only on the Replace tab. Search and
' Replace All disable the action buttons until the owner calls SearchEnded. ReplaceEnabled and
' StartWithReplace are meant to be set before the window loads, and setting ReplaceEnabled to
' False forces the Search tab.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Alrevo
Public Class frmTableSearch

#Region "Public variables & properties"
    ''' <summary>
    ''' Search arguments and Events
    ''' </summary>
    Public Class SearchEventArgs
        ''' <summary>
        ''' Values match the item order that Translate adds to cmbCompare, because the combo's
        ''' SelectedIndex is passed straight into this enum. Index 2, for example, arrives as
        ''' StartsWith.
        ''' </summary>
        Public Enum eSearchComparer
            Contains = 0
            ExactMatch = 1
            StartsWith = 2
            EndsWith = 3
        End Enum
        ''' <summary>
        ''' Values must match the item order of cmbLocation, whose SelectedIndex is passed in as
        ''' this enum.
        ''' </summary>
        Public Enum eSearchIn
            Table = 0
            Column = 1
        End Enum
        Public Sub New()
        End Sub
        Public Sub New(pSearchString As String, pReplaceString As String, pSearchComparer As eSearchComparer, pSearchIn As eSearchIn, pReplaceAll As Boolean, pCaseSensitive As Boolean)
            SearchString = pSearchString
            ReplaceString = pReplaceString
            SearchComparer = pSearchComparer
            SearchIn = pSearchIn
            ReplaceAll = pReplaceAll
            CaseSensitive = pCaseSensitive
        End Sub
        Public Property SearchString As String = ""
        Public Property ReplaceString As String = ""
        ''' <summary>
        ''' ExactMatch agrees with the default selection of index 1 that Translate gives cmbCompare.
        ''' </summary>
        Public Property SearchComparer As eSearchComparer = frmTableSearch.SearchEventArgs.eSearchComparer.ExactMatch
        Public Property SearchIn As eSearchIn = eSearchIn.Table
        Public Property ReplaceAll As Boolean = False
        Public Property CaseSensitive As Boolean = False
    End Class
    Public Event SearchClicked(e As SearchEventArgs)
    Public Event ReplaceClicked(e As SearchEventArgs)
    Public Event EnableEditMode()

    ''' <summary>
    ''' Turning replace off switches back to the Search tab. The replace buttons themselves are not
    ''' disabled, and the Replace tab can still be selected.
    ''' </summary>
    Public Property ReplaceEnabled As Boolean
        Set(value As Boolean)
            m_ReplaceEnabled = value
            If Not m_ReplaceEnabled Then
                TabControl1.SelectedIndex = 0
            End If
        End Set
        Get
            Return m_ReplaceEnabled
        End Get
    End Property
    Dim m_ReplaceEnabled As Boolean = True
    Public Property StartWithReplace As Boolean
        Set(value As Boolean)
            m_StartWithReplace = value
        End Set
        Get
            Return m_StartWithReplace
        End Get
    End Property
    Dim m_StartWithReplace As Boolean = False
#End Region

#Region "Local variables"
    Dim SearchTabText As String = Common.lngDLL.LoadText(2072) ' "Search"
    Dim ReplaceTabText As String = Common.lngDLL.LoadText(3015) ' "Replace" 
#End Region

#Region "Form actions"
    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Executed on Form Load
    ''' </summary>
    Private Sub frmTableSearch_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The location list is not filled here, so an empty list keeps SelectedIndex at -1, and
        ' that -1 is passed on as SearchIn.
        If cmbLocation.Items.Count > 0 Then cmbLocation.SelectedIndex = 0
        'Translate
        Translate()
        ToggleVisibleItems()
        ' Selecting tab 1 fires TabControl1_SelectionChanged, which moves the grid and shows the
        ' replace controls.
        If m_StartWithReplace Then TabControl1.SelectedIndex = 1
        cmbSearch.Focus()
    End Sub '(Form_Load)
    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Executed on FormClosing
    ''' </summary>
    Private Sub frmTableSearch_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Gives keyboard focus back to the owning window when the dialog closes.
        If Owner IsNot Nothing Then Owner.Focus()       ' fixed focus
    End Sub '(frmTableSearch_Closing)
    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Executed on Index Change
    ''' </summary>
    Private Sub TabControl1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TabControl1.SelectionChanged
        ' SelectionChanged is a routed event, so selection changes in the combo boxes inside the
        ' grid bubble up to here and must be ignored.
        If e.OriginalSource IsNot TabControl1 Then
            '   Event received from Textboxes of 
            '   Grid in tabpage Searchchanged
        Else
            If TabControl1.SelectedIndex = 1 Then
                ' Asks the owner to enter edit mode, but the Replace tab is still shown whatever
                ' the owner does.
                If Not m_ReplaceEnabled Then RaiseEvent EnableEditMode()
                ' A WPF element can have only one parent, so the grid is detached from one tab
                ' before it is assigned to the other.
                tabSearch.Content = Nothing
                tabReplace.Content = grdSearch
            Else
                tabSearch.Content = grdSearch
                tabReplace.Content = Nothing
            End If
            ToggleVisibleItems()
        End If
    End Sub '(TabControl1_SelectionChanged)
#End Region

#Region "Private functions"
    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Translate Form
    ''' </summary>
    Private Sub Translate()
        Dim pLngDLL = Common.lngDLL
        Me.Title = pLngDLL.LoadText(3028) ' "Search/replace ..."
        tabSearch.Header = pLngDLL.LoadText(2072) ' "Search"
        tabReplace.Header = pLngDLL.LoadText(3015) ' "Replace"
        lblSearch.Text = pLngDLL.LoadText(3029) ' "Search:    "
        lblReplace.Text = pLngDLL.LoadText(3030) ' "Replace with:   "
        lblLocation.Text = pLngDLL.LoadText(3031) ' "Location:   "
        lblCompare.Text = pLngDLL.LoadText(3032) ' "Compare:   "
        cmbCompare.Items.Add(pLngDLL.LoadText(3033)) 'Contains
        cmbCompare.Items.Add(pLngDLL.LoadText(3034)) 'Exactly matches
        cmbCompare.Items.Add(pLngDLL.LoadText(3035)) 'Starts with
        cmbCompare.Items.Add(pLngDLL.LoadText(3036)) 'Ends with
        cmbCompare.SelectedIndex = 1
        chkCaseSensitive.Content = pLngDLL.LoadText(3037) ' "Case Sensitive"
        btnSearch.Content = pLngDLL.LoadText(3038) ' "Search"
        btnClose.Content = pLngDLL.LoadText(20047) ' "Close"
        btnReplace.Content = pLngDLL.LoadText(3015) ' "Replace"
        btnReplaceAll.Content = pLngDLL.LoadText(3039) ' "Replace all"
        pLngDLL = Nothing
    End Sub '(Translate)

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Toggle visible items Search / Replace
    ''' </summary>        
    Private Sub ToggleVisibleItems()
        ' Both branches clear cmbReplace.Text, so every tab switch discards the typed replacement.
        If TabControl1.SelectedIndex = 1 Then
            lblReplace.Visibility = Windows.Visibility.Visible
            cmbReplace.Visibility = Windows.Visibility.Visible
            btnReplace.Visibility = Windows.Visibility.Visible
            btnReplaceAll.Visibility = Windows.Visibility.Visible
            cmbReplace.Text = ""
        Else
            lblReplace.Visibility = Windows.Visibility.Collapsed
            cmbReplace.Visibility = Windows.Visibility.Collapsed
            btnReplace.Visibility = Windows.Visibility.Collapsed
            btnReplaceAll.Visibility = Windows.Visibility.Collapsed
            cmbReplace.Text = ""
        End If
    End Sub '(ToggleVisibleItems)

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Disable Buttons
    ''' </summary>        
    Private Sub DisableButtons()
        ' Keeps the user from starting a second request while one is running. The owner re-enables
        ' the buttons through SearchEnded.
        btnSearch.IsEnabled = False
        btnReplace.IsEnabled = False
        btnReplaceAll.IsEnabled = False
    End Sub '(DisableButtons)

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Executed when the search ends
    ''' </summary>        
    Public Sub SearchEnded()
        btnSearch.IsEnabled = True
        btnReplace.IsEnabled = True
        btnReplaceAll.IsEnabled = True
    End Sub '(SearchEnded)


#End Region

#Region "Button handlers"
    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Execute Search action
    ''' </summary>        
    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click
        ' Keeps a history of search terms in the combo's drop-down without duplicates.
        If Not cmbSearch.Items.Contains(cmbSearch.Text) Then cmbSearch.Items.Add(cmbSearch.Text)
        DisableButtons()
        ' The replace text stays empty and ReplaceAll stays False, which marks this as a plain
        ' search.
        RaiseEvent SearchClicked(New SearchEventArgs(cmbSearch.Text, "", cmbCompare.SelectedIndex, cmbLocation.SelectedIndex, False, chkCaseSensitive.IsChecked))
    End Sub '(btnSearch_Click)

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Execute Replace
    ''' </summary>        
    Private Sub btnReplace_Click(sender As Object, e As RoutedEventArgs) Handles btnReplace.Click
        If Not cmbReplace.Items.Contains(cmbReplace.Text) Then cmbReplace.Items.Add(cmbReplace.Text)
        ' Buttons are not disabled before this event, because the search raised next disables
        ' them.
        RaiseEvent ReplaceClicked(New SearchEventArgs(cmbSearch.Text, cmbReplace.Text, cmbCompare.SelectedIndex, cmbLocation.SelectedIndex, False, chkCaseSensitive.IsChecked))
        ' After the owner replaces the current match, a normal search runs so the next match is
        ' found. This also adds the search term to the history and disables the buttons.
        btnSearch_Click(btnReplace, e)      ' execute the search again
    End Sub '(btnReplace_Click)

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Execute Replace all
    ''' </summary>        
    Private Sub btnReplaceAll_Click(sender As Object, e As RoutedEventArgs) Handles btnReplaceAll.Click
        If Not cmbReplace.Items.Contains(cmbReplace.Text) Then cmbReplace.Items.Add(cmbReplace.Text)
        DisableButtons()
        ' Raises SearchClicked, not ReplaceClicked. The owner tells Replace All apart from a
        ' search by ReplaceAll being True and by the filled ReplaceString.
        RaiseEvent SearchClicked(New SearchEventArgs(cmbSearch.Text, cmbReplace.Text, cmbCompare.SelectedIndex, cmbLocation.SelectedIndex, True, chkCaseSensitive.IsChecked))
    End Sub '(btnReplaceAll_Click)

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Close Form
    ''' </summary>        
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub '(btnClose_Click)

    '''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Search Start on enter
    ''' </summary>        
    Private Sub cmbSearch_KeyDown(sender As Object, e As KeyEventArgs) Handles cmbSearch.KeyDown
        ' Checking btnSearch.IsEnabled blocks Enter while a search is still running. Checking for
        ' empty text means an empty term is never sent this way.
        If e.Key = Key.Return AndAlso btnSearch.IsEnabled AndAlso cmbSearch.Text <> "" Then
            ' Nothing is passed as the event args because btnSearch_Click does not use them.
            btnSearch_Click(cmbSearch, Nothing)
        End If
    End Sub '(cmbSearch_KeyDown)

    Private Sub cmbSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles cmbSearch.TextChanged
        ' An empty search term disables all three actions. Any non-empty text enables them again.
        If cmbSearch.Text = "" Then
            btnSearch.IsEnabled = False
            btnReplace.IsEnabled = False
            btnReplaceAll.IsEnabled = False
        Else
            btnSearch.IsEnabled = True
            btnReplace.IsEnabled = True
            btnReplaceAll.IsEnabled = True
        End If
    End Sub '(cmbSearch_TextChanged)
#End Region

End Class '(frmTableSearch)
End Namespace
