' Shows one shop from the log database in a popup: its name, rating, a multi-line contact block
' and an optional photo. LoadData fills these from the first matching row and returns False when
' none exists. Any mouse-up on the control that isn't handled elsewhere is raised again as Click.
' OpenDetailsWindow opens the modal details window in shop mode and returns the chosen ID.
Imports System.ComponentModel
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Alrevo.Controls
    Public Class DetailsShopPopup
        Public Event Click(sender As Object, e As RoutedEventArgs)

        Public Sub New()
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

        End Sub

        Public Function LoadData(ID As Integer) As Boolean
            Dim tblRow As DataRow
            Dim strContact As String = ""

            ' The row is read from the shared Common.LogDB.DBTable straight after this query.
            Common.LogDB.LoadData("SELECT * FROM Shop WHERE ID=" & CType(ID, String), "Shop")

            If Common.LogDB.DBTable.Rows.Count > 0 Then
                tblRow = Common.LogDB.DBTable.Rows(0)

                lblShop.Text = Converter.Format.ToNormalString(tblRow("ShopName"))
                ratRating.Value = Converter.Format.ToNumericSng(tblRow("Rating"))

                ' Each contact field is passed to CombineStrings with a line break as the
                ' separator. Zip and City are first joined with a space, and Url comes last with
                ' no separator after it.
                strContact = Converter.Format.CombineStrings(Converter.Format.ToNormalString(tblRow("Street")), "" & vbNewLine)
                strContact = strContact & Converter.Format.CombineStrings(Converter.Format.CombineStrings(Converter.Format.ToNormalString(tblRow("Zip")), " ", Converter.Format.ToNormalString(tblRow("City"))), vbNewLine)
                strContact = strContact & Converter.Format.CombineStrings(Converter.Format.ToNormalString(tblRow("Phone")), vbNewLine)
                strContact = strContact & Converter.Format.CombineStrings(Converter.Format.ToNormalString(tblRow("Email")), vbNewLine)
                strContact = strContact & Converter.Format.ToNormalString(tblRow("Url"))

                lblContact.Text = strContact
                ' A null photo collapses the image so it takes no space in the popup.
                If Converter.Format.IsNull(tblRow("Photo")) Then
                    picShop.Source = Nothing
                    picShop.Visibility = Visibility.Collapsed
                Else
                    picShop.Source = Tools.Database.ImageFromBlob(tblRow("Photo"))
                    picShop.Visibility = Visibility.Visible
                End If

                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Gives back the details window's SelectedID when the dialog ends True, otherwise -1.
        ''' </summary>
        Public Shared Shadows Function OpenDetailsWindow(Owner As Window, Optional ID As Integer = -1) As Integer
            Dim frmDetails As New frmDetails With {
                .Owner = Owner,
                .DataType = frmDetails.eDataType.Shop,
                .CloseOnly = False,
                .StartupID = ID
            }

            If frmDetails.ShowDialog() Then
                Return frmDetails.SelectedID
            Else
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Raises Click from any mouse button release on the control.
        ''' </summary>
        Private Sub DetailsShopPopup_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp
            RaiseEvent Click(Me, New RoutedEventArgs(e.RoutedEvent))
        End Sub
    End Class
End Namespace
