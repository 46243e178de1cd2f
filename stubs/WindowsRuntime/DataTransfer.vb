' Stand-in for the Windows Runtime (the Windows host): the share contract, only the members the
' program calls. The system share panel that reads a package is the host's, so what is set on one goes nowhere.
Imports Windows.Foundation
Imports Windows.Storage
Imports Windows.Storage.Streams

Namespace Windows.ApplicationModel.DataTransfer
    Public Class DataTransferManager
        Public Event DataRequested As TypedEventHandler(Of DataTransferManager, DataRequestedEventArgs)
    End Class

    Public Class DataRequestedEventArgs
        Public ReadOnly Property Request As New DataRequest
    End Class

    Public Class DataRequest
        Public ReadOnly Property Data As New DataPackage

        Public Function GetDeferral() As DataRequestDeferral
            Return New DataRequestDeferral
        End Function

        Public Sub FailWithDisplayText(Value As String)
        End Sub
    End Class

    Public Class DataRequestDeferral
        Public Sub Complete()
        End Sub
    End Class

    Public Class DataPackagePropertySet
        Public Property ApplicationName As String
        Public Property Title As String
        Public Property Description As String
    End Class

    Public Class DataPackage
        Public ReadOnly Property Properties As New DataPackagePropertySet

        Public Sub SetText(Value As String)
        End Sub

        Public Sub SetRtf(Value As String)
        End Sub

        Public Sub SetWebLink(Value As Uri)
        End Sub

        Public Sub SetBitmap(Value As RandomAccessStreamReference)
        End Sub

        Public Sub SetStorageItems(Value As IEnumerable(Of IStorageItem))
        End Sub
    End Class
End Namespace
