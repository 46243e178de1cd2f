' Shows one Country record chosen by ID: the name, the currency, the time zone and the flag
' picture. Any mouse-up on the control is raised as Click. OpenDetailsWindow opens the shared
' details dialog for countries and returns the chosen ID, or -1 when the dialog does not end True.
Option Explicit On
Imports DevExpress.Xpf.DXSplashScreen
Imports Alrevo.Converter, Alrevo.Tools

Namespace Alrevo.Controls
Public Class DetailsCountryPopup
    Public Event Click As ClickEventHandler

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Returns False without touching the controls when no row matches; otherwise it reads the
    ''' first row that the query loaded into LogDB.DBTable.
    ''' </summary>
    Public Function LoadData(ID As Integer) As Boolean
        LogDB.LoadData("SELECT * FROM Country WHERE ID=" & ID, "Country")
        If LogDB.DBTable.Rows.Count > 0 Then
            With LogDB.DBTable.Rows(0)
                lblCountry.Text = Format.ToNormalString(.Item("Country"))
                txtCurrency.Text = Format.ToNormalString(.Item("Currency"))
                ' Text 4502 is put in front only when a currency exists, so an empty currency
                ' stays blank.
                If txtCurrency.Text <> "" Then txtCurrency.Text = lngDLL.LoadText(4502) & " " & txtCurrency.Text
                txtGmt.Text = Format.ToTimeZoneString(.Item("Gmt"))
                ' Without a flag, the source is cleared and the image hidden so the previous
                ' country's flag does not remain.
                If Format.IsNull(.Item("FlagPic")) = True Then
                    'no picture
                    picCountry.Source = Nothing
                    picCountry.Visibility = Visibility.Hidden
                Else
                    'show flag
                    picCountry.Source = Database.ImageFromBlob(.Item("FlagPic"))
                    picCountry.Visibility = Visibility.Visible
                End If
                Return True
            End With
        Else
            Return False
        End If
    End Function

    Public Shared Function OpenDetailsWindow(Owner As Window, Optional ID As Integer = -1) As Integer
        Dim dlgDetails As New frmDetails

        dlgDetails.Owner = Owner
        dlgDetails.DataType = frmDetails.eDataType.Country
        dlgDetails.CloseOnly = False
        dlgDetails.StartupID = ID

        If dlgDetails.ShowDialog = True Then
            OpenDetailsWindow = dlgDetails.SelectedID
        Else
            OpenDetailsWindow = -1
        End If
    End Function

    ''' <summary>
    ''' Passes the mouse-up on as Click, keeping only the routed event and not the mouse data.
    ''' </summary>
    Private Sub DetailsCountryPopup_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseUp
        RaiseEvent Click(Me, New RoutedEventArgs(e.RoutedEvent))
    End Sub

    Public Delegate Sub ClickEventHandler(sender As Object, e As RoutedEventArgs)
End Class
End Namespace
