' Edits a single filter condition in a dialog: the user chooses a search field, a comparison
' parameter, AND or OR, and one or two values, each entered in an editor that matches the field's
' type. A FilterValue comes in through the SelectedFilter setter, which fills the combo boxes and
' editors. btnOK_Click writes the editors back into that same FilterValue. Editor visibility is
' the state the handlers share: cmbField_SelectionChanged shows the first editor for the field
' type, cmbParameter_SelectionChanged shows the second editor for BETWEEN parameters, and
' btnOK_Click reads only the editors that are visible.
Imports Alrevo.Logbook.Filter
Imports Alrevo.Logbook.Search


Namespace Alrevo
Public Class frmFilterEdit

    ''' <summary>
    ''' Starts as a fresh instance, so btnOK_Click has an object to write into even if
    ''' SelectedFilter was never assigned; btnOK_Click updates this instance rather than creating a
    ''' new one.
    ''' </summary>
    Private m_SelectedFilter As FilterValue = New FilterValue
    Private m_FirstField As Boolean

    Public Property SelectedFilter As FilterValue
        Get
            Return m_SelectedFilter
        End Get
        Set(ByVal value As FilterValue)
            ' The field is selected before the parameter on purpose. When the field selection
            ' changes, cmbField_SelectionChanged rebuilds the parameter list, selects its first
            ' entry and switches editors. The parameter and values assigned after it therefore
            ' survive instead of being reset by that handler.
            m_SelectedFilter = value
            cmbField.SelectedItem = value.Field
            cmbParameter.SelectedItem = value.Parameter
            optOr.IsChecked = value.IsOR

            ' Each field type fills only its own editors. Value2 is loaded even when it will be
            ' hidden, and HasTwoValues then decides whether the second editor shows, overriding
            ' the visibility that the parameter selection just set.
            If value.Field.ItemFieldType = Logbook.Search.SearchField.FieldType.ftString Then
                TextValue1.Text = m_SelectedFilter.Value1
                TextValue2.Text = m_SelectedFilter.Value2
                TextValue2.Visibility = Converter.Format.BooleanToVisibility(m_SelectedFilter.HasTwoValues)
            End If

            If value.Field.ItemFieldType = Logbook.Search.SearchField.FieldType.ftNumber Then
                NumberValue1.Text = m_SelectedFilter.Value1
                NumberValue2.Text = m_SelectedFilter.Value2
                NumberValue2.Visibility = Converter.Format.BooleanToVisibility(m_SelectedFilter.HasTwoValues)
            End If

            If value.Field.ItemFieldType = Logbook.Search.SearchField.FieldType.ftDate Then
                ' The Entrytime field uses the time editors instead of the date editors. A stored
                ' value that IsDate rejects leaves the time editor empty.
                If value.Field.ItemField = "Entrytime" Then
                    TimeValue1.EditValue = IIf(IsDate(m_SelectedFilter.Value1), m_SelectedFilter.Value1, Nothing)
                    TimeValue2.EditValue = IIf(IsDate(m_SelectedFilter.Value2), m_SelectedFilter.Value2, Nothing)
                Else
                    DateValue1.EditValue = Converter.Format.ToNothingOrDate(m_SelectedFilter.Value1)
                    DateValue2.EditValue = Converter.Format.ToNothingOrDate(m_SelectedFilter.Value2)
                    DateValue2.Visibility = Converter.Format.BooleanToVisibility(m_SelectedFilter.HasTwoValues)
                End If
            End If

            If value.Field.ItemFieldType = Logbook.Search.SearchField.FieldType.ftBoolean Then
                ' An empty-string Value1 leaves both radio buttons as they are. Otherwise the
                ' stored value is compared with True and with False to check one of them.
                If m_SelectedFilter.Value1 Is Nothing OrElse m_SelectedFilter.Value1.ToString() <> "" Then
                    If m_SelectedFilter.Value1 = True Then
                        BooleanTrue.IsChecked = True
                    End If
                    If m_SelectedFilter.Value1 = False Then
                        BooleanFalse.IsChecked = True
                    End If
                End If
            End If

            If value.Field.ItemFieldType = Logbook.Search.SearchField.FieldType.ftList Then
                ' Plain list filters store the list position itself, the same encoding btnOK_Click
                ' writes from SelectedIndex.
                ListValue1.SelectedIndex = m_SelectedFilter.Value1
            End If

            If value.Field.ItemFieldType = Logbook.Search.SearchField.FieldType.ftListEdit Then
                ListEditValue1.Text = m_SelectedFilter.Value1
                ListEditValue2.Text = m_SelectedFilter.Value2
                ListEditValue2.Visibility = Converter.Format.BooleanToVisibility(m_SelectedFilter.HasTwoValues)
            End If

            If value.Field.ItemFieldType = Logbook.Search.SearchField.FieldType.ftLinked OrElse value.Field.ItemFieldType = Logbook.Search.SearchField.FieldType.ftLinkArr Then
                ' Linked and link-array filters store an ID rather than a position. GetLinkIndex
                ' maps that ID back to an index among the items that cmbField_SelectionChanged
                ' loaded from GetLinkOptions.
                ListValue1.SelectedIndex = GetLinkIndex(m_SelectedFilter.Field, ListValue1.Items, m_SelectedFilter.Value1)
            End If
        End Set
    End Property

    ''' <summary>
    ''' When true, both the AND and the OR options are disabled, so the user cannot change the
    ''' joining choice. btnOK_Click still copies optOr.IsChecked into IsOR.
    ''' </summary>
    Public Property FirstField() As Boolean
        Get
            Return m_FirstField
        End Get
        Set(ByVal value As Boolean)
            m_FirstField = value
            optAnd.IsEnabled = Not value
            optOr.IsEnabled = Not value
        End Set
    End Property

    Private Sub frmFilterEdit_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        With Common.lngDLL
            ' Window and button captions come from the localized text table, looked up by numeric
            ' ID.
            Title = .LoadText(21121, True)
            btnOK.Content = .LoadText(4559)
            btnCancel.Content = .LoadText(20047)
        End With

        ' If no field has been chosen yet, selecting the first one raises
        ' cmbField_SelectionChanged. That sets up the parameter list and an editor for a new
        ' filter.
        If cmbField.Items.Count > 0 AndAlso cmbField.SelectedItem Is Nothing Then
            cmbField.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click

        m_SelectedFilter.Field = cmbField.SelectedItem
        m_SelectedFilter.Parameter = cmbParameter.SelectedItem
        m_SelectedFilter.IsOR = optOr.IsChecked
        ' Both values are reset to empty strings first, and each visible editor then overwrites
        ' them. cmbField_SelectionChanged keeps one editor family visible, so normally only one
        ' branch writes each value. A blank editor, such as a null date or a boolean with no
        ' option checked, leaves the empty string in place.
        m_SelectedFilter.Value1 = ""
        m_SelectedFilter.Value2 = ""

        If TextValue1.Visibility = Windows.Visibility.Visible Then
            m_SelectedFilter.Value1 = TextValue1.Text
        End If

        If TextValue2.Visibility = Windows.Visibility.Visible Then
            m_SelectedFilter.Value2 = TextValue2.Text
        End If

        If ListEditValue1.Visibility = Windows.Visibility.Visible Then
            m_SelectedFilter.Value1 = ListEditValue1.Text
        End If

        If ListEditValue2.Visibility = Windows.Visibility.Visible Then
            m_SelectedFilter.Value2 = ListEditValue2.Text
        End If

        If NumberValue1.Visibility = Windows.Visibility.Visible Then
            m_SelectedFilter.Value1 = NumberValue1.Text
        End If

        If NumberValue2.Visibility = Windows.Visibility.Visible Then
            m_SelectedFilter.Value2 = NumberValue2.Text
        End If

        ' Date and time editors write only when a value was actually chosen, so an empty picker
        ' keeps the empty string.
        If DateValue1.Visibility = Windows.Visibility.Visible Then
            If DateValue1.EditValue IsNot Nothing Then
                m_SelectedFilter.Value1 = DateValue1.EditValue
            End If
        End If

        If DateValue2.Visibility = Windows.Visibility.Visible Then
            If DateValue2.EditValue IsNot Nothing Then
                m_SelectedFilter.Value2 = DateValue2.EditValue
            End If
        End If

        If TimeValue1.Visibility = Windows.Visibility.Visible Then
            If TimeValue1.EditValue IsNot Nothing Then
                m_SelectedFilter.Value1 = TimeValue1.EditValue
            End If
        End If

        If TimeValue2.Visibility = Windows.Visibility.Visible Then
            If TimeValue2.EditValue IsNot Nothing Then
                m_SelectedFilter.Value2 = TimeValue2.EditValue
            End If
        End If

        If panBoolean.Visibility = Windows.Visibility.Visible Then
            If BooleanTrue.IsChecked Then
                m_SelectedFilter.Value1 = True
            End If
        End If

        If panBoolean.Visibility = Windows.Visibility.Visible Then
            If BooleanFalse.IsChecked Then
                m_SelectedFilter.Value1 = False
            End If
        End If

        ' ListValue1 serves list, linked and link-array fields. Linked kinds are translated to an
        ' ID by GetLinkID, while plain lists keep the bare index; these are the same encodings the
        ' SelectedFilter setter reads back.
        If ListValue1.Visibility = Windows.Visibility.Visible Then
            If m_SelectedFilter.Field.ItemFieldType = Logbook.Search.SearchField.FieldType.ftLinked OrElse m_SelectedFilter.Field.ItemFieldType = Logbook.Search.SearchField.FieldType.ftLinkArr Then
                m_SelectedFilter.Value1 = GetLinkID(m_SelectedFilter.Field, ListValue1.SelectedItem)
            Else
                m_SelectedFilter.Value1 = ListValue1.SelectedIndex
            End If
        End If

        ' Without a first value, any parameter beyond the first two entries falls back to the
        ' first entry. For example, choosing the third parameter with an empty text box saves the
        ' filter with cmbParameter.Items(0).
        If m_SelectedFilter.Value1 Is Nothing OrElse m_SelectedFilter.Value1.ToString() = "" Then
            If cmbParameter.SelectedIndex > 1 Then
                m_SelectedFilter.Parameter = cmbParameter.Items(0)
            End If
        End If

        ' A BETWEEN parameter needs both values, so if either one is empty the parameter reverts
        ' to the first entry. For example, BETWEEN with Value1 "5" and Value2 "" is saved with
        ' Items(0). This check sees any parameter already replaced just above.
        If m_SelectedFilter.Value1 Is Nothing OrElse m_SelectedFilter.Value1.ToString() = "" OrElse m_SelectedFilter.Value2 Is Nothing OrElse m_SelectedFilter.Value2.ToString() = "" Then
            If m_SelectedFilter.Parameter.ItemField.Contains("BETWEEN") Then
                m_SelectedFilter.Parameter = cmbParameter.Items(0)
            End If
        End If

        ' Setting DialogResult is allowed only on a window shown with ShowDialog, where it also
        ' closes the window and returns the result. IsThreadModal is the test used to choose
        ' between that and a plain Close.
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
            DialogResult = True
        Else
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click

        ' Uses the same modal test as btnOK_Click. Cancelling leaves m_SelectedFilter untouched,
        ' because btnOK_Click is the only handler here that writes to it.
        If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
            DialogResult = False
        Else
            Me.Close()
        End If
    End Sub

    Private Sub cmbField_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbField.SelectionChanged
        ' The guard skips the moments when the combo has no selection, for example while its items
        ' are being replaced.
        If cmbField.SelectedItem IsNot Nothing Then

            Dim SearchField As SearchField = cmbField.SelectedItem

            ' Clearing ItemsSource first drops the previous field's parameters and selection.
            ' Selecting index 0 afterwards raises cmbParameter_SelectionChanged, which sets each
            ' second editor's visibility from its first editor.
            cmbParameter.ItemsSource = Nothing
            cmbParameter.ItemsSource = Logbook.Filter.GetParameterList(SearchField)
            cmbParameter.SelectedIndex = 0

            ' Each case shows the first editor of its family and collapses the others. The active
            ' family's second editor is left alone here, because cmbParameter_SelectionChanged
            ' decides it from the chosen parameter.
            Select Case SearchField.ItemFieldType
                Case Logbook.Search.SearchField.FieldType.ftString
                    TextValue1.Visibility = Windows.Visibility.Visible
                    NumberValue1.Visibility = Windows.Visibility.Collapsed
                    NumberValue2.Visibility = Windows.Visibility.Collapsed
                    DateValue1.Visibility = Windows.Visibility.Collapsed
                    DateValue2.Visibility = Windows.Visibility.Collapsed
                    TimeValue1.Visibility = Windows.Visibility.Collapsed
                    TimeValue2.Visibility = Windows.Visibility.Collapsed
                    ListValue1.Visibility = Windows.Visibility.Collapsed
                    ListEditValue1.Visibility = Windows.Visibility.Collapsed
                    ListEditValue2.Visibility = Windows.Visibility.Collapsed
                    panBoolean.Visibility = Windows.Visibility.Collapsed
                Case Logbook.Search.SearchField.FieldType.ftNumber
                    TextValue1.Visibility = Windows.Visibility.Collapsed
                    TextValue2.Visibility = Windows.Visibility.Collapsed
                    NumberValue1.Visibility = Windows.Visibility.Visible
                    DateValue1.Visibility = Windows.Visibility.Collapsed
                    DateValue2.Visibility = Windows.Visibility.Collapsed
                    TimeValue1.Visibility = Windows.Visibility.Collapsed
                    TimeValue2.Visibility = Windows.Visibility.Collapsed
                    ListValue1.Visibility = Windows.Visibility.Collapsed
                    ListEditValue1.Visibility = Windows.Visibility.Collapsed
                    ListEditValue2.Visibility = Windows.Visibility.Collapsed
                    panBoolean.Visibility = Windows.Visibility.Collapsed
                Case Logbook.Search.SearchField.FieldType.ftDate
                    TextValue1.Visibility = Windows.Visibility.Collapsed
                    TextValue2.Visibility = Windows.Visibility.Collapsed
                    NumberValue1.Visibility = Windows.Visibility.Collapsed
                    NumberValue2.Visibility = Windows.Visibility.Collapsed
                    ListValue1.Visibility = Windows.Visibility.Collapsed
                    ListEditValue1.Visibility = Windows.Visibility.Collapsed
                    ListEditValue2.Visibility = Windows.Visibility.Collapsed
                    panBoolean.Visibility = Windows.Visibility.Collapsed
                    ' Entrytime is a date-typed field that is edited with the time editors; every
                    ' other date field uses the date editors.
                    If SearchField.ItemField = "Entrytime" Then
                        TimeValue1.Visibility = Windows.Visibility.Visible
                        DateValue1.Visibility = Windows.Visibility.Collapsed
                        DateValue2.Visibility = Windows.Visibility.Collapsed
                    Else
                        DateValue1.Visibility = Windows.Visibility.Visible
                        TimeValue1.Visibility = Windows.Visibility.Collapsed
                        TimeValue2.Visibility = Windows.Visibility.Collapsed
                    End If

                Case Logbook.Search.SearchField.FieldType.ftBoolean
                    TextValue1.Visibility = Windows.Visibility.Collapsed
                    TextValue2.Visibility = Windows.Visibility.Collapsed
                    NumberValue1.Visibility = Windows.Visibility.Collapsed
                    NumberValue2.Visibility = Windows.Visibility.Collapsed
                    DateValue1.Visibility = Windows.Visibility.Collapsed
                    DateValue2.Visibility = Windows.Visibility.Collapsed
                    TimeValue1.Visibility = Windows.Visibility.Collapsed
                    TimeValue2.Visibility = Windows.Visibility.Collapsed
                    ListValue1.Visibility = Windows.Visibility.Collapsed
                    ListEditValue1.Visibility = Windows.Visibility.Collapsed
                    ListEditValue2.Visibility = Windows.Visibility.Collapsed
                    panBoolean.Visibility = Windows.Visibility.Visible

                ' All three kinds share ListValue1. Linked kinds get their options from
                ' GetLinkOptions and plain lists from GetListOptions. The selection resets to the
                ' first item until the SelectedFilter setter or the user picks another.
                Case Logbook.Search.SearchField.FieldType.ftList,
                        Logbook.Search.SearchField.FieldType.ftLinked,
                        Logbook.Search.SearchField.FieldType.ftLinkArr
                    TextValue1.Visibility = Windows.Visibility.Collapsed
                    TextValue2.Visibility = Windows.Visibility.Collapsed
                    NumberValue1.Visibility = Windows.Visibility.Collapsed
                    NumberValue2.Visibility = Windows.Visibility.Collapsed
                    DateValue1.Visibility = Windows.Visibility.Collapsed
                    DateValue2.Visibility = Windows.Visibility.Collapsed
                    TimeValue1.Visibility = Windows.Visibility.Collapsed
                    TimeValue2.Visibility = Windows.Visibility.Collapsed
                    panBoolean.Visibility = Windows.Visibility.Collapsed
                    ListValue1.Visibility = Windows.Visibility.Visible
                    ListValue1.ItemsSource = Nothing
                    If SearchField.ItemFieldType = Logbook.Search.SearchField.FieldType.ftLinked OrElse SearchField.ItemFieldType = Logbook.Search.SearchField.FieldType.ftLinkArr Then
                        ListValue1.ItemsSource = GetLinkOptions(SearchField)
                    Else
                        ListValue1.ItemsSource = GetListOptions(SearchField)
                    End If
                    ListValue1.SelectedIndex = 0
                    ListEditValue1.Visibility = Windows.Visibility.Collapsed
                    ListEditValue2.Visibility = Windows.Visibility.Collapsed
                Case Logbook.Search.SearchField.FieldType.ftListEdit
                    TextValue1.Visibility = Windows.Visibility.Collapsed
                    TextValue2.Visibility = Windows.Visibility.Collapsed
                    NumberValue1.Visibility = Windows.Visibility.Collapsed
                    NumberValue2.Visibility = Windows.Visibility.Collapsed
                    DateValue1.Visibility = Windows.Visibility.Collapsed
                    DateValue2.Visibility = Windows.Visibility.Collapsed
                    TimeValue1.Visibility = Windows.Visibility.Collapsed
                    TimeValue2.Visibility = Windows.Visibility.Collapsed
                    ListValue1.Visibility = Windows.Visibility.Collapsed
                    ListEditValue1.Visibility = Windows.Visibility.Visible
                    ' Both list-edit editors get the same options, so either bound of a BETWEEN
                    ' range can choose from them.
                    ListEditValue1.ItemsSource = GetListEditOptions(SearchField)
                    ListEditValue2.ItemsSource = GetListEditOptions(SearchField)
                    panBoolean.Visibility = Windows.Visibility.Collapsed
            End Select
        End If
    End Sub


    Private Sub cmbParameter_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbParameter.SelectionChanged
        If cmbParameter.SelectedItem IsNot Nothing Then
            ' Any parameter whose ItemField contains BETWEEN gets a second editor. Each second
            ' editor copies its first editor's visibility, so only the active family's second
            ' editor appears. Boolean and plain list fields have no second editor, so BETWEEN
            ' shows nothing extra for them.
            If CType(cmbParameter.SelectedItem, Alrevo.Logbook.Search.SearchParameter).ItemField.Contains("BETWEEN") Then
                TextValue2.Visibility = TextValue1.Visibility
                ListEditValue2.Visibility = ListEditValue1.Visibility
                NumberValue2.Visibility = NumberValue1.Visibility
                DateValue2.Visibility = DateValue1.Visibility
                TimeValue2.Visibility = TimeValue1.Visibility
            Else
                TextValue2.Visibility = Windows.Visibility.Collapsed
                ListEditValue2.Visibility = Windows.Visibility.Collapsed
                NumberValue2.Visibility = Windows.Visibility.Collapsed
                DateValue2.Visibility = Windows.Visibility.Collapsed
                TimeValue2.Visibility = Windows.Visibility.Collapsed
            End If
        End If
    End Sub
End Class
End Namespace
