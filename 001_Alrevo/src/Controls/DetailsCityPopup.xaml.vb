' Shows one City record chosen by ID: the name, a type label and, when present, a map picture.
' LoadData fills the controls from LogDB and stores the map's file path in picCity2.Tag. A left
' click on the small picture switches to the enlarged picCity2 view. A click on that view closes
' the hosting popup and opens an image viewer using the stored path. Any mouse-up on the control
' is passed on as Click, and OpenDetailsWindow lets the user pick a city from a dialog.
Option Explicit On
Imports DevExpress.Xpf.DXSplashScreen
Imports System.IO, System.Windows.Controls
Imports Alrevo.Logbook, Alrevo.Tools, System.Windows.Media.Imaging
Imports Alrevo.Converter

Namespace Alrevo.Controls
Public Class DetailsCityPopup
    Public Event Click As ClickEventHandler

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Returns False and leaves the controls unchanged when no row matches; otherwise it fills them
    ''' from the first row of LogDB.DBTable, which the query just loaded.
    ''' </summary>
    Public Function LoadData(ID As Integer) As Boolean
        LogDB.LoadData("SELECT * FROM City WHERE ID=" & ID, "City")
        If LogDB.DBTable.Rows.Count > 0 Then
            With LogDB.DBTable.Rows(0)
                lblCity.Text = Format.ToNormalString(.Item("City"))
                ' The Type value becomes a numeric string and is looked up in the city type list
                ' to get the display text shown after text 4509.
                lblCityType.Text = lngDLL.LoadText(4509) & " " & Logbook.Collections.GetListItem(Format.ToNumericString(.Item("Type")), Logbook.Collections.GetCityTypeList)
                If Format.IsNull(.Item("Map")) = True Then
                    'no picture
                    picCity2.Tag = Nothing
                    picCity.Source = Nothing
                    picCity.Visibility = Visibility.Hidden
                Else
                    'show photo
                    picCity.Source = Database.ImageFromBlob(.Item("Map"))
                    picCity.Visibility = Visibility.Visible
                    picCity.Cursor = SystemTools.GetCursor("Tools/Resources/Magnifier.ico")
                    ' Tag holds the absolute file path for the viewer; the blob above only
                    ' supplies the picture shown here.
                    picCity2.Tag = Photo.GetAbsolutePath(Format.ToNormalString(.Item("MapPath")))
                    picCity2.Cursor = SystemTools.GetCursor("Tools/Resources/Magnifier.ico")
                End If
                Return True
            End With
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Opens the details dialog for cities with ID preselected (default -1) and returns SelectedID
    ''' when the dialog ends True, otherwise -1.
    ''' </summary>
    Public Shared Function OpenDetailsWindow(Owner As Window, Optional ID As Integer = -1) As Integer
        Dim dlgDetails As New frmDetails

        dlgDetails.Owner = Owner
        dlgDetails.DataType = frmDetails.eDataType.City
        dlgDetails.CloseOnly = False
        dlgDetails.StartupID = ID

        If dlgDetails.ShowDialog = True Then
            OpenDetailsWindow = dlgDetails.SelectedID
        Else
            OpenDetailsWindow = -1
        End If
    End Function

    Private Sub picCity_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles picCity.MouseLeftButtonUp
        ' Marks the event handled so the click that enlarges the picture does not travel further
        ' up the tree.
        e.Handled = True
        picCity.Visibility = Visibility.Hidden
        ' The enlarged view reuses the image already decoded from the blob.
        picCity2.Source = picCity.Source
        brdCity2.Visibility = Visibility.Visible
    End Sub

    Private Sub picCity2_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles picCity2.MouseLeftButtonUp
        e.Handled = True
        ' The popup is closed only when this control's parent sits directly inside a Popup.
        If TypeOf CType(Parent, FrameworkElement).Parent Is Primitives.Popup Then
            CType(CType(Parent, FrameworkElement).Parent, System.Windows.Controls.Primitives.Popup).IsOpen = False
        End If
        With New frmImageViewer
            ' The file on disk is preferred; if it is missing, the viewer gets the in-memory map
            ' image under the same path.
            If IO.File.Exists(picCity2.Tag.ToString) Then
                .SetCurrentImage(New Photo(picCity2.Tag.ToString, SystemTools.GetImageFromFile(picCity2.Tag.ToString)))
            Else
                .SetCurrentImage(New Photo(picCity2.Tag.ToString, picCity2.Source))
            End If
            .Show()
        End With
    End Sub

    Private Sub picCity2_Unloaded(sender As Object, e As RoutedEventArgs) Handles picCity2.Unloaded
        ' Hides the enlarged view and drops its image whenever the element unloads.
        brdCity2.Visibility = Visibility.Hidden
        picCity2.Source = Nothing
    End Sub

    ''' <summary>
    ''' Raises Click with new RoutedEventArgs that carry only the routed event, so the button and
    ''' position are lost.
    ''' </summary>
    Private Sub DetailsCityPopup_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp
        RaiseEvent Click(Me, New RoutedEventArgs(e.RoutedEvent))
    End Sub

    Public Delegate Sub ClickEventHandler(sender As Object, e As RoutedEventArgs)
End Class
End Namespace
