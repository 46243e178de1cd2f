' Shows one dive place from the log database in a popup: its name, maximum depth in feet or
' metres, rating, difficulty and an optional map image. LoadData must run first; it fills every
' field and returns False when no row matches. A click on the small map swaps it for a larger
' copy, and a click on that copy closes the hosting Popup and opens the image in a viewer window.
' OpenDetailsWindow is the modal route for picking a place and returns its ID.
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Alrevo.Calculations

Namespace Alrevo.Controls
    Public Class DetailsPlacePopup
        Public Event Click(sender As Object, e As RoutedEventArgs)
        ''' <summary>
        ''' Set by LoadData before the query runs, so it keeps the requested ID even when no row is
        ''' found.
        ''' </summary>
        Dim m_ID As Integer

        Public ReadOnly Property ID As Integer
            Get
                Return m_ID
            End Get
        End Property

        Public Sub New()
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            If Not DesignerProperties.GetIsInDesignMode(Me) Then
                Dim lngDLL As Language = Common.lngDLL
                lblMaxDepth.Text = lngDLL.LoadText(4522)
                lblRating.Text = lngDLL.LoadText(4579)
                lblDifficulty.Text = lngDLL.LoadText(4578)
                lngDLL = Nothing
            End If
        End Sub

        Public Function LoadData(ID As Integer) As Boolean
            m_ID = ID

            ' The query result lands in the shared Common.LogDB.DBTable, so it has to be read
            ' right away, before any other LoadData call replaces it.
            Common.LogDB.LoadData("SELECT * FROM Place WHERE ID=" & ID.ToString, "Place")
            If Common.LogDB.DBTable.Rows.Count > 0 Then
                Dim tblRow As DataRow = Common.LogDB.DBTable.Rows(0)

                lblPlace.Text = Converter.Format.ToNormalString(tblRow("Place"))

                ' Feet are used only when the unit setting is on and the depth isn't null; a null
                ' depth goes to the metre branch. For example, if ToFeet returns 98.43, Math.Round
                ' gives 98 and the text becomes "98ft".
                If Common.UnitFeet AndAlso Not Converter.Format.IsNull(tblRow("MaxDepth")) Then
                    txtMaxDepth.Text = Math.Round(Units.ToFeet(CType(tblRow("MaxDepth"), Single))).ToString

                    If txtMaxDepth.Text <> "" Then
                        txtMaxDepth.Text &= "ft"
                    End If
                Else
                    txtMaxDepth.Text = Converter.Format.ToNumericString(tblRow("MaxDepth"))

                    ' The unit suffix is added only to non-empty text, so a missing depth shows as
                    ' blank.
                    If txtMaxDepth.Text <> "" Then
                        txtMaxDepth.Text &= "m"
                    End If
                End If

                ratRating.Value = Converter.Format.ToNumericSng(tblRow("Rating"))
                txtDifficulty.Text = Converter.Format.ToNormalString(tblRow("Difficulty"))

                ' Without a map the small picture is collapsed, so the enlarge click can't happen
                ' and the cleared Tag is never read.
                If Converter.Format.IsNull(tblRow("Map")) Then
                    picPlace2.Tag = Nothing
                    picPlace.Source = Nothing
                    picPlace.Visibility = Visibility.Collapsed
                Else
                    picPlace.Source = Tools.Database.ImageFromBlob(tblRow("Map"))
                    picPlace.Visibility = Visibility.Visible
                    picPlace.Cursor = Tools.SystemTools.GetCursor("Tools/Resources/Magnifier.ico")

                    ' Only the file path is stored here; the enlarged image gets its Source later,
                    ' copied from picPlace on click.
                    picPlace2.Tag = Logbook.Photo.GetAbsolutePath(Converter.Format.ToNormalString(tblRow("MapPath")))
                    picPlace2.Cursor = Tools.SystemTools.GetCursor("Tools/Resources/Magnifier.ico")
                End If

                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns the SelectedID of the modal details window when the dialog ends True, otherwise
        ''' -1.
        ''' </summary>
        Public Shared Shadows Function OpenDetailsWindow(Owner As Window, Optional ID As Integer = -1) As Integer
            Dim frmDetails As New frmDetails With {
                .Owner = Owner,
                .DataType = frmDetails.eDataType.Place,
                .CloseOnly = False,
                .StartupID = ID
            }

            If frmDetails.ShowDialog() Then
                Return frmDetails.SelectedID
            Else
                Return -1
            End If
        End Function

        Private Sub picPlace_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles picPlace.MouseLeftButtonUp
            ' Marking the event handled keeps it from reaching the control's MouseUp handler, so
            ' Click isn't raised for map clicks.
            e.Handled = True

            picPlace.Visibility = Visibility.Collapsed
            picPlace2.Source = picPlace.Source
            brdPlace2.Visibility = Visibility.Visible
        End Sub

        Private Sub picPlace2_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles picPlace2.MouseLeftButtonUp
            e.Handled = True

            ' The control is expected to sit one element below a Popup, which is closed before the
            ' viewer opens.
            If TypeOf CType(Me.Parent, FrameworkElement).Parent Is Primitives.Popup Then
                CType(CType(Me.Parent, FrameworkElement).Parent, Primitives.Popup).IsOpen = False
            End If

            Dim frmPhoto As New frmImageViewer
            Dim imgPhoto As ImageSource

            ' The full image file is used when it exists at the stored path, otherwise the
            ' in-memory blob image is shown.
            If IO.File.Exists(picPlace2.Tag.ToString) Then
                imgPhoto = Tools.SystemTools.GetImageFromFile(picPlace2.Tag.ToString)
            Else
                imgPhoto = picPlace2.Source
            End If

            frmPhoto.SetCurrentImage(New Logbook.Photo(picPlace2.Tag.ToString, imgPhoto))

            frmPhoto.Show()
        End Sub

        ''' <summary>
        ''' Collapses the enlarged map and drops its image when it unloads.
        ''' </summary>
        Private Sub picPlace2_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles picPlace2.Unloaded
            brdPlace2.Visibility = Visibility.Collapsed
            picPlace2.Source = Nothing
        End Sub

        ''' <summary>
        ''' Turns any mouse-up that isn't handled further down into the control's own Click event.
        ''' </summary>
        Private Sub DetailsPlacePopup_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp
            RaiseEvent Click(Me, New RoutedEventArgs(e.RoutedEvent))
        End Sub
    End Class
End Namespace
