' Shows a trip's summary in a small clickable control, usually hosted in a popup: LoadData reads
' one Trip row and fills the name, rating, a three-line details block and an optional photo. A
' photo goes through two stages. Clicking the thumbnail (picTrip) swaps it for a larger copy
' (picTrip2 inside brdTrip2). Clicking that copy closes the hosting popup and opens a separate
' image viewer. Unloading resets the larger copy, and clicks on the rest of the control are passed
' on as the public Click event.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alrevo.Converter
Imports Alrevo.Logbook
Imports Alrevo.Tools

Namespace Alrevo.Controls
Public Class DetailsTripPopup

    Public Event Click(sender As Object, e As RoutedEventArgs)

    ''' <summary>
    ''' Returns False without touching any field when no Trip row has this ID, so earlier content
    ''' stays on screen. LogDB.DBTable is read right after LogDB.LoadData and holds that query's
    ''' result.
    ''' </summary>
    Public Function LoadData(ID As Integer) As Boolean
        Dim strDetails As String = ""
        LogDB.LoadData("SELECT * FROM Trip WHERE ID=" & ID, "Trip")
        If LogDB.DBTable.Rows.Count > 0 Then
            With LogDB.DBTable.Rows(0)
                Me.lblTrip.Text = Format.ToNormalString(.Item("TripName"))
                ' The rating is read as a Single, then CInt rounds it half to even, so 3.5 shows
                ' as 4 and 2.5 as 2.
                Me.ratRating.Value = CInt(Converter.Format.ToNumericSng(.Item("Rating")))
                strDetails = Converter.Format.CombineStrings(Converter.Format.CombineStrings(Converter.Format.ToDateString(.Item("StartDate")), " - ", Converter.Format.ToDateString(.Item("EndDate"))), Constants.vbNewLine)
                ' The country and shop names are looked up by the row's CountryID and ShopID. They
                ' form the second and third lines under the date range.
                strDetails &= Converter.Format.CombineStrings(Format.ToNormalString(LogDB.SQLScalar("SELECT Country FROM Country WHERE ID=" & Converter.Format.ToNumericString(.Item("CountryID"), 0, "-1"), -1)), Constants.vbNewLine)
                strDetails &= Format.ToNormalString(LogDB.SQLScalar("SELECT ShopName FROM Shop WHERE ID=" & Converter.Format.ToNumericString(.Item("ShopID"), 0, "-1"), -1))
                Me.lblDetails.Text = strDetails
                ' With no photo, Tag is cleared and the thumbnail is collapsed. The two-stage
                ' enlargement then can't be entered from the thumbnail.
                If Format.IsNull(.Item("Photo")) Then
                    picTrip2.Tag = Nothing
                    picTrip.Source = Nothing
                    picTrip.Visibility = Windows.Visibility.Collapsed
                Else
                    picTrip.Source = Database.ImageFromBlob(.Item("Photo"))
                    picTrip.Visibility = Windows.Visibility.Visible
                    picTrip.Cursor = SystemTools.GetCursor("Tools/Resources/Magnifier.ico")
                    ' Tag keeps the photo's file path for the image viewer. The control itself
                    ' shows the copy stored in the database.
                    picTrip2.Tag = Photo.GetAbsolutePath(Converter.Format.ToNormalString(.Item("PhotoPath")))
                    picTrip2.Cursor = SystemTools.GetCursor("Tools/Resources/Magnifier.ico")
                End If
                LoadData = True
            End With
        Else
            LoadData = False
        End If
    End Function

    ''' <summary>
    ''' Opens the trip details dialog modally, starting at ID (-1 by default). Returns the ID chosen
    ''' there when ShowDialog returns True. Returns -1 when it returns False or Nothing.
    ''' </summary>
    Public Shared Function OpenDetailsWindow(Owner As Window, Optional ID As Integer = -1) As Integer
        Dim wndDetails As New frmDetails
        wndDetails.Owner = Owner
        wndDetails.DataType = frmDetails.eDataType.Trip
        wndDetails.CloseOnly = False
        wndDetails.StartupID = ID
        If wndDetails.ShowDialog Then
            Return wndDetails.SelectedID
        Else
            Return -1
        End If
    End Function

    Private Sub picTrip_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles picTrip.MouseLeftButtonUp
        ' Marking the event handled stops the same click from reaching DetailsTripPopup_MouseUp,
        ' so enlarging the photo doesn't also raise Click.
        e.Handled = True
        Me.picTrip.Visibility = Windows.Visibility.Collapsed
        Me.picTrip2.Source = Me.picTrip.Source
        Me.brdTrip2.Visibility = Windows.Visibility.Visible
    End Sub

    Private Sub picTrip2_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles picTrip2.MouseLeftButtonUp
        e.Handled = True
        ' The popup is closed before the viewer opens, but only when the control's parent sits
        ' directly inside a Popup.
        If TypeOf CType(Me.Parent, FrameworkElement).Parent Is System.Windows.Controls.Primitives.Popup Then
            DirectCast(CType(Me.Parent, FrameworkElement).Parent, System.Windows.Controls.Primitives.Popup).IsOpen = False
        End If
        Dim wndImageViewer As New frmImageViewer
        Dim imgCurrentImage As ImageSource
        ' Prefers the full file on disk. If that file is gone, it falls back to the stored image
        ' already shown, and the viewer still gets the path.
        If IO.File.Exists(Me.picTrip2.Tag.ToString) Then
            imgCurrentImage = SystemTools.GetImageFromFile(Me.picTrip2.Tag.ToString)
        Else
            imgCurrentImage = Me.picTrip2.Source
        End If
        wndImageViewer.SetCurrentImage(New Photo(Me.picTrip2.Tag.ToString, imgCurrentImage))
        wndImageViewer.Show()
    End Sub

    ''' <summary>
    ''' Puts the control back to the thumbnail stage, so the enlarged copy isn't still showing the
    ''' next time it loads.
    ''' </summary>
    Private Sub picTrip2_Unloaded(sender As Object, e As RoutedEventArgs) Handles picTrip2.Unloaded
        Me.brdTrip2.Visibility = Windows.Visibility.Collapsed
        Me.picTrip2.Source = Nothing
    End Sub

    ''' <summary>
    ''' Any mouse button release that reaches this handler is reported as Click, passing the
    ''' original routed event along.
    ''' </summary>
    Private Sub DetailsTripPopup_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles MyBase.MouseUp
        RaiseEvent Click(Me, New RoutedEventArgs(e.RoutedEvent))
    End Sub
End Class
End Namespace
