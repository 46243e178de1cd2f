' Shows one buddy's name and photo as a clickable tile and offers a shared helper that opens the
' buddy picker dialog. LoadData runs a query through the shared LogDB object and reads its DBTable
' immediately, so the table must not be reloaded between those two steps. Mouse handlers tint the
' background for hover and press, and releasing the button raises Click.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alrevo.Converter
Imports Alrevo.Tools
Imports Alrevo.Logbook

Namespace Alrevo.Controls
Public Class DetailsBuddyPopup

  Public Event Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
  ''' <summary>
  ''' Set only by a successful LoadData, so a failed load keeps the previous ID.
  ''' </summary>
  Private m_BuddyID As Integer

  Public ReadOnly Property BuddyID As Integer
    Get
      Return m_BuddyID
    End Get
  End Property

  Public Function LoadData(ID As Integer) As Boolean

    LogDB.LoadData("SELECT ID, Firstname, Lastname, Photo FROM Buddy WHERE ID=" & ID, "Buddy")
    ' No row for the ID returns False and leaves the label and picture unchanged.
    If LogDB.DBTable.Rows.Count > 0 Then

      With LogDB.DBTable.Rows(0)
        lblBuddy.Text = Format.CombineStrings(Format.ToNormalString(.Item("Firstname")), " ", Format.ToNormalString(.Item("Lastname")))
        ' A null photo column falls back to the bundled 32×32 user picture.
        If Format.IsNull(.Item("Photo")) Then
          picBuddy.Source = SystemTools.GetImageFromResource("Controls/Images/UserPic32x32.png")
        Else
          picBuddy.Source = Database.ImageFromBlob(.Item("Photo"))
        End If
      End With

      m_BuddyID = ID
      Return True

    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' Opens the details dialog in buddy mode with checkboxes, optionally pre-checking CheckedIDs and
  ''' selecting SelectedID (-1 by default).
  ''' </summary>
  Public Shared Function OpenDetailsWindow(Owner As Window, Optional CheckedIDs() As String = Nothing, Optional SelectedID As Integer = -1) As BuddyGroup

    Dim DataWindow As New frmDetails
    Dim bg As New BuddyGroup

    With DataWindow
      .Owner = Owner
      .DataType = frmDetails.eDataType.Buddy
      .CloseOnly = False
      .ShowCheckboxes = True
      .StartupID = SelectedID
      If CheckedIDs IsNot Nothing Then
        .StartupIDs = CheckedIDs
      End If
      ' Both branches return a group; on cancel it is empty, otherwise it holds one buddy per
      ' ticked item, built from the item's Tag as ID and Text as name.
      If .ShowDialog = True Then
        For Each chk As CheckedListViewItem In .CheckedItems
          If chk.IsChecked Then
            bg.Buddies.Add(New Alrevo.Logbook.Buddy(CInt(chk.Tag), chk.Text, True))
          End If
        Next
        Return bg
      Else
        Return bg
      End If
    End With

  End Function

  Private Sub DetailsBuddyPopup_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
    Me.Background = New SolidColorBrush(Color.FromRgb(227, 227, 227))
  End Sub

  Private Sub DetailsBuddyPopup_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp
    Me.Background = New SolidColorBrush(Color.FromRgb(237, 237, 237))
    ' Click is raised on release, not on press.
    RaiseEvent Click(Me, New RoutedEventArgs(e.RoutedEvent))
  End Sub

  Private Sub DetailsBuddyPopup_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
    Me.Background = New SolidColorBrush(Color.FromRgb(237, 237, 237))
  End Sub

  Private Sub DetailsBuddyPopup_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
    Me.Background = Brushes.Transparent
  End Sub
End Class
End Namespace
