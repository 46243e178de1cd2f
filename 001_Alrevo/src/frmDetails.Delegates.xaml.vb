Imports Xceed.Wpf.Toolkit
Imports System.Windows.Threading
Imports Alrevo.Globals
Imports Alrevo.Controls
Imports Alrevo.Data
Imports DevExpress.Utils
Imports Alrevo.Drivers

Namespace Alrevo
    Partial Public Class frmDetails
        Inherits System.Windows.Window

        ''' <summary>
        ''' SourceForm passes the window that raised the change.
        ''' </summary>
        Public Delegate Sub DataHasChangedEventHandler(SourceForm As System.Windows.Window)
        ''' <summary>
        ''' Signature for handlers that receive one Tools.Location.Position value, the type that
        ''' clsGPS in this class's location tracking part works with.
        ''' </summary>
        Public Delegate Sub DelgPositionReceived(Pos As Tools.Location.Position)
        ''' <summary>
        ''' Signature for handlers that receive a status message string together with a Boolean
        ''' passed as Canceled.
        ''' </summary>
        Public Delegate Sub DelgStatusChanged(ByVal Message As String, ByVal Canceled As Boolean)
    End Class
End Namespace
