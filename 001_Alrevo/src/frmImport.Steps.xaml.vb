' Runs a step-by-step import wizard in which the ImportStep counter picks which of five panels is
' shown: btnNext moves forward and btnBack moves back through the start, dive, options, method and
' import panels. Translate fills the captions from the language text store. LoadData reads the
' logbook table and lists its entries as possible update targets, and ShowPreview binds the dives
' read from the import to the selection list. Step 5 stores the chosen mode and the logbook IDs to
' overwrite in CurrentImport, hides the navigation and calls StartImport.
Imports System.Windows

Namespace Alrevo
Partial Public Class frmImport
  Inherits System.Windows.Window

#Region "Actions"

  Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click
    ' The counter is raised before the Select, so each case handles the step being entered, and a
    ' case that refuses to advance must lower it again.
    ImportStep += 1

    Select Case ImportStep
      Case 2

        SelectPanel(panDives)
        lblInfo.Text = Common.lngDLL.LoadText(16025)
        btnBack.IsEnabled = True
        If lstDives.Items.Count > 0 Then
          lstDives.ScrollIntoView(lstDives.Items(lstDives.Items.Count - 1))
        End If

      Case 3

        If lstDives.SelectedItems.Count = 0 Then
          MessageBox.Show(Common.lngDLL.LoadText(16029), Title, MessageBoxButton.OK, MessageBoxImage.Information)
          ' Puts the counter back so the wizard stays on the dive list.
          ImportStep -= 1
          Return
        End If

        If SkipOptions = True Then
          ' The handler calls itself, and that second call raises the counter to 4 and shows the
          ' method panel, so the options panel is passed over.
          btnNext_Click(Nothing, Nothing)
          Return
        End If

        SelectPanel(panOptions)
        lblInfo.Text = Common.lngDLL.LoadText(16028) 'Set additional options

      Case 4

        If cmbUpdate.Items.Count >= lstDives.SelectedItems.Count Then
          ' Picks the start entry so that the rows from it to the end match the number of selected
          ' dives. For example, with 20 entries and 3 dives selected, index 17 covers entries 17
          ' to 19. With fewer entries than dives the first entry is picked, and with no entries
          ' nothing is picked.
          cmbUpdate.SelectedIndex = cmbUpdate.Items.Count - lstDives.SelectedItems.Count
        ElseIf cmbUpdate.Items.Count > 0 Then
          cmbUpdate.SelectedIndex = 0
        End If
        SelectPanel(panMethod)
        lblInfo.Text = Common.lngDLL.LoadText(20070)
        ' Re-runs the handler of whichever option is already checked, so its effect applies again
        ' when this step is entered.
        If optAdd.IsChecked = True Then optAdd_Checked(Nothing, Nothing)
        If optUpdate.IsChecked = True Then optUpdate_Checked(Nothing, Nothing)

        btnNext.Content = Common.lngDLL.LoadText(16030)

      Case 5

        CurrentImport.UpdateDives = optUpdate.IsChecked.Value
        CurrentImport.UpdateIDs.Clear()
        If optUpdate.IsChecked = True Then
          ' Combo index i matches table row i because LoadData builds the combo from these rows in
          ' the same order. Every row from the chosen one to the last is marked for update.
          For i As Integer = cmbUpdate.SelectedIndex To Common.LogDB.DBTable.Rows.Count - 1
            CurrentImport.UpdateIDs.Add(CInt(Common.LogDB.DBTable.Rows(i)("ID")))
          Next
        End If

        lblProgress.Text = Common.lngDLL.LoadText(16022, "0", lstDives.SelectedItems.Count.ToString)

        SelectPanel(panImport)
        lblInfo.Text = Common.lngDLL.LoadText(16031) 'The values will be imported now

        btnClose.Content = Common.lngDLL.LoadText(16032)
        ' Close, Back and Next are taken away so the user cannot leave or move the wizard through
        ' them while the import starts.
        btnClose.IsEnabled = False
        btnNext.Visibility = Visibility.Collapsed
        btnBack.Visibility = Visibility.Collapsed
        Me.Cursor = Input.Cursors.Wait

        StartImport()

    End Select
  End Sub

  Private Sub btnBack_Click(sender As Object, e As RoutedEventArgs) Handles btnBack.Click
    ' Mirrors btnNext by lowering the counter first. Going back from step 4 with SkipOptions set
    ' shows the dive list and lowers the counter again to 2, matching the skip made going forward.
    ImportStep -= 1
    Select Case ImportStep
      Case 1 'Import
        SelectPanel(panStart)
        lblInfo.Text = "Select the import file"
        btnBack.IsEnabled = False
        btnNext.Content = Common.lngDLL.LoadText(16003)
      Case 2 'Dives
        SelectPanel(panDives)
        lblInfo.Text = Common.lngDLL.LoadText(16025) 'Select the dives to import
        btnNext.Content = Common.lngDLL.LoadText(16003)
      Case 3
        If SkipOptions = True Then
          SelectPanel(panDives)
          lblInfo.Text = Common.lngDLL.LoadText(16025) 'Select the dives to import
          ImportStep -= 1
        Else
          SelectPanel(panOptions)
          lblInfo.Text = Common.lngDLL.LoadText(16028) 'Set additional options
        End If
        ' Step 4 changed the Next caption to the import text, so the usual caption is restored
        ' here.
        btnNext.Content = Common.lngDLL.LoadText(16003)
    End Select
  End Sub

  Private Sub btnSelAll_Click(sender As Object, e As RoutedEventArgs) Handles btnSelAll.Click
    lstDives.SelectAll()
    lstDives.Focus()
  End Sub

  Private Sub btnSelNone_Click(sender As Object, e As RoutedEventArgs) Handles btnSelNone.Click
    ' An index of -1 clears the whole selection.
    lstDives.SelectedIndex = -1
  End Sub

  Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click

    ' Under ShowDialog the thread is modal, and setting DialogResult closes the window and returns
    ' False to the caller. On a window shown without ShowDialog, setting DialogResult throws, so
    ' Close is used instead.
    If System.Windows.Interop.ComponentDispatcher.IsThreadModal Then
      DialogResult = False
    Else
      Close()
    End If

  End Sub

