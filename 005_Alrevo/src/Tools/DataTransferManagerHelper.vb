Imports System.Runtime.InteropServices
Imports Windows.ApplicationModel.DataTransfer

Namespace Tools
    '////////////////////////////////////////////////////////////////////////////////////////////////////
    '// Class IDataTransferManagerInterOp
    '/// <summary>   Internal Datamanager interop for showing the sharing window </summary>
    <ComImport, Guid("3A3DCD6C-3EAB-43DC-BCDE-45671CE800C8"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IDataTransferManagerInterOp
        ''' <summary>
        ''' Each method below takes one slot in this COM interface, in the order it is declared.
        ''' </summary>
        Sub GetForWindow(AppWindow As IntPtr, ByRef riid As Guid, <Out> ByRef DataTransferManager As DataTransferManager)
        Sub ShowShareUIForWindow(AppWindow As IntPtr)
    End Interface

    '////////////////////////////////////////////////////////////////////////////////////////////////////
    '// Class DataTransferManagerHelper
    '/// <summary>   Datamanager helper for providing the sharing windows </summary>
    Friend Class DataTransferManagerHelper
        '''<summary>   Data-transfer manager identifier </summary>
        Const DataTransferManagerID As String = "a5caee9b-8708-49d1-8d36-67d25a8da00c"
        '''<summary>   The Transfer manager inter operator </summary>
        Private TransferManagerInterOp As IDataTransferManagerInterOp = Nothing
        '''<summary>   Handle of the window </summary>
        Private WindowHandle As IntPtr
        '''<summary>   Manager for data transfer </summary>
        Public Property DataTransferManager As DataTransferManager = Nothing

        ''' <summary>   Constructor </summary>
        ''' <param name="Handle">   Window handle </param>
        Public Sub New(ByVal Handle As IntPtr)
            ' Initialize needed components
            Dim ActivationFactory As System.Runtime.InteropServices.WindowsRuntime.IActivationFactory = System.Runtime.InteropServices.WindowsRuntime.WindowsRuntimeMarshal.GetActivationFactory(GetType(DataTransferManager))
            Dim RetVal As DataTransferManager = Nothing
            ' This riid names the interface that GetForWindow must return the manager object as.
            Dim Guid As New Guid(DataTransferManagerID)
            ' The handle is kept so that ShowShareUI opens the panel for the same window the
            ' manager was obtained for.
            WindowHandle = Handle
            ' The cast makes a COM QueryInterface call on the activation factory and throws
            ' InvalidCastException if the interface is not supported.
            TransferManagerInterOp = DirectCast(ActivationFactory, IDataTransferManagerInterOp)
            ' The manager returned here belongs to this window. Handlers that supply the shared
            ' data attach to DataTransferManager.
            TransferManagerInterOp.GetForWindow(WindowHandle, Guid, RetVal)
            DataTransferManager = RetVal
        End Sub

        '''<summary>   Shows the Sharing datamanager UI </summary>
        Public Sub ShowShareUI()
            ' The handle must still refer to an open window when this is called.
            TransferManagerInterOp.ShowShareUIForWindow(WindowHandle)
        End Sub
    End Class
End Namespace
