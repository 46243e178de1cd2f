' Declares control fields of the frmDetails window, grouped by area of the form, with no logic of
' their own. Each field is Friend WithEvents, so methods of this partial class can bind to its
' events with Handles clauses, and assigning another control to a field moves those bindings to
' the new instance.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Namespace Alrevo
Partial Public Class frmDetails
    Inherits System.Windows.Window

#Region " General "

#Region "Buddy List"

    Friend WithEvents stkTripBuddies As StackPanel
    Friend WithEvents btnRemoveBuddy As Button
    Friend WithEvents btnAddBuddy As Button

#End Region

#End Region

#Region " QR_Code "

    ''' <summary>
    ''' While a WithEvents field is Nothing, the methods bound to it with Handles receive no events
    ''' from it.
    ''' </summary>
    Friend WithEvents popQR As Popup
    Friend WithEvents picQR As System.Windows.Controls.Image
    Friend WithEvents btnQRSkype As Controls.RoundButton
    Friend WithEvents btnQRWebsite As Controls.RoundButton
    Friend WithEvents btnQREmail As Controls.RoundButton
    Friend WithEvents btnQRMap As Controls.RoundButton
    Friend WithEvents btnQRCopy As Controls.RoundButton
    Friend WithEvents btnQRSave As Controls.RoundButton
    Friend WithEvents btnQRPrint As Controls.RoundButton

#End Region

#Region "Images"

    Friend WithEvents btnImageAdd As Controls.RoundButton
    Friend WithEvents btnImageAddURL As Controls.RoundButton
    Friend WithEvents btnImageRemove As Controls.RoundButton
    Friend WithEvents btnImageView As Controls.RoundButton

#End Region

#Region "Furtherdetails"

    ''' <summary>
    ''' Each Popup field is declared beside a field of a matching details control type, one pair for
    ''' country and one for shop.
    ''' </summary>
    Friend WithEvents popCountry As Popup
    Friend WithEvents popCountryDetails As Controls.DetailsCountryPopup
    Friend WithEvents popShop As Popup
    Friend WithEvents popShopDetails As Controls.DetailsShopPopup

#End Region

#Region "Information"

    Friend WithEvents lnkInfo As Controls.LinkLabel

#End Region

#Region " Buttons "

    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button

#End Region

End Class
End Namespace