#End Region

#Region "Helper Functions"

  ''' <summary>
  ''' Hides all five panels and then shows the one passed in; any other element leaves all five
  ''' hidden.
  ''' </summary>
  Private Sub SelectPanel(ByVal Panel As UIElement)
    panStart.Visibility = Visibility.Collapsed
    panDives.Visibility = Visibility.Collapsed
    panOptions.Visibility = Visibility.Collapsed
    panMethod.Visibility = Visibility.Collapsed
    panImport.Visibility = Visibility.Collapsed

    Panel.Visibility = Visibility.Visible
  End Sub

  Private Sub Translate()
    With Common.lngDLL
      btnBack.Content = .LoadText(16002)
      btnNext.Content = .LoadText(16003)
      btnClose.Content = .LoadText(16004)
      lblDiveCount.Text = .LoadText(16006)
      lblSelect1.Text = .LoadText(16008)
      lblSelect2.Text = .LoadText(16009)
      btnSelAll.Content = .LoadText(16011)
      btnSelNone.Content = .LoadText(16012)
      optAdd.Content = .LoadText(20071)
      optUpdate.Content = .LoadText(20072)
      lblUpdateStart.Text = .LoadText(20073)
      ' The {0} and {1} placeholders are kept in the stored templates so the counts can be filled
      ' in later.
      strProgress1 = .LoadText(16075, "{0}", "{1}")
      strProgress2 = .LoadText(16022, "{0}", "{1}")
      lblProtocol.Text = .LoadText(16021)
      lblComplete.Text = .LoadText(16023)
      btnAPDPaste.Content = Tools.SystemTools.GetShortcutString(.LoadText(18232), Forms.Shortcut.CtrlV)
      btnAPDClear.Content = .LoadText(4558)
      chkPlace1.Content = .LoadText(22015)
      chkPlace2.Content = .LoadText(22016)
      grpPlace.Header = .LoadText(12002)
      grpUnits.Header = .LoadText(7044)
      optMetric.Content = .LoadText(17444)
      optImperial.Content = .LoadText(17445)

      For i As Integer = 0 To 2
        ' Texts 18012 to 18014, with colons removed, are added to each of the four location combos
        ' in the same order.
        LocationSelector1.cmbLocSel1.Items.Add(Replace(.LoadText(18012 + i), ":", ""))
        LocationSelector1.cmbLocSel2.Items.Add(Replace(.LoadText(18012 + i), ":", ""))
        LocationSelector1.cmbLocSel3.Items.Add(Replace(.LoadText(18012 + i), ":", ""))
        LocationSelector1.cmbLocSel4.Items.Add(Replace(.LoadText(18012 + i), ":", ""))
      Next

      ' These two captions are chosen by language here rather than taken from the text store, and
      ' any other language gets the English words.
      If Common.lngDLL.SelectedLanguage = Global.Alrevo.Language.eLanguages.German Then
        LocationSelector1.chkLoc1.Content = "Tauchgebiet"
        LocationSelector1.chkLoc2.Content = "Ort"
      ElseIf Common.lngDLL.SelectedLanguage = Global.Alrevo.Language.eLanguages.Spanish Then
        LocationSelector1.chkLoc1.Content = "Ubicación"
        LocationSelector1.chkLoc2.Content = "Sitio"
      ElseIf Common.lngDLL.SelectedLanguage = Global.Alrevo.Language.eLanguages.French Then
        LocationSelector1.chkLoc1.Content = "Lieu"
        LocationSelector1.chkLoc2.Content = "Site"
      ElseIf Common.lngDLL.SelectedLanguage = Global.Alrevo.Language.eLanguages.Italian Then
        LocationSelector1.chkLoc1.Content = "Località"
        LocationSelector1.chkLoc2.Content = "Sito"
      Else
        LocationSelector1.chkLoc1.Content = "Location"
        LocationSelector1.chkLoc2.Content = "Site"
      End If
      LocationSelector1.grpLocation.Header = LocationSelector1.chkLoc1.Content & " / " & LocationSelector1.chkLoc2.Content
      LocationSelector1.lblSep.Text = .LoadText(15420)

    End With
  End Sub

  Private Sub LoadData()
    Dim strMsg As String = ""
    Dim DiveCount As Integer = 0

    ' Ordering by Number fixes the row order that both cmbUpdate and the update ID list depend on.
    Common.LogDB.LoadData("SELECT * FROM Logbook ORDER BY Number", "Logbook")
    DiveCount = Common.LogDB.DBTable.Rows.Count
    strMsg = "No Diving Log licence found on this computer. There are %1"
    strMsg &= " dives in the logbook, but you can import in the demo version only 10 dives." & vbNewLine & vbNewLine
    strMsg &= "Please go to www.logbook-software.example to obtain a licence or delete some dives from the logbook."

    ' This only shows a notice and loading carries on. Because it uses And rather than AndAlso,
    ' both conditions are always evaluated.
    If DiveCount >= 10 And Common.IsRegistered = False Then
      MessageBox.Show(Replace(strMsg, "%1", DiveCount), Title, MessageBoxButton.OK, MessageBoxImage.Information)
    End If

    cmbUpdate.Items.Clear()
    Dim strItem As String
    For Each objRow As DataRow In Common.LogDB.DBTable.Rows
      ' Each entry reads as number, date and entry time, dive time in minutes and depth in metres,
      ' separated by dashes.
      strItem = Converter.Format.ToNumericInt(objRow.Item("Number")) & " - " & Converter.Format.ToDateString(objRow.Item("Divedate")) & " " & Converter.Format.ToTimeString(objRow.Item("Entrytime"))
      strItem &= " - " & Converter.Format.ToNumericString(objRow.Item("Divetime")) & " min"
      strItem &= " - " & Converter.Format.ToNumericString(objRow.Item("Depth")) & " m"
      cmbUpdate.Items.Add(strItem)
    Next

    ' With an empty logbook there is nothing to update, so only adding stays possible; otherwise
    ' the newest entry is preselected.
    If cmbUpdate.Items.Count = 0 Then
      optUpdate.IsEnabled = False
    Else
      cmbUpdate.SelectedIndex = cmbUpdate.Items.Count - 1
    End If

  End Sub

  Private Sub ShowPreview(ByVal ArrList As ArrayList)
    Dim lstPreview As New List(Of PreviewItem(Of Object))
    For Each objItem As Object In ArrList
      lstPreview.Add(New PreviewItem(Of Object)(objItem))
    Next

    lstDives.ItemsSource = Nothing
    ' The old binding is cleared before the new preview list is bound.
    lstDives.ItemsSource = lstPreview

    lblDiveCount.Text = Common.lngDLL.LoadText(16006) & " " & ArrList.Count.ToString
    lblDiveCount.Visibility = Visibility.Visible

    ' Reports how many of the listed dives are currently selected.
    lblSelect3.Text = Common.lngDLL.LoadText(16010, lstDives.SelectedItems.Count.ToString, lstDives.Items.Count.ToString)

    If lstDives.Items.Count > 0 Then btnNext.IsEnabled = True

    ' The logbook combo is filled only on the first preview. Its handler is detached while the
    ' source and the first index are set, so cmbLogbook_SelectionChanged does not run for that
    ' initial selection.
    If cmbLogbook.ItemsSource Is Nothing Then
      If CurrentImport.LogbookList.Count > 0 Then
        cmbLogbook.Visibility = Visibility.Visible
        RemoveHandler cmbLogbook.SelectionChanged, AddressOf cmbLogbook_SelectionChanged
        cmbLogbook.ItemsSource = CurrentImport.LogbookList
        cmbLogbook.SelectedIndex = 0
        AddHandler cmbLogbook.SelectionChanged, AddressOf cmbLogbook_SelectionChanged
      Else
        cmbLogbook.Visibility = Visibility.Collapsed
      End If
    End If

  End Sub

#End Region

End Class
End Namespace
