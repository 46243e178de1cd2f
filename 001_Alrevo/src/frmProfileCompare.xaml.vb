' Overlays several dive profiles in one window for comparison. Each profile is a transparent
' Profile control stacked in panProfile with its own colour. AddProfile copies the source profile,
' takes a free colour from ColorList and adds matching entries to cmbProfile and the stkProfile
' legend, so the three collections stay aligned by index; Delete depends on that alignment.
' Normalize recomputes the shared axis extremes after each add or delete. The toolbar toggles push
' their state to every control and are saved when the window closes.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alrevo.Controls
Imports Alrevo.Logbook

Namespace Alrevo
Public Class frmProfileCompare
  ''' <summary>
  ''' Set in Loaded and cleared on the first Closing, so size and settings are saved only once.
  ''' </summary>
  Private MeIsOpen As Boolean
  ''' <summary>
  ''' Extremes shared by all profiles, recomputed by Normalize so every overlay uses the same scale.
  ''' </summary>
  Private MaxY As Double
  Private MinY As Double
  Private MaxX As Double
  ''' <summary>
  ''' Palette of eight colours, each flagged True while a profile uses it; Delete sets the flag back
  ''' to False so the colour can be reused.
  ''' </summary>
  Private ColorList As New Dictionary(Of System.Windows.Media.Color, Boolean)

#Region "Constructor"
#End Region

#Region "Form"
  Private Sub frmProfileCompare_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    MeIsOpen = True
    ' Restores the saved size, defaulting to 800x600 centred on the main form.
    Tools.SystemTools.GetWindowSize(Me, WindowState.Normal, New Size(800, 600), Tools.SystemTools.GetCenterParent(Common.MainForm, Me))
    Tools.SystemTools.SetWindowBackground(Me)
    Translate()

    ' Must run before any AddProfile call, which picks colours from this list.
    LoadColors()

    tbbGrid.IsChecked = Converter.Format.ToBoolean(Settings.GetString("ProfileCompare", "Grid", "0"))
    tbbCrosshair.IsChecked = Converter.Format.ToBoolean(Settings.GetString("ProfileCompare", "Crosshair", "0"))
    tbbAverage.IsChecked = Converter.Format.ToBoolean(Settings.GetString("ProfileCompare", "Average", "0"))
    tbbProfileLabels.IsChecked = Converter.Format.ToBoolean(Settings.GetString("ProfileCompare", "ProfileLabels", "1"))
    tbbLegend.IsChecked = Converter.Format.ToBoolean(Settings.GetString("ProfileCompare", "Legend", "1"))
    ' Setting IsChecked does not raise Click, so the handler is called directly to apply the
    ' restored legend state.
    tbbLegend_Click(Nothing, Nothing)
  End Sub

  Private Sub frmProfileCompare_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
    If e.Key = Key.Delete Then tbbDelete.PerformClick()
  End Sub

  Private Sub frmProfileCompare_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    If MeIsOpen Then
      MeIsOpen = False
      Tools.SystemTools.SetWindowSize(Me)
      If Owner IsNot Nothing Then Owner.Focus()

      Settings.SaveString("ProfileCompare", "Grid", Converter.Format.ToBooleanString(tbbGrid.IsChecked, "1", "0"))
      Settings.SaveString("ProfileCompare", "Crosshair", Converter.Format.ToBooleanString(tbbCrosshair.IsChecked, "1", "0"))
      Settings.SaveString("ProfileCompare", "Average", Converter.Format.ToBooleanString(tbbAverage.IsChecked, "1", "0"))
      Settings.SaveString("ProfileCompare", "ProfileLabels", Converter.Format.ToBooleanString(tbbProfileLabels.IsChecked, "1", "0"))
      Settings.SaveString("ProfileCompare", "Legend", Converter.Format.ToBooleanString(tbbLegend.IsChecked, "1", "0"))
    End If
  End Sub
#End Region

