' Stand-in for the Windows Runtime (the Windows host, Windows.winmd and System.Runtime.WindowsRuntime):
' only the members the program calls. Asynchronous operations are plain tasks.
Imports System.Runtime.CompilerServices

Namespace Windows.Foundation
    Public Delegate Sub TypedEventHandler(Of TSender, TResult)(sender As TSender, args As TResult)

    Public Interface IAsyncOperation(Of TResult)
        Function AsTask() As Task(Of TResult)
    End Interface

    ''' <summary>An operation that has run; Await gets its result.</summary>
    Friend Class AsyncOperation(Of TResult)
        Implements IAsyncOperation(Of TResult)
        Private ReadOnly Operation As Task(Of TResult)

        Friend Sub New(Result As TResult)
            Operation = Task.FromResult(Result)
        End Sub

        Public Function AsTask() As Task(Of TResult) Implements IAsyncOperation(Of TResult).AsTask
            Return Operation
        End Function
    End Class
End Namespace

Namespace Global.System
    Public Module WindowsRuntimeSystemExtensions
        <Extension>
        Public Function GetAwaiter(Of TResult)(Operation As Global.Windows.Foundation.IAsyncOperation(Of TResult)) As TaskAwaiter(Of TResult)
            Return Operation.AsTask().GetAwaiter()
        End Function
    End Module
End Namespace
