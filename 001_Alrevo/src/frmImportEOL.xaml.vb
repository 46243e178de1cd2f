' A WPF dialog that queries the Encyclopedia of Life through an EOL object and fills name,
' taxonomy, photo and description fields for import. A search request leads to SearchComplete,
' which appends results and may request further pages; it then selects the first result. That
' selection calls LoadPage, and PageComplete fills common names, photos, the description tooltip
' and the taxon concepts. Selecting a concept calls LoadTaxon, and TaxonComplete fills the rank
' boxes. Each request sets the wait cursor, and its completion or error handler resets it, while
' SearchPage and ImagePage carry paging state between the requests and their handlers.
Imports Alrevo.Converter
Imports Alrevo.Controls
Imports Alrevo.Import
Imports System.Net
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop


Namespace Alrevo
Public Class frmImportEOL

  ''' <summary>
  ''' Pairs a link address with its text; ToString puts the address on the first line and the text
  ''' on a tab-indented second line.
  ''' </summary>
  Private Class LinkItem

    Public Href As String
    Public Text As String

    Public Sub New()

    End Sub

    Public Overrides Function ToString() As String
      Return Href & vbLf & vbTab & Text
    End Function

  End Class

  ''' <summary>
  ''' One common name with its language code, shown in cmbLanguage; ToString yields "language:
  ''' name", for example "en: Pike".
  ''' </summary>
  Private Class CommonItem
    Implements IComparable

    Public Language As String
    Public CommonName As String

    Public Sub New()

    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("{0}: {1}", Language, CommonName)
    End Function

    ''' <summary>
    ''' Orders by Language alone, using culture-sensitive String.CompareTo, so names in the same
    ''' language compare equal and their relative order after List.Sort is not kept. Any other
    ''' argument, including Nothing, raises ArgumentException.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
      Dim Result As Integer

      If TypeOf obj Is CommonItem Then
        With DirectCast(obj, CommonItem)
          Result = (Me.Language).CompareTo(.Language)
        End With
      Else
        Throw New ArgumentException("Object is not a CommonItem")
      End If
      Return Result
    End Function

  End Class

  Public Class PhotoItem

    Public Property ImageURL As String
    Public Property ThumbnailURL As String
    Public Property Copyright As String
    Public Property License As String
    Public Property LicenseURL As String

  End Class

  ''' <summary>
  ''' Every result reaches this form only through this object's events, handled by the clsEOL_
  ''' methods below.
  ''' </summary>
  Private WithEvents clsEOL As New EOL()
  ''' <summary>
  ''' Page number of the last search request; reset to 1 per search and advanced only by
  ''' SearchComplete.
  ''' </summary>
  Private SearchPage As Integer = 1
  ''' <summary>
  ''' Page number of the last page request for the selected result; reset to 1 on selection and
  ''' advanced by lnkLoadImages.
  ''' </summary>
  Private ImagePage As Integer = 1

  ''' <summary>
  ''' Restores the description checkbox from the Import/EOLDescription setting, with "0" as the
  ''' default when unset.
  ''' </summary>
  Private Sub frmImportEOL_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    Tools.WindowCustomizer.SetCanMaximize(Me, False)
    Tools.WindowCustomizer.SetCanMinimize(Me, False)

    Translate()

    txtSearch.Focus()

    cmbCommonCat.ItemsSource = Logbook.Collections.GetFishCategoryList()

    chkComments.IsChecked = Format.ToBoolean(Settings.GetString("Import", "EOLDescription", "0"))

  End Sub

  ''' <summary>
  ''' The handler can run before btnSearch has been assigned, so it returns while the button is
  ''' still Nothing.
  ''' </summary>
  Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
    If Me.btnSearch Is Nothing Then Exit Sub
    If Me.txtSearch.Text = "" Then
      Me.btnSearch.IsEnabled = False
    Else
      Me.btnSearch.IsEnabled = True
    End If
  End Sub

  ''' <summary>
  ''' Enter reuses the click handler; passing Nothing is harmless because that handler never reads
  ''' its arguments.
  ''' </summary>
  Private Sub txtSearch_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles txtSearch.KeyDown
    If e.Key = Key.Enter Then
      btnSearch_Click(Nothing, Nothing)
    End If
  End Sub

  ''' <summary>
  ''' Starts a fresh search: the list and fields are emptied and paging restarts, because
  ''' SearchComplete appends to whatever lstSearch already holds.
  ''' </summary>
  Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs) Handles btnSearch.Click

    If txtSearch.Text = "" Then Exit Sub
    Me.Cursor = Cursors.Wait
    SearchPage = 1
    lstSearch.Items.Clear()
    ClearFields()

    clsEOL.Search(txtSearch.Text, 1, False)

  End Sub

  Private Sub lstSearch_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lstSearch.SelectionChanged

    ' Clearing lstSearch.Items raises this event with no selection, which must not start a
    ' request.
    If Me.lstSearch.SelectedItem Is Nothing Then Exit Sub
    Me.Cursor = Cursors.Wait
    ClearFields()
    ' The cast holds because only SearchComplete adds items, and all of them are EOLSearchResult.
    ' The link is set after ClearFields, which would otherwise blank it.
    With DirectCast(Me.lstSearch.SelectedItem, EOL.EOLSearchResult)
      Me.lnkSource.Text = .link
      ImagePage = 1
      clsEOL.LoadPage(.id, 1, 10, 10)
    End With

  End Sub

  ''' <summary>
  ''' Copies the chosen name into the editable box; a null selection, such as after ClearFields
  ''' resets ItemsSource, leaves the box untouched.
  ''' </summary>
  Private Sub cmbLanguage_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbLanguage.SelectionChanged
    If cmbLanguage.SelectedItem IsNot Nothing Then
      With DirectCast(Me.cmbLanguage.SelectedItem, CommonItem)
        txtCommonName.Text = .CommonName
      End With
    End If
  End Sub

  ''' <summary>
  ''' The rank boxes are blanked first so that ranks missing from the new concept's ancestors do not
  ''' keep values from the previously chosen concept.
  ''' </summary>
  Private Sub cmbTaxon_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbTaxon.SelectionChanged
    If cmbTaxon.SelectedItem Is Nothing Then Exit Sub
    With DirectCast(Me.cmbTaxon.SelectedItem, EOL.EOLTaxonConcept)
      txtKingdom.Text = ""
      txtPhylum.Text = ""
      txtClass.Text = ""
      txtOrder.Text = ""
      txtFamily.Text = ""
      txtGenus.Text = ""
      txtScientificName.Text = HTML.GetPlainText(.canonicalForm)
      Me.Cursor = Cursors.Wait
      clsEOL.LoadTaxon(.identifier)
    End With
  End Sub

  Private Sub Translate()

    ' The local variable only shortens the lookups below.
    Dim lngDLL As Language = Common.lngDLL

    Me.Title = "Encyclopedia of Life - " & Common.lngDLL.LoadText(2012)
    Me.lblSearch.Text = lngDLL.LoadText(2072) & ":"
    Me.btnSearch.Content = lngDLL.LoadText(2072)
    Me.lblLanguage.Text = lngDLL.LoadText(7091)
    Me.btnOK.Content = lngDLL.LoadText(4559)
    Me.btnCancel.Content = lngDLL.LoadText(20047)
    Me.lblCommonName.Text = lngDLL.LoadText(4595) & ":"
    Me.lblCommonCat.Text = lngDLL.LoadText(4596) & ":"
    Me.lblScientificName.Text = lngDLL.LoadText(4598) & ":"
    Me.lblTaxon.Text = lngDLL.LoadText(4597) & ":"
    Me.lnkLoadImages.Text = lngDLL.LoadText(4599)
    Me.lblSource2.Text = lngDLL.LoadText(4600) & ":"
    Me.lblKingdom.Text = lngDLL.LoadText(4601) & ":"
    Me.lblPhylum.Text = lngDLL.LoadText(4602) & ":"
    Me.lblClass.Text = lngDLL.LoadText(4603) & ":"
    Me.lblOrder.Text = lngDLL.LoadText(4604) & ":"
    Me.lblFamily.Text = lngDLL.LoadText(4605) & ":"
    Me.lblGenus.Text = lngDLL.LoadText(4606) & ":"
    Me.lblIdentifier.Text = lngDLL.LoadText(4607) & ":"
    Me.chkComments.Content = lngDLL.LoadText(4608)

    lngDLL = Nothing

  End Sub

  ''' <summary>
  ''' The checkbox stays disabled until PageComplete finds a text object, and the more-images link
  ''' stays hidden until it finds at least 10 photos.
  ''' </summary>
  Private Sub ClearFields()
    Me.txtIdentifier.Text = ""
    Me.lnkSource.Text = ""
    Me.txtKingdom.Text = ""
    Me.txtPhylum.Text = ""
    Me.txtClass.Text = ""
    Me.txtOrder.Text = ""
    Me.txtFamily.Text = ""
    Me.txtGenus.Text = ""
    Me.txtScientificName.Text = ""
    Me.txtCommonName.Text = ""
    Me.cmbLanguage.ItemsSource = Nothing
    Me.cmbLanguage.SelectedItem = Nothing
    Me.lstPhotos.Items.Clear()
    Me.lstPhotos.SelectedItem = Nothing
    Me.lnkLoadImages.Visibility = Windows.Visibility.Collapsed
    Me.cmbTaxon.Items.Clear()
    Me.cmbTaxon.SelectedItem = Nothing
    Me.chkComments.ToolTip = Nothing
    Me.chkComments.IsEnabled = False
  End Sub

  ''' <summary>
  ''' Builds the result list page by page. Example: if each response adds 25 items and totalResults
  ''' is 60, pages 1 and 2 each request the next page, and page 3 reaches 60 and finishes. Because
  ''' SearchPage must be below 10 to advance, page 10 is the last page ever requested.
  ''' </summary>
  Private Sub clsEOL_SearchComplete(Result As EOL.EOLSearch) Handles clsEOL.SearchComplete
    Dim MoreResults As Boolean = True

    If Result IsNot Nothing AndAlso Result.results IsNot Nothing AndAlso Result.results.Count > 0 Then
      For Each SearchResult As EOL.EOLSearchResult In Result.results
        Me.lstSearch.Items.Add(SearchResult)
      Next
      If Me.lstSearch.Items.Count < Result.totalResults Then
        If SearchPage < 10 Then
          ' A follow-up request is pending, so the final steps below are left for the last
          ' response.
          MoreResults = False
          SearchPage = SearchPage + 1
          clsEOL.Search(txtSearch.Text, SearchPage, False)
        End If
      End If
    Else
      ' An empty response after earlier pages simply ends the chain with the results already
      ' listed; the not-found message appears only when nothing was found at all.
      If Me.lstSearch.Items.Count = 0 Then
        MessageBox.Show(Common.lngDLL.LoadText(1019, txtSearch.Text), Common.lngDLL.LoadText(2072), MessageBoxButton.OK, MessageBoxImage.Information)
      End If
    End If

    If MoreResults Then
      If Me.lstSearch.Items.Count > 0 Then
        grdData.IsEnabled = True
        btnOK.IsEnabled = True
        ' Selecting index 0 raises lstSearch_SelectionChanged, which loads that result's page.
        Me.lstSearch.SelectedIndex = 0
        Me.lstSearch.Focus()
      Else
        grdData.IsEnabled = False
        btnOK.IsEnabled = False
      End If
      Me.Cursor = Nothing
    End If

  End Sub

  ''' <summary>
  ''' Every field, including photos and taxa, is filled only when the page has vernacularNames; the
  ''' cursor is reset in either case.
  ''' </summary>
  Private Sub clsEOL_PageComplete(Result As EOL.EOLPage) Handles clsEOL.PageComplete
    Dim FirstName As CommonItem
    Dim DefaultName As CommonItem = Nothing
    Dim CommonNames As New List(Of CommonItem)
    Dim DefaultLanguage As String = System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName

    If Result IsNot Nothing AndAlso Result.vernacularNames IsNot Nothing Then
      Me.txtScientificName.Text = Result.scientificName
      Me.txtIdentifier.Text = Result.identifier
      Me.cmbLanguage.SelectedItem = Nothing
      For Each commonName As EOL.EOLVernacularName In Result.vernacularNames

        FirstName = New CommonItem
        FirstName.Language = commonName.language
        FirstName.CommonName = commonName.vernacularName

        ' HTML decoding is applied only when the name contains a numeric character reference.
        If FirstName.CommonName.Contains("&#") Then
          FirstName.CommonName = WebUtility.HtmlDecode(FirstName.CommonName)
        End If
        CommonNames.Add(FirstName)
        ' The first name in the UI language is preselected. The check on DefaultName keeps later
        ' names in that language from replacing it. If none matches, index 0 of the sorted list is
        ' used.
        If commonName.language = DefaultLanguage AndAlso DefaultName Is Nothing Then
          DefaultName = FirstName
        End If
      Next
      ' Sorting keeps the same object references, so DefaultName can still be selected by
      ' reference afterwards.
      CommonNames.Sort()
      Me.cmbLanguage.ItemsSource = CommonNames
      Me.cmbLanguage.SelectedItem = DefaultName
      If Me.cmbLanguage.SelectedItem Is Nothing Then
        Me.cmbLanguage.SelectedIndex = 0
      End If

      Dim clsPhoto As PhotoItem

      If Result.dataObjects IsNot Nothing Then
        For Each clsData As EOL.EOLDataObject In Result.dataObjects
          If clsData.dataType = "http://purl.org/dc/dcmitype/StillImage" Then
            clsPhoto = New PhotoItem
            clsPhoto.ImageURL = clsData.eolMediaURL
            clsPhoto.ThumbnailURL = clsData.eolThumbnailURL
            If clsData.rightsHolder <> "" Then
              clsPhoto.Copyright = "© " & clsData.rightsHolder
            ElseIf clsData.rights <> "" Then
              clsPhoto.Copyright = clsData.rights
            End If
            clsPhoto.License = EOL.FormatLicense(clsData.license)
            clsPhoto.LicenseURL = clsData.license
            lstPhotos.Items.Add(clsPhoto)
          ElseIf clsData.dataType = "http://purl.org/dc/dcmitype/Text" Then
            ' The first text object fills the tooltip, and each later one in the UI language
            ' overwrites it, so the last text in that language wins and otherwise the first text
            ' is kept.
            If clsData.language = DefaultLanguage OrElse Me.chkComments.ToolTip = Nothing Then
              Me.chkComments.ToolTip = HTML.GetPlainText(clsData.description)
              If clsData.rightsHolder <> "" Then
                Me.chkComments.ToolTip = Me.chkComments.ToolTip & vbCrLf & vbCrLf & "© " & clsData.rightsHolder
              End If
              If clsData.rights <> "" Then
                Me.chkComments.ToolTip = Me.chkComments.ToolTip & vbCrLf & clsData.rights
              End If
              Me.chkComments.IsEnabled = True
            End If
          End If
        Next
      End If

      If lstPhotos.Items.Count > 0 Then
        lstPhotos.SelectedIndex = 0
      End If

      ' Shows the link only when this response held 10 or more photos.
      If lstPhotos.Items.Count >= 10 Then
        Me.lnkLoadImages.Visibility = Windows.Visibility.Visible
      Else
        Me.lnkLoadImages.Visibility = Windows.Visibility.Collapsed
      End If

      If Result.taxonConcepts IsNot Nothing Then
        ' Concepts are sorted by nameAccordingTo. The last one whose text starts with "EOL Dynamic
        ' Hierarchy" is selected, which triggers LoadTaxon through cmbTaxon_SelectionChanged; if
        ' none matches, nothing is selected and the ranks stay empty.
        For Each taxonConcept In Result.taxonConcepts.OrderBy(Function(t) (t.nameAccordingTo))
          cmbTaxon.Items.Add(taxonConcept)
          If taxonConcept.ToString.StartsWith("EOL Dynamic Hierarchy") Then
            cmbTaxon.SelectedIndex = cmbTaxon.Items.Count - 1
          End If
        Next
      End If
    End If

    Me.Cursor = Nothing
  End Sub

  Private Sub clsEOL_ImagePageComplete(Result As EOL.EOLPage) Handles clsEOL.ImagePageComplete
    Dim clsPhoto As PhotoItem
    Dim ImageCount As Integer = 0

    If Result IsNot Nothing Then
      If Result.dataObjects IsNot Nothing Then
        For Each clsData As EOL.EOLDataObject In Result.dataObjects
          If clsData.dataType = "http://purl.org/dc/dcmitype/StillImage" Then
            clsPhoto = New PhotoItem
            clsPhoto.ImageURL = clsData.eolMediaURL
            clsPhoto.ThumbnailURL = clsData.eolThumbnailURL
            If clsData.rightsHolder <> "" Then
              clsPhoto.Copyright = "© " & clsData.rightsHolder
            End If
            clsPhoto.License = EOL.FormatLicense(clsData.license)
            clsPhoto.LicenseURL = clsData.license
            lstPhotos.Items.Add(clsPhoto)
            ImageCount += 1
          End If
        Next
        If ImageCount = 0 Then
          Me.lnkLoadImages.Visibility = Windows.Visibility.Collapsed
        End If
        If lstPhotos.Items.Count > 0 Then
          lstPhotos.SelectedIndex = lstPhotos.Items.Count - 1
          lstPhotos.ScrollIntoView(lstPhotos.SelectedItem)
        End If
      End If
    End If
    Me.Cursor = Nothing
  End Sub

  ''' <summary>
  ''' Only six ranks are mapped and all other ranks are ignored; a later ancestor with the same rank
  ''' overwrites an earlier one.
  ''' </summary>
  Private Sub clsEOL_TaxonComplete(Result As EOL.EOLTaxon) Handles clsEOL.TaxonComplete
    If Result IsNot Nothing Then
      If Result.ancestors IsNot Nothing Then
        For Each ancestor As EOL.EOLAncestor In Result.ancestors
          Select Case ancestor.taxonRank
            Case "kingdom"
              Me.txtKingdom.Text = ancestor.scientificName
            Case "phylum"
              Me.txtPhylum.Text = ancestor.scientificName
            Case "class"
              Me.txtClass.Text = ancestor.scientificName
            Case "order"
              Me.txtOrder.Text = ancestor.scientificName
            Case "family"
              Me.txtFamily.Text = ancestor.scientificName
            Case "genus"
              Me.txtGenus.Text = ancestor.scientificName
          End Select
        Next
      End If
    End If
    Me.Cursor = Nothing
  End Sub

  Private Sub clsEOL_SearchCanceled() Handles clsEOL.SearchCanceled
    ClearFields()
  End Sub

  Private Sub clsEOL_DownloadError(ErrorMessage As String) Handles clsEOL.DownloadError
    Me.Cursor = Nothing
    MessageBox.Show(ErrorMessage, "EOL Error", MessageBoxButton.OK, MessageBoxImage.Error)
  End Sub

  Private Sub lnkSource_Click(sender As Object, e As RoutedEventArgs) Handles lnkSource.Click
    If Me.lnkSource.Text = "" Then Exit Sub
    Tools.Web.OpenWebsite(Me.lnkSource.Text)
  End Sub

  Private Sub lnkInfo_Click(sender As Object, e As RoutedEventArgs) Handles lnkInfo.Click
    Tools.Web.OpenWebsite(Me.lnkInfo.Text)
  End Sub

  Private Sub lnkLoadImages_Click(sender As Object, e As RoutedEventArgs) Handles lnkLoadImages.Click
    If Me.lstSearch.SelectedItem Is Nothing Then Exit Sub
    Me.Cursor = Cursors.Wait
    ImagePage = ImagePage + 1
    ' Requests the next page of the current result with 0 in the last argument, where the first
    ' load passed 10.
    clsEOL.LoadPage(DirectCast(Me.lstSearch.SelectedItem, EOL.EOLSearchResult).id, ImagePage, 10, 0)
  End Sub

  ''' <summary>
  ''' Stores the checkbox as "1" or "0". DialogResult can be set only while the window runs modally,
  ''' which IsThreadModal checks; otherwise the window is simply closed.
  ''' </summary>
  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
    Settings.SaveString("Import", "EOLDescription", Format.ToBooleanString(Me.chkComments.IsChecked, "1", "0"))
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