#Region "Methods"
  Public Sub AddProfile(DiveProfile As Controls.Profile, DiveNumber As String)
    ' Builds the label from the first FirstName in the Personal table, or a translated fallback,
    ' giving e.g. "Name #12".
    Dim Name As String = Converter.Format.ToNormalString(Common.LogDB.SQLScalar("SELECT First(FirstName) AS FirstName FROM Personal", -1))
    If Name = "" Then Name = Common.lngDLL.LoadText(13273)
    Name += " #" + DiveNumber

    Dim NewProfile As New Controls.Profile
    ' Assigns the result of the source builder's Clone rather than the source builder object
    ' itself.
    NewProfile.ProfileB = DirectCast(DiveProfile.ProfileB.Clone, ProfileBuilder)
    ' Transparent backgrounds let the stacked profiles show through one another.
    NewProfile.Background = Brushes.Transparent
    NewProfile.InnerBackground = Brushes.Transparent
    NewProfile.ShowCrosshair = tbbCrosshair.IsChecked
    NewProfile.ShowAverage = tbbAverage.IsChecked
    NewProfile.ShowAllGasLabels = tbbProfileLabels.IsChecked
    panProfile.Children.Add(NewProfile)

    ' Takes the first entry still flagged False; exiting right after the flag changes means the
    ' loop never advances over the altered dictionary.
    For Each Item In ColorList
      If Not Item.Value Then
        NewProfile.ProfileColor = Item.Key
        ColorList(Item.Key) = True
        Exit For
      End If
    Next
    NewProfile.Freeze()

    NewProfile.IsRebreather = DiveProfile.IsRebreather
    For Each Tank In DiveProfile.TankList
      NewProfile.TankList.Add(Tank.Key, Tank.Value)
    Next

    ' The combo entry carries the colour and name, at the same index as the control in panProfile.
    Dim NewItem As New ProfileItem(New SolidColorBrush(NewProfile.ProfileColor), Name)
    cmbProfile.Items.Add(NewItem)
    ' Selects the newest profile so Delete targets it by default.
    cmbProfile.SelectedIndex = cmbProfile.Items.Count - 1

    Dim NewText As New TextBlock
    NewText.Foreground = New SolidColorBrush(NewProfile.ProfileColor)
    NewText.Text = Name
    stkProfile.Children.Add(NewText)
    ' Every add rescales all profiles, not only the new one.
    Normalize()
  End Sub

  Private Sub Translate()
    Dim Translation As Language = Common.lngDLL
    Title = Translation.LoadText(18302)

    tbbCrosshair.ToolTip = Translation.LoadText(18126)
    tbbAverage.ToolTip = Translation.LoadText(18128)
    tbbGrid.ToolTip = Translation.LoadText(18129)
    tbbProfileLabels.ToolTip = Translation.LoadText(18284)
    tbbLegend.ToolTip = Translation.LoadText(11108)

    ' The tooltip also shows the Del shortcut that the KeyUp handler forwards.
    tbbDelete.ToolTip = Tools.SystemTools.GetShortcutString(Translation.LoadText(4556), Forms.Shortcut.Del)
    tbbDelete.Text = Translation.LoadText(4556)
    Translation = Nothing
  End Sub

  Private Sub LoadColors()
    ' Clearing first resets every in-use flag to False.
    ColorList.Clear()
    ColorList.Add(Colors.RoyalBlue, False)
    ColorList.Add(Colors.Chocolate, False)
    ColorList.Add(Colors.Green, False)
    ColorList.Add(Colors.DarkOrchid, False)
    ColorList.Add(Colors.YellowGreen, False)
    ColorList.Add(Colors.SlateGray, False)
    ColorList.Add(Colors.LightSeaGreen, False)
    ColorList.Add(Colors.Gold, False)
  End Sub

  Private Sub Normalize()
    MaxX = 0
    MaxY = 0
    ' MinY starts at the largest double so the first profile's minimum always replaces it. With
    ' dive times 40 and 55, MaxX becomes 55; only the 55 profile shows scales, and both receive
    ' MaxX 55.
    MinY = Double.MaxValue

    For Each Item As Controls.Profile In panProfile.Children
      ' Set up before GetMax and GetMin are read.
      Item.SetupProfile()
      If Item.ProfileB.DiveTime > MaxX Then MaxX = Item.ProfileB.DiveTime
      If Item.GetMax > MaxY Then MaxY = Item.GetMax
      If Item.GetMin < MinY Then MinY = Item.GetMin
    Next
    For Each Item As Controls.Profile In panProfile.Children
      ' Profiles shorter than the longest hide their axes so only one set is drawn; ties all show
      ' theirs.
      If Item.ProfileB.DiveTime < MaxX Then
        Item.ShowScaleX = False
        Item.ShowScaleY = False
      Else
        Item.ShowScaleX = True
        Item.ShowScaleY = True
      End If
      Item.OverwriteMaxMin(MaxY, MinY, MaxX)
      Item.Refresh()
    Next
    ' Scale visibility may have changed, so the grid is reapplied to match it.
    If tbbGrid.IsChecked Then tbbGrid_Click(Nothing, Nothing)
  End Sub
