' Wraps a native libdivecomputer context handle for use from .NET. The constructor creates the
' handle in m_Context, the LogLevel and LogFunc setters configure it through P/Invoke, and Dispose
' frees it and zeroes the field. The callback passed to LogFunc is also kept in a field so that
' native code can keep calling it. Transport support can be read from an instance or, through the
' shared function, without a context.
Imports System.Runtime.InteropServices
Namespace Alrevo.Download
    Public Class LibdivecomputerContext
        Implements IDisposable


        ''' <summary>
        ''' Native handle, which is IntPtr.Zero after Dispose; Friend makes it visible to other
        ''' types in this assembly.
        ''' </summary>
        Friend m_Context As IntPtr

        ''' <summary>
        ''' Keeps the callback referenced so the garbage collector cannot collect the delegate while
        ''' the native context still holds its function pointer.
        ''' </summary>
        Private m_LogFunc As LibdivecomputerContext.dc_logfunc_t

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_context_new(ByRef context As IntPtr) As Libdivecomputer.DeviceStatusEnum
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_context_free(context As IntPtr) As Libdivecomputer.DeviceStatusEnum
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_context_set_loglevel(context As IntPtr, loglevel As LibdivecomputerContext.eLogLevel) As Libdivecomputer.DeviceStatusEnum
        End Function


        ''' <summary>
        ''' Members take implicit values 0 through 5 in declared order, so DC_LOGLEVEL_DEBUG is 4
        ''' and DC_LOGLEVEL_ALL is 5; reordering them changes the value the native call receives.
        ''' </summary>
        Public Enum eLogLevel
            ''' <summary>
            ''' No logging.
            ''' </summary>
            DC_LOGLEVEL_NONE

            ''' <summary>
            ''' Error messages.
            ''' </summary>
            DC_LOGLEVEL_ERROR

            ''' <summary>
            ''' Warning messages.
            ''' </summary>
            DC_LOGLEVEL_WARNING
            ''' <summary>
            ''' Informational messages
            ''' </summary>
            DC_LOGLEVEL_INFO


            DC_LOGLEVEL_DEBUG
            DC_LOGLEVEL_ALL
        End Enum

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_context_set_logfunc(context As IntPtr, logfunc As dc_logfunc_t, userdata As IntPtr) As Libdivecomputer.DeviceStatusEnum
        End Function

        <DllImport("libdivecomputer-0.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function dc_context_get_transports(ByRef context As IntPtr) As UInteger
        End Function

        Public ReadOnly Property SupportedTransports As LibdivecomputerDescriptor.dc_transport_t
            Get
                ' The unsigned bitmask is narrowed to Integer and then reinterpreted as transport
                ' flags.
                Return CType(CInt(dc_context_get_transports(Me.m_Context)), LibdivecomputerDescriptor.dc_transport_t)
            End Get
        End Property

        Shared Function GetSupportedTransports() As LibdivecomputerDescriptor.dc_transport_t
            ' A zero handle is passed, so no context is created for this query.
            Dim context As IntPtr = IntPtr.Zero
            Return CType(CInt(dc_context_get_transports(context)), LibdivecomputerDescriptor.dc_transport_t)
        End Function

        <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
        Public Delegate Sub dc_logfunc_t(context As IntPtr, loglevel As LibdivecomputerContext.eLogLevel, <MarshalAs(UnmanagedType.LPStr)> [file] As String, line As UInteger, <MarshalAs(UnmanagedType.LPStr)> [function] As String, <MarshalAs(UnmanagedType.LPStr)> message As String, userdata As IntPtr)

        Public Sub New()
            ' dc_context_new writes the new handle straight into m_Context through its ByRef
            ' argument.
            Dim retval As Libdivecomputer.DeviceStatusEnum = dc_context_new(Me.m_Context)
            If retval <> Libdivecomputer.DeviceStatusEnum.DC_STATUS_SUCCESS Then
            End If
        End Sub

        Public WriteOnly Property LogLevel As LibdivecomputerContext.eLogLevel
            Set(value As LibdivecomputerContext.eLogLevel)
                dc_context_set_loglevel(Me.m_Context, value)
            End Set
        End Property

        Public WriteOnly Property LogFunc As LibdivecomputerContext.dc_logfunc_t
            Set(value As LibdivecomputerContext.dc_logfunc_t)
                Me.m_LogFunc = value
                ' userdata is always IntPtr.Zero, so the callback must rely on its context
                ' argument instead.
                dc_context_set_logfunc(Me.m_Context, value, IntPtr.Zero)
            End Set
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            If Me.m_Context <> IntPtr.Zero Then
                dc_context_free(Me.m_Context)
                ' Zeroing the handle makes a second Dispose call skip the native free.
                Me.m_Context = IntPtr.Zero
            End If
        End Sub

    End Class
End Namespace
