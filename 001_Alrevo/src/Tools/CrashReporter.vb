' Catches exceptions not handled elsewhere and reports them. HandleExceptions needs an existing
' WPF Application, because it attaches to Application.Current's dispatcher as well as to the
' AppDomain. Both handlers build one message from the whole inner-exception chain plus the program
' and Windows versions. Each can append that message to ErrorLogFile, then shows either the
' detailed frmError dialog or a yes/no box that may shut the application down.
Imports System.Windows

Namespace Alrevo.Tools
Public Class CrashReporter
    Public Shared ErrorLogFile As String
    ''' <summary>
    ''' These shared flags are read when each exception arrives, so changing them after
    ''' HandleExceptions still takes effect.
    ''' </summary>
    Public Shared ShowDetailedMessage As Boolean = True
    Public Shared LogErrors As Boolean = False

    Public Shared Sub HandleExceptions()
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledException2
        AddHandler System.Windows.Application.Current.DispatcherUnhandledException, AddressOf UnhandledException1
    End Sub

    Private Shared Sub UnhandledException1(sender As System.Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)
        Dim Ex As Exception = e.Exception
        ' With a debugger attached the handler returns without setting Handled, so the exception
        ' continues and the debugger can break on it.
        If Debugger.IsAttached Then Return

        Dim Message As String = Ex.GetType().FullName & ": " & Ex.Message & vbCrLf & vbCrLf & Ex.StackTrace
        ' Each inner exception adds its type, message and stack trace, outermost first.
        While Ex.InnerException IsNot Nothing
            Ex = Ex.InnerException
            Message &= vbCrLf & vbCrLf & Ex.GetType().FullName & ": " & Ex.Message & vbCrLf & vbCrLf & Ex.StackTrace
        End While
        Message &= vbCrLf & vbCrLf & "Diving Log Version: " & My.Application.Info.Version.ToString
        Message &= vbCrLf & "Windows Version: " & SystemTools.GetWindowsVersion()

        'Log message to file
        If LogErrors AndAlso ErrorLogFile IsNot Nothing Then
            IO.File.AppendAllText(ErrorLogFile, Date.Now.ToString() & ": " & Message & vbCrLf & vbCrLf)
        End If

        If ShowDetailedMessage Then
            Dim dlg As New frmError(Message)
            If dlg.ShowDialog() = True Then
                Windows.Application.Current.Shutdown()
            End If
        Else
            If MessageBox.Show(e.Exception.Message & vbCrLf & vbCrLf & "Do you want to close the application?", "Unhandled Exception", MessageBoxButton.YesNo, MessageBoxImage.Error) = MessageBoxResult.Yes Then
                Windows.Application.Current.Shutdown()
            End If
        End If
        ' Marking the exception handled keeps the dispatcher from ending the process, so the app
        ' keeps running when the user declines to close.
        e.Handled = True
    End Sub

    Private Shared Sub UnhandledException2(sender As System.Object, e As System.UnhandledExceptionEventArgs)
        Dim Ex As Exception = e.ExceptionObject
        ' AppDomain exceptions may arrive on any thread, and this event cannot stop the process
        ' from terminating; it can only report.
        If Debugger.IsAttached Then Return

        Dim Message As String = Ex.GetType().FullName & ": " & Ex.Message & vbCrLf & vbCrLf & Ex.StackTrace
        While Ex.InnerException IsNot Nothing
            Ex = Ex.InnerException
            Message &= vbCrLf & vbCrLf & Ex.GetType().FullName & ": " & Ex.Message & vbCrLf & vbCrLf & Ex.StackTrace
        End While
        Message &= vbCrLf & vbCrLf & "Diving Log Version: " & My.Application.Info.Version.ToString
        Message &= vbCrLf & "Windows Version: " & SystemTools.GetWindowsVersion()

        'Log message to file
        If LogErrors AndAlso ErrorLogFile IsNot Nothing Then
            IO.File.AppendAllText(ErrorLogFile, Date.Now.ToString() & ": " & Message & vbCrLf & vbCrLf)
        End If

        ' Invoke runs the dialog on the UI thread, where WPF windows must be created, and blocks
        ' the raising thread until the user answers.
        Windows.Application.Current.Dispatcher.Invoke(New Action(Sub()
        If ShowDetailedMessage Then
            Dim dlg As New frmError(Message)
            If dlg.ShowDialog() = True Then
                Windows.Application.Current.Shutdown()
            End If
        Else
            If MessageBox.Show(Ex.Message & vbCrLf & vbCrLf & "Do you want to close the application?", "Unhandled Exception", MessageBoxButton.YesNo, MessageBoxImage.Error) = MessageBoxResult.Yes Then
                Windows.Application.Current.Shutdown()
            End If
        End If
                                                                 End Sub))
    End Sub
End Class
End Namespace