#End Region

#Region "Toolbar"
#Region "Grid"
  Private Sub tbbGrid_Click(sender As Object, e As RoutedEventArgs) Handles tbbGrid.Click
    If panProfile.Children.Count > 0 Then
      For Each Item As Controls.Profile In panProfile.Children
        ' Only profiles that draw axes get grid lines, so overlaid grids are not duplicated.
        If Item.ShowScaleX Then
          Item.ShowGridX = tbbGrid.IsChecked
          Item.ShowGridY = tbbGrid.IsChecked
        Else
          Item.ShowGridX = False
          Item.ShowGridY = False
        End If
        Item.Refresh()
      Next
    End If
  End Sub
#End Region
#Region "Crosshair"
  Private Sub tbbCrosshair_Click(sender As Object, e As RoutedEventArgs) Handles tbbCrosshair.Click
    If panProfile.Children.Count > 0 Then
      For Each Item As Controls.Profile In panProfile.Children
        ' Unlike the other toggles, no Refresh is called here.
        Item.ShowCrosshair = tbbCrosshair.IsChecked
      Next
    End If
  End Sub
#End Region
#Region "Average"
  Private Sub tbbAverage_Click(sender As Object, e As RoutedEventArgs) Handles tbbAverage.Click
    If panProfile.Children.Count > 0 Then
      For Each Item As Controls.Profile In panProfile.Children
        Item.ShowAverage = tbbAverage.IsChecked
        Item.Refresh()
      Next
    End If
  End Sub
#End Region
#Region "Profile Labels"
  Private Sub tbbProfileLabels_Click(sender As Object, e As RoutedEventArgs) Handles tbbProfileLabels.Click
    If panProfile.Children.Count > 0 Then
      For Each Item As Controls.Profile In panProfile.Children
        Item.ShowAllGasLabels = tbbProfileLabels.IsChecked
        Item.Refresh()
      Next
    End If
  End Sub
#End Region

#Region "Legend"
  Private Sub tbbLegend_Click(sender As Object, e As RoutedEventArgs) Handles tbbLegend.Click
    If tbbLegend.IsChecked Then
      stkProfile.Visibility = Visibility.Visible
    Else
      ' Hidden rather than Collapsed keeps the legend's layout space.
      stkProfile.Visibility = Visibility.Hidden
    End If
  End Sub
#End Region

#Region "Delete"
  Private Sub tbbDelete_Click(sender As Object, e As RoutedEventArgs) Handles tbbDelete.Click
    If cmbProfile.SelectedIndex >= 0 Then
      ' Relies on panProfile, stkProfile and cmbProfile sharing indexes.
      Dim SelectedChart As Controls.Profile = DirectCast(panProfile.Children(cmbProfile.SelectedIndex), Controls.Profile)
      ColorList(SelectedChart.ProfileColor) = False
      ' SelectedIndex is read again for each removal, so the combo item must be removed last;
      ' removing it changes the selection.
      panProfile.Children.RemoveAt(cmbProfile.SelectedIndex)
      stkProfile.Children.RemoveAt(cmbProfile.SelectedIndex)
      cmbProfile.Items.RemoveAt(cmbProfile.SelectedIndex)

      If cmbProfile.Items.Count > 0 Then
        ' When nothing is left, SelectedIndex stays -1 and further deletes do nothing.
        cmbProfile.SelectedIndex = cmbProfile.Items.Count - 1
      End If
      ' With no profiles left, both loops in Normalize are skipped.
      Normalize()
    End If
  End Sub
#End Region
#End Region

#Region "Helper"
  ''' <summary>
  ''' Combo entry pairing a profile's brush with its display name; ToString returns the name, which
  ''' a ComboBox shows when it has no item template.
  ''' </summary>
  Private Class ProfileItem
    Public Property ProfileColor As Brush = Brushes.Transparent
    Public Property Text As String = ""

    ''' <summary>
    ''' Leaves the transparent brush and empty text defaults.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(pProfileColor As Brush, pText As String)
      ProfileColor = pProfileColor
      Text = pText
    End Sub

    Public Overrides Function ToString() As String
      Return Text
    End Function
  End Class
#End Region
End Class
End Namespace
