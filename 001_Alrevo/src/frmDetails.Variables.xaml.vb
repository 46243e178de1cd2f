' Declares the public change event and the private state fields of the details window, and because
' the class is partial these members are shared with every other part of the same class.
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.Editors
Imports GMap.NET.WindowsPresentation
Imports GMap.NET
Imports GMap.NET.MapProviders
Imports DevExpress.Xpf.Printing
Imports Alrevo.Controls
Imports DevExpress.DocumentView
Imports DevExpress.Data.Camera
Imports DevExpress.XtraPrinting.Native
Imports Alrevo.Export
Imports System.Management
Imports System.Windows.Markup
Imports System.Runtime.Serialization.Formatters.Binary
Imports ThoughtWorks.QRCode.Codec
Imports ThoughtWorks.QRCode.Codec.Data
Imports System.Windows.Threading
Imports Microsoft.Win32

Namespace Alrevo
Partial Public Class frmDetails
    Inherits System.Windows.Window

#Region "Private Variables"

    ''' <summary>
    ''' Listeners subscribe through the DataHasChangedEventHandler delegate, and only code inside
    ''' this class can raise the event.
    ''' </summary>
    Public Event DataHasChanged As DataHasChangedEventHandler

    Dim tpDives As Global.System.Windows.Controls.TabItem

    ''' <summary>
    ''' Fields declared with Dim at class level are private. Until they are assigned, the Booleans
    ''' are False, CurrentID is zero, and the strings and markers are Nothing.
    ''' </summary>
    Dim MeIsOpen As Boolean
    Dim TableName As String
    Dim CurrentID As Integer
    Dim DataChanged As Boolean
    Dim WhereString As String
    Dim CurPushPin As GMapMarker
    Dim NewPushPin As GMapMarker
    Dim CurMapPos As PointLatLng
    Dim AlphaFlag As Boolean
    Dim PosTracking As Boolean
    Dim IsRelativePath As Boolean

#Region "Startup parameters"


#End Region

#End Region


End Class
End Namespace
