' Shows the equipment list with a check box per item, totals the weight of the checked items, and
' stores named sets of checked IDs as XML files. LoadData builds one CheckedListViewItem per
' equipment record, tags it with the record ID and wires its CheckedChanged to
' lstEquipment_ItemChecked, which recomputes the weight and raises SelectionChanged. Check state
' moves as comma-separated ID strings: GetEquipmentIDs produces them and CheckItems applies them
' with SuppressEvent set, so only one recalculation runs at the end. LoadData discards check
' state, so callers that reload read the IDs first and reapply them afterwards. Set files sit in
' AppEquipmentSetPath, named after the current log file, then "@" and the set name.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Xml
Imports Alrevo.Logbook
Imports Alrevo.Tools


Namespace Alrevo.Controls
Public Class EquipmentPanel

   ''' <summary>
   ''' Raised when the checked items change, either one item at a time through
   ''' lstEquipment_ItemChecked or once after LoadEquipmentSet applies a set.
   ''' </summary>
   Public Event SelectionChanged(sender As Object, e As RoutedEventArgs)
   ''' <summary>
   ''' Raised when the select-set toolbar button is clicked, so the host can show its own set menu.
   ''' </summary>
   Public Event MenuClick(sender As Object, e As RoutedEventArgs)

   Public Property SelectedItem As Object
      Get
         Return lstEquipment.SelectedItem
      End Get
      Set(value As Object)
         lstEquipment.SelectedItem = value
      End Set
   End Property


   Public Property SelectedIndex As Integer
      Get
         Return lstEquipment.SelectedIndex
      End Get
      Set(value As Integer)
         lstEquipment.SelectedIndex = value
      End Set
   End Property


   Public Property ItemsSource As System.Collections.IEnumerable
      Get
         Return lstEquipment.ItemsSource
      End Get
      Set(value As System.Collections.IEnumerable)
         lstEquipment.ItemsSource = value
      End Set
   End Property


   Public ReadOnly Property Items As ItemCollection
      Get
         Return lstEquipment.Items
      End Get
   End Property

   ''' <summary>
   ''' Writes the label directly; the next CalcEquipmWeight run overwrites whatever was set here.
   ''' </summary>
   Public Property WeightSum As String
      Get
         Return txtWeightSum.Text
      End Get
      Set(value As String)
         txtWeightSum.Text = value
      End Set
   End Property


   Public Sub New()
      InitializeComponent()

      ' Settings are only read at run time, so the designer can build the panel without them.
      If (Not DesignerProperties.GetIsInDesignMode(Me)) Then
         ' With no stored value the default "0" is used, so the group toggle starts unchecked.
         tbbGroup.IsChecked = Converter.Format.ToBoolean(Settings.GetString("Logbook", "EquipmentGrouping", "0"))
         Dim strSetting As String = Settings.GetString("Logbook", "EquipmentColumns", "")
         Dim astrSettings() As String = Nothing

         If (strSetting <> "") Then astrSettings = strSetting.Split(","c)
         ' Widths are applied only when exactly four values are stored; an empty or malformed
         ' setting leaves the XAML widths in place.
         If ((Not astrSettings Is Nothing) AndAlso (astrSettings.Length = 4)) Then
            With grdEquipment
               ' The loop starts at column 1, so column 0 keeps its XAML width, and column i reads
               ' stored value i-1; for example "120,80,60,90" sets columns 1 to 4.
               For i As Integer = 1 To .Columns.Count - 1
                  .Columns(i).Width = CType(astrSettings(i - 1), Double)
               Next
            End With
         End If
      End If
   End Sub


   ''' <summary>
   ''' Writes the widths of every column from index 1 onward in the format the constructor reads
   ''' back, e.g. widths 119.6 and 80.2 become "120,80".
   ''' </summary>
   Public Sub SaveColumns()

      Dim strResult As String = ""

      With grdEquipment
         For i As Integer = 1 To .Columns.Count - 1
            strResult &= Math.Round(.Columns(i).Width).ToString() & ","
         Next
      End With

      Settings.SaveString("Logbook", "EquipmentColumns", strResult.TrimEnd(","c))
   End Sub


   ''' <summary>
   ''' Column headers and tooltips are filled from the language resource, so this must run again
   ''' whenever the language changes.
   ''' </summary>
   Public Sub Translate()
      With Common.lngDLL
         EquipmentCol1.Header = .LoadText(4546, True)
         EquipmentCol2.Header = .LoadText(4547, True)
         EquipmentCol3.Header = .LoadText(1408, True)
         EquipmentCol4.Header = .LoadText(4549, True)

         tbbSelectSet.ToolTip = .LoadText(18726)
         tbbSelectAll.ToolTip = .LoadText(20026)
         tbbSelectNone.ToolTip = .LoadText(20027)
         tbbSelectInv.ToolTip = .LoadText(20028)
         tbbEdit.ToolTip = .LoadText(2058)
         tbbGroup.ToolTip = .LoadText(18261) & " + " & .LoadText(18262)
      End With
   End Sub


   ''' <summary>
   ''' Rebuilds every row from the equipment records; any existing check state is lost.
   ''' </summary>
   Public Sub LoadData()
      Dim lst As New List(Of CheckedListViewItem)


      For Each oEquip As Logbook.Equipment In Logbook.Collections.GetEquipmentList
         Dim lviEquip As New CheckedListViewItem(oEquip.Item)

         AddHandler lviEquip.CheckedChanged, AddressOf lstEquipment_ItemChecked
         AddHandler lviEquip.MouseDoubleClick, AddressOf lstEquipment_MouseDoubleClick

         ' The record ID held in Tag is the key that CheckItems, GetEquipmentIDs and tbbEdit_Click
         ' use.
         lviEquip.Tag = oEquip.ID
         ' The group label is the translated active or inactive text. tbbSelectAll_Click and
         ' tbbSelectInv_Click compare against the active text, so both depend on this value.
         lviEquip.Group = IIf(oEquip.Inactive, Common.lngDLL.LoadText(18262) _
                              , Common.lngDLL.LoadText(18261)).ToString()
         lviEquip.SubItems.Add(oEquip.Manufacturer)
         ' Weight is shown with three decimals and converted to pounds when Common.UnitLbs is set;
         ' a missing weight becomes an empty cell, which CalcEquipmWeight skips as non-numeric.
         If (oEquip.Weight.HasValue) Then
            If Common.UnitLbs Then
               lviEquip.SubItems.Add(Converter.Format.ToNumericString(Calculations.Units.ToLbs(CSng(oEquip.Weight.Value)), 3))
            Else
               lviEquip.SubItems.Add(Converter.Format.ToNumericString(oEquip.Weight.Value, 3))
            End If
         Else
            lviEquip.SubItems.Add("")
         End If
         lviEquip.SubItems.Add(Converter.Format.ToDateString(oEquip.DateRevisionLast))

         lst.Add(lviEquip)
      Next

      lstEquipment.ItemsSource = Nothing
      lstEquipment.ItemsSource = lst
      ' Sorting and grouping by Group and then by Text are added only while the toggle is
      ' unchecked. Each call assigns a new list and so gets a new default view, which keeps the
      ' descriptions from piling up.
      If Not tbbGroup.IsChecked Then
         Dim lgvEquipment As CollectionView
         lgvEquipment = CType(CollectionViewSource.GetDefaultView(lstEquipment.ItemsSource), CollectionView)
         If lgvEquipment IsNot Nothing Then
            lgvEquipment.SortDescriptions.Add(New SortDescription("Group", ListSortDirection.Ascending))
            lgvEquipment.SortDescriptions.Add(New SortDescription("Text", ListSortDirection.Ascending))
            lgvEquipment.GroupDescriptions.Add(New PropertyGroupDescription("Group"))
         End If
      End If
   End Sub


   ''' <summary>
   ''' With Uncheck True every item is cleared first; with False the given IDs are added to the
   ''' current checks. For example "3,7" checks the items tagged 3 and 7. Non-numeric entries are
   ''' ignored, so an empty string checks nothing.
   ''' </summary>
   Public Sub CheckItems(ByVal IDs As String, Optional ByVal Uncheck As Boolean = True)
      Dim as1IDs() As String = IDs.Split(","c)

      ' While this flag is set, lstEquipment_ItemChecked does nothing, so changing many items does
      ' not recompute the weight or raise SelectionChanged for each one.
      SuppressEvent = True
      For Each lviEquip As CheckedListViewItem In lstEquipment.Items
         If Uncheck Then lviEquip.IsChecked = False

         For i As Integer = 0 To as1IDs.Length - 1
            If IsNumeric(as1IDs(i)) AndAlso as1IDs(i) = lviEquip.Tag Then
               lviEquip.IsChecked = True
            End If
         Next
      Next

      ' A single recalculation replaces the per-item ones that were suppressed. No
      ' SelectionChanged is raised here, so callers that need it raise it themselves.
      CalcEquipmWeight()
      SuppressEvent = False
   End Sub


   ''' <summary>
   ''' Returns the Tags of checked items in list order, joined by commas: items 3 and 7 checked give
   ''' "3,7", and none checked gives "".
   ''' </summary>
   Public Function GetEquipmentIDs() As String
      Dim Result As String = ""

      For Each lviEquip As CheckedListViewItem In lstEquipment.Items
         If lviEquip.IsChecked Then Result &= lviEquip.Tag.ToString() & ","
      Next

      Return Result.TrimEnd(","c)
   End Function


   ''' <summary>
   ''' Adds up SubItems(2) of each checked item when that text is numeric. For example 1.5 and 2.25
   ''' show "3.75" with the unit text, and a total of zero clears the label and hides the icon.
   ''' </summary>
   Public Sub CalcEquipmWeight()
      Dim dblWeightSum As Double = 0

      For Each lviEquip As CheckedListViewItem In lstEquipment.Items
         If (lviEquip.IsChecked) AndAlso (IsNumeric(lviEquip.SubItems(2))) Then
            dblWeightSum += CDbl(lviEquip.SubItems(2))
         End If
      Next

      If dblWeightSum > 0 Then
         txtWeightSum.Text = String.Format("{0} {1}", Math.Round(dblWeightSum, 3), Calculations.Units.GetWeightString(Common.UnitLbs))
         imgWeightSum.Visibility = Visibility.Visible
      Else
         txtWeightSum.Text = ""
         imgWeightSum.Visibility = Visibility.Collapsed
      End If
   End Sub


   ''' <summary>
   ''' Writes an XML document whose root Equipment element holds program, version, log-file and
   ''' description details, then the checked IDs and their count.
   ''' </summary>
   Public Sub SaveEquipmentSet(ByVal Filename As String, Optional ByVal Description As String = "")
      Dim strEquipmentIDs As String = GetEquipmentIDs()
      Dim xmlDoc As New XmlDocument
      Dim xmlDeclaration As XmlDeclaration
      Dim xmlElement As XmlElement
      Dim xmlComment As XmlComment
      Dim xmlChild As XmlElement

      xmlElement = xmlDoc.CreateElement("Equipment")
      xmlDoc.AppendChild(xmlElement)
      xmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
      xmlDoc.InsertBefore(xmlDeclaration, xmlElement)

      xmlComment = xmlDoc.CreateComment(Common.ProgramTitle & " Equipment Set File")
      xmlDoc.InsertBefore(xmlComment, xmlElement)

      xmlChild = xmlDoc.CreateElement("Program")
      xmlChild.InnerText = Common.ProgramTitle
      xmlElement.AppendChild(xmlChild)

      xmlChild = xmlDoc.CreateElement("Appversion")
      xmlChild.InnerText = My.Application.Info.Version.ToString(4)
      xmlElement.AppendChild(xmlChild)

      xmlChild = xmlDoc.CreateElement("Dbversion")
      xmlChild.InnerText = Logbook.Info.DBVersion.ToString()
      xmlElement.AppendChild(xmlChild)

      xmlChild = xmlDoc.CreateElement("Url")
      xmlChild.InnerText = Web.GetAlreVoURL()
      xmlElement.AppendChild(xmlChild)

      xmlChild = xmlDoc.CreateElement("Datecreated")
      xmlChild.InnerText = Now.ToString()
      xmlElement.AppendChild(xmlChild)

      xmlChild = xmlDoc.CreateElement("Logfile")
      xmlChild.InnerText = File.FileOnly(Common.LogFile)
      xmlElement.AppendChild(xmlChild)

      xmlChild = xmlDoc.CreateElement("Description")
      xmlChild.InnerText = Description
      xmlElement.AppendChild(xmlChild)

      xmlChild = xmlDoc.CreateElement("ItemCount")
      ' Empty entries are dropped, so no checked items gives a count of 0 rather than 1.
      xmlChild.InnerText = strEquipmentIDs.Split(",".ToCharArray(), StringSplitOptions.RemoveEmptyEntries).Length
      xmlElement.AppendChild(xmlChild)

      xmlChild = xmlDoc.CreateElement("EquipmentIDs")
      xmlChild.InnerText = strEquipmentIDs
      xmlElement.AppendChild(xmlChild)

      ' The log-file name and "@" are always put in front. A name with no backslash is placed in
      ' AppEquipmentSetPath, and ".xml" is added when missing. LoadEquipmentSet and
      ' DeleteEquipmentSet build their paths the same way.
      Filename = File.FileOnly(Common.LogFile, True) & "@" & Filename
      If Not Filename.Contains("\") Then
         Filename = Common.AppEquipmentSetPath & Filename
      End If
      If Not Filename.ToLower().EndsWith(".xml") Then
         Filename &= ".xml"
      End If

      ' An existing file is overwritten only when the user answers Yes; answering No skips the
      ' save.
      If (Not IO.File.Exists(Filename)) OrElse _
         (MessageBox.Show(Common.lngDLL.LoadText(18730), Common.lngDLL.LoadText(18726), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes) Then
         xmlDoc.Save(Filename)
      End If
   End Sub


   Public Sub LoadEquipmentSet(Filename As String)
      Dim xmlDoc As New XmlDocument
      Dim oNode As XmlNode

      If Filename IsNot Nothing AndAlso Filename <> "" Then
         Filename = File.FileOnly(Common.LogFile, True) & "@" & Filename
         If Not Filename.Contains("\") Then
            Filename = Common.AppEquipmentSetPath & Filename
         End If
         If Not Filename.ToLower().EndsWith(".xml") Then
            Filename &= ".xml"
         End If

         If IO.File.Exists(Filename) Then
            ' With no resolver, loading does not fetch any external resources the file refers to.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(Filename)
            oNode = xmlDoc.SelectSingleNode("/Equipment")
            If oNode IsNot Nothing Then
               ' Passing False merges the set into the current checks instead of replacing them.
               ' CheckItems suppresses per-item events, so SelectionChanged is raised once on the
               ' next line.
               CheckItems(oNode.SelectSingleNode("EquipmentIDs").InnerText, False)
               RaiseEvent SelectionChanged(Me, New RoutedEventArgs)
            End If
         End If

      End If
   End Sub


   ''' <summary>
   ''' Deleting a set that does not exist, or passing an empty name, does nothing.
   ''' </summary>
   Public Sub DeleteEquipmentSet(ByVal Filename As String)
      If Filename IsNot Nothing AndAlso Filename <> "" Then
         Filename = File.FileOnly(Common.LogFile, True) & "@" & Filename
         If Not Filename.Contains("\") Then
            Filename = Common.AppEquipmentSetPath & Filename
         End If
         If Not Filename.ToLower().EndsWith(".xml") Then
            Filename &= ".xml"
         End If

         If IO.File.Exists(Filename) Then
            IO.File.Delete(Filename)
         End If
      End If
   End Sub


   ''' <summary>
   ''' Returns full paths of the current log file's set files, or an empty list when the folder does
   ''' not exist.
   ''' </summary>
   Public Function GetEquipmentSets() As List(Of String)
      If IO.Directory.Exists(Common.AppEquipmentSetPath) Then
         Return New List(Of String)(IO.Directory.GetFiles(Common.AppEquipmentSetPath _
                                                          , File.FileOnly(Common.LogFile, True) & "@*.xml"))
      Else
         Return New List(Of String)
      End If
   End Function


   Public Function GetEquipmentSetNames(ByVal WithoutExtension As Boolean) As List(Of String)
      If IO.Directory.Exists(Common.AppEquipmentSetPath) Then
         Dim strLogFile As String = File.FileOnly(Common.LogFile, True)
         Dim strEquipmentSets As List(Of String) = Nothing
         strEquipmentSets = New List(Of String)(IO.Directory.GetFiles(Common.AppEquipmentSetPath _
                                                                      , strLogFile & "@*.xml"))
         For i As Integer = 0 To strEquipmentSets.Count - 1
            ' Drops the folder, then skips strLogFile.Length + 1 characters to remove the log-file
            ' prefix and the "@". For example, with prefix "Dives", Substring(6) starts right
            ' after "Dives@".
            strEquipmentSets(i) = File.FileOnly(strEquipmentSets(i), WithoutExtension).Substring(strLogFile.Length + 1)
         Next

         Return strEquipmentSets
      Else
         Return New List(Of String)
      End If
   End Function


   ''' <summary>
   ''' Attached to each item's CheckedChanged in LoadData. It is ignored while CheckItems is
   ''' running.
   ''' </summary>
   Public Sub lstEquipment_ItemChecked(ByVal sender As Object)
      If Not SuppressEvent Then
         CalcEquipmWeight()
         RaiseEvent SelectionChanged(Me, New RoutedEventArgs)
      End If
   End Sub


   Private Sub lstEquipment_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
      tbbEdit.PerformClick()
   End Sub


   ''' <summary>
   ''' Space toggles every selected item. Each toggle fires that item's CheckedChanged, so the
   ''' weight and SelectionChanged update item by item.
   ''' </summary>
   Private Sub lstEquipment_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles lstEquipment.PreviewKeyDown
      If lstEquipment.IsKeyboardFocusWithin Then
         If e.Key = Key.Space Then
            If lstEquipment.SelectedItem IsNot Nothing Then
               For Each lviItem As CheckedListViewItem In lstEquipment.SelectedItems
                  lviItem.IsChecked = Not lviItem.IsChecked
               Next
            End If
         End If
      End If
   End Sub


   Private Sub tbbSelectAll_Click(sender As Object, e As RoutedEventArgs) Handles tbbSelectAll.Click
      For Each lviEquip As CheckedListViewItem In lstEquipment.Items
         ' While the group toggle is unchecked, only items in the active group are checked; when
         ' it is checked, every item is.
         If lviEquip.Group = Common.lngDLL.LoadText(18261) OrElse tbbGroup.IsChecked Then
            lviEquip.IsChecked = True
         End If
      Next
   End Sub


   Private Sub tbbSelectNone_Click(sender As Object, e As RoutedEventArgs) Handles tbbSelectNone.Click
      ' Clears every item whatever its group, unlike select-all and invert. Each change raises
      ' SelectionChanged on its own.
      For Each lviEquip As CheckedListViewItem In lstEquipment.Items
         lviEquip.IsChecked = False
      Next
   End Sub


   Private Sub tbbSelectInv_Click(sender As Object, e As RoutedEventArgs) Handles tbbSelectInv.Click
      For Each lviEquip As CheckedListViewItem In lstEquipment.Items
         ' Inverts only active-group items unless the group toggle is checked, the same rule as
         ' select-all.
         If lviEquip.Group = Common.lngDLL.LoadText(18261) OrElse tbbGroup.IsChecked Then
            lviEquip.IsChecked = Not lviEquip.IsChecked
         End If
      Next
   End Sub


   Private Sub tbbSelectSet_Click(sender As Object, e As RoutedEventArgs) Handles tbbSelectSet.Click
      RaiseEvent MenuClick(Me, e)
   End Sub


   Private Sub tbbEdit_Click(sender As Object, e As RoutedEventArgs) Handles tbbEdit.Click

      Dim w As New frmDetails
      w.DataType = frmDetails.eDataType.Equipment

      ' Returns without opening anything if an equipment details window is already open.
      If Tools.SystemTools.FormIsOpen(w, "DataType", w.DataType) Then Return

      w.Owner = Tools.SystemTools.FormIsOpen(GetType(frmLogbook))
      ' Opens the details window at the selected row's record, using the ID kept in Tag.
      If lstEquipment.SelectedItem IsNot Nothing Then w.StartupID = CType(CType(lstEquipment.SelectedItem, CheckedListViewItem).Tag, Integer)
      w.CloseOnly = False

      If w.ShowDialog = True Then
         ' The dialog can add or change records, so the list is rebuilt, and the IDs read
         ' beforehand restore the checks that LoadData would otherwise lose.
         Dim strIDs As String = GetEquipmentIDs()
         LoadData()
         CheckItems(strIDs, True)
      End If
   End Sub


   Private Sub tbbGroup_Click(sender As Object, e As RoutedEventArgs) Handles tbbGroup.Click
      ' Stores the toggle as "1" or "0" so the constructor can restore it, then rebuilds the list
      ' so grouping follows the new state while keeping the checked IDs.
      Settings.SaveString("Logbook", "EquipmentGrouping", Converter.Format.ToBooleanString(tbbGroup.IsChecked, "1", "0"))
      Dim strIDs As String = GetEquipmentIDs()
      LoadData()
      CheckItems(strIDs, True)
   End Sub


End Class
End Namespace
