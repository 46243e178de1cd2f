' Watches Windows device-change messages sent to a WPF window and turns volume and serial-port
' arrivals and removals into DeviceArrived and DeviceRemoved events. The constructor hooks WndProc
' into the window's HwndSource and keeps that window's handle as the recipient for notifications.
' EnableQueryRemove opens either a file on a drive or the drive's root directory and registers
' that handle with RegisterDeviceNotification, so Windows asks before the drive is removed.
' WndProc then raises QueryRemove, and a handler can deny removal through Cancel. The notification
' handle, directory handle, open file stream and current drive are shared state, and
' RegisterForDeviceChange(False, Nothing) is the one place that releases all of them.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports Microsoft.Win32.SafeHandles

Namespace Alrevo.Tools.USB
    ''' <summary>
    ''' Carries the data for all three events: handlers read Drive and DeviceType, and for
    ''' QueryRemove they can set Cancel to refuse the removal.
    ''' </summary>
    Public Class DriveDetectorEventArgs
        Inherits EventArgs

        Public Cancel As Boolean = False
        ''' <summary>
        ''' Holds a root such as "E:\" for volume events and the hooked drive for QueryRemove, and
        ''' stays empty for serial devices.
        ''' </summary>
        Public Drive As String = ""
        Public HookQueryRemove As Boolean = False
        ''' <summary>
        ''' Defaults to Volume, so the volume removal event still reports Volume even though it
        ''' never sets this field.
        ''' </summary>
        Public DeviceType As eDeviceType = eDeviceType.Volume

        Public Enum eDeviceType
            Volume
            [Serial]
        End Enum
    End Class

    Public Delegate Sub DriveDetectorEventHandler(sender As Object, e As DriveDetectorEventArgs)

    Public Class DriveDetector
        Implements IDisposable

        Public Event DeviceArrived As DriveDetectorEventHandler
        Public Event DeviceRemoved As DriveDetectorEventHandler
        Public Event QueryRemove As DriveDetectorEventHandler

        ''' <summary>
        ''' Directory handle opened on the drive root when no file is hooked;
        ''' RegisterForDeviceChange(False, Nothing) closes it and sets it back to zero.
        ''' </summary>
        Private mDirHandle As IntPtr = IntPtr.Zero
        ''' <summary>
        ''' Open stream whose handle is registered instead of the directory when an existing file on
        ''' the drive was given; it is closed on release.
        ''' </summary>
        Private mFileOnFlash As FileStream = Nothing
        ''' <summary>
        ''' Path of the file to hold open; Nothing means the root directory is registered instead.
        ''' </summary>
        Private mFileToOpen As String
        ''' <summary>
        ''' Handle returned by RegisterDeviceNotification; IntPtr.Zero means no query-remove hook is
        ''' active, which is what IsQueryHooked and EnableQueryRemove report.
        ''' </summary>
        Private mDeviceNotifyHandle As IntPtr
        ''' <summary>
        ''' Window handle that receives WM_DEVICECHANGE for the handle-based registrations.
        ''' </summary>
        Private mRecipientHandle As IntPtr
        ''' <summary>
        ''' Root of the drive currently hooked; it is set after a successful open in RegisterQuery
        ''' and cleared on release.
        ''' </summary>
        Private mCurrentDrive As String

        Private Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5
        Private Const DBT_DEVTYP_HANDLE As Integer = 6
        ''' <summary>
        ''' WndProc returns this value to refuse a DBT_DEVICEQUERYREMOVE request.
        ''' </summary>
        Private Const BROADCAST_QUERY_DENY As Integer = &H424D5144

        Private Const WM_DEVICECHANGE As Integer = 537
        Private Const DBT_DEVICEARRIVAL As Integer = &H8000
        Private Const DBT_DEVICEQUERYREMOVE As Integer = &H8001
        Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
        Private Const DBT_DEVTYP_VOLUME As Integer = 2
        Private Const DBT_DEVTYP_SERIAL As Integer = 3

        Public Sub New(ByVal SourceWindow As System.Windows.Window)
            Init(SourceWindow, "")
        End Sub

        Public Sub New(ByVal SourceWindow As System.Windows.Window, ByVal OpenFile As String)
            Init(SourceWindow, OpenFile)
        End Sub

        ''' <summary>
        ''' The window must already have an HwndSource, meaning its native handle exists, because
        ''' AddHook and Handle are used directly on the cast result.
        ''' </summary>
        Private Sub Init(ByVal SourceWindow As System.Windows.Window, ByVal fileToOpen As String)
            Dim windowService As System.Windows.Interop.HwndSource = TryCast(PresentationSource.FromVisual(SourceWindow), System.Windows.Interop.HwndSource)

            ' Hook into Windows messages
            windowService.AddHook(AddressOf WndProc)
            mFileToOpen = fileToOpen
            mFileOnFlash = Nothing
            mDeviceNotifyHandle = IntPtr.Zero
            mRecipientHandle = windowService.Handle
            mDirHandle = IntPtr.Zero
            mCurrentDrive = ""
        End Sub

        Public ReadOnly Property IsQueryHooked() As Boolean
            Get
                Return (Not mDeviceNotifyHandle = IntPtr.Zero)
            End Get
        End Property

        Public ReadOnly Property HookedDrive() As String
            Get
                Return mCurrentDrive
            End Get
        End Property

        Public ReadOnly Property OpenedFile() As FileStream
            Get
                Return mFileOnFlash
            End Get
        End Property

        ''' <summary>
        ''' Releases any earlier hook, then hooks the drive that contains fileOnDrive, and returns
        ''' True only when a notification handle was obtained. If the path names an existing file,
        ''' that file is held open and its handle is registered; for a root or a missing file, the
        ''' root directory handle is registered instead. Nothing or an empty string throws
        ''' ArgumentException.
        ''' </summary>
        Public Function EnableQueryRemove(ByVal fileOnDrive As String) As Boolean
            If (fileOnDrive Is Nothing) OrElse (fileOnDrive.Length = 0) Then
                Throw New ArgumentException("Drive path must be supplied to register for Query remove.")
            End If

            ' A bare drive such as "E:" becomes "E:\" so that GetPathRoot and GetFileName treat it
            ' as a root.
            If (fileOnDrive.Length = 2) AndAlso (fileOnDrive(1) = ":"c) Then
                fileOnDrive &= "\"
            End If

            ' Releasing first means a repeated call closes the previous handles and stream before
            ' replacing them.
            RegisterForDeviceChange(False, Nothing)

            ' GetFileName is empty for a root such as "E:\" or for any path ending in a backslash,
            ' so those paths go to directory registration.
            If Path.GetFileName(fileOnDrive).Length = 0 OrElse Not IO.File.Exists(fileOnDrive) Then
                mFileToOpen = Nothing
            Else
                mFileToOpen = fileOnDrive
            End If

            RegisterQuery(Path.GetPathRoot(fileOnDrive))
            Return (Not mDeviceNotifyHandle = IntPtr.Zero)
        End Function

        ''' <summary>
        ''' Does nothing when no hook is active; otherwise it releases the handles, the stream and
        ''' the drive name together.
        ''' </summary>
        Public Sub DisableQueryRemove()
            If Not mDeviceNotifyHandle = IntPtr.Zero Then RegisterForDeviceChange(False, Nothing)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            RegisterForDeviceChange(False, Nothing) ' just in case form did not get closed, which we need to do to release resources
        End Sub

        ''' <summary>
        ''' Returns IntPtr.Zero and leaves handled unset, so other hooks and the default window
        ''' procedure see the message, except when a QueryRemove handler sets Cancel.
        ''' </summary>
        Private Function WndProc(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As System.IntPtr, ByVal lParam As IntPtr, ByRef handled As Boolean) As IntPtr
            If (msg = WM_DEVICECHANGE) Then
                Dim iEventType As Integer
                Dim iDirMask As Integer
                Dim iDeviceType As Integer
                Dim eventArgs As DriveDetectorEventArgs
                Dim dvi As DEV_BROADCAST_VOLUME
                Dim driveLetter As Char

                iEventType = wParam.ToInt32
                Select Case iEventType
                    Case DBT_DEVICEARRIVAL
                        ' lParam points to a broadcast header whose second 32-bit field, at byte
                        ' offset 4, is the device type; it is read before choosing a structure to
                        ' marshal.
                        iDeviceType = Marshal.ReadInt32(lParam, 4)
                        If (iDeviceType = DBT_DEVTYP_VOLUME) Then
                            dvi = Marshal.PtrToStructure(lParam, GetType(DEV_BROADCAST_VOLUME))
                            ' dbcv_unitmask has one bit per drive letter; DriveMaskToLetter maps
                            ' it to a letter, and the event reports that drive's root, for example
                            ' "E:\".
                            driveLetter = DriveMaskToLetter(dvi.dbcv_unitmask)
                            eventArgs = New DriveDetectorEventArgs
                            eventArgs.Drive = driveLetter & ":\"
                            eventArgs.DeviceType = DriveDetectorEventArgs.eDeviceType.Volume
                            RaiseEvent DeviceArrived(Me, eventArgs)
                        ElseIf (iDeviceType = DBT_DEVTYP_SERIAL) Then
                            ' Serial arrivals carry no drive, so Drive stays empty.
                            eventArgs = New DriveDetectorEventArgs
                            eventArgs.DeviceType = DriveDetectorEventArgs.eDeviceType.Serial
                            RaiseEvent DeviceArrived(Me, eventArgs)
                        End If

                    Case DBT_DEVICEQUERYREMOVE
                        iDeviceType = Marshal.ReadInt32(lParam, 4)
                        ' Handle-type queries are the ones produced by the handle registration in
                        ' RegisterQuery; other device types pass through untouched.
                        If iDeviceType = DBT_DEVTYP_HANDLE Then
                            eventArgs = New DriveDetectorEventArgs
                            eventArgs.Drive = mCurrentDrive
                            RaiseEvent QueryRemove(Me, eventArgs)
                            ' When a handler sets Cancel, the message is marked handled and
                            ' BROADCAST_QUERY_DENY is returned, which tells Windows to refuse the
                            ' removal, and the hook stays in place.
                            If eventArgs.Cancel Then
                                handled = True
                                Return New IntPtr(BROADCAST_QUERY_DENY)
                            End If
                            ' Removal is allowed, so the stream and directory handle are released
                            ' here, since Windows cannot finish removing a volume while handles on
                            ' it stay open.
                            RegisterForDeviceChange(False, Nothing)
                        End If

                    Case DBT_DEVICEREMOVECOMPLETE
                        iDeviceType = Marshal.ReadInt32(lParam, 4)
                        If (iDeviceType = DBT_DEVTYP_VOLUME) Then
                            iDeviceType = Marshal.ReadInt32(lParam, 4)
                            If (iDeviceType = DBT_DEVTYP_VOLUME) Then
                                dvi = Marshal.PtrToStructure(lParam, GetType(DEV_BROADCAST_VOLUME))
                                driveLetter = DriveMaskToLetter(dvi.dbcv_unitmask)
                                eventArgs = New DriveDetectorEventArgs
                                eventArgs.Drive = driveLetter & ":\"
                                RaiseEvent DeviceRemoved(Me, eventArgs)
                            End If
                        ElseIf (iDeviceType = DBT_DEVTYP_SERIAL) Then
                            ' As on arrival, serial devices report only their type and no drive.
                            eventArgs = New DriveDetectorEventArgs
                            eventArgs.DeviceType = DriveDetectorEventArgs.eDeviceType.Serial
                            RaiseEvent DeviceRemoved(Me, eventArgs)
                        End If

                End Select

            End If
            Return IntPtr.Zero
        End Function

        ''' <summary>
        ''' Rebuilds mFileToOpen as a path on drive and opens it, then registers either the stream's
        ''' handle or, when no file is set, the root directory handle. A path containing ":" has its
        ''' first three characters, such as "E:\", replaced by drive's root, so "E:\data\x.txt" with
        ''' drive "E:\" stays "E:\data\x.txt". A path without ":" is combined under drive. If
        ''' opening the file throws, nothing is registered and mCurrentDrive is left as it was.
        ''' </summary>
        Private Sub RegisterQuery(ByVal drive As String)
            Dim driveOK As Boolean = True

            If mFileToOpen IsNot Nothing Then

                If mFileToOpen.Contains(":") Then
                    Dim fileName As String = mFileToOpen.Substring(3)
                    Dim driveFixed As String = Path.GetPathRoot(drive)
                    mFileToOpen = Path.Combine(driveFixed, fileName)
                Else
                    mFileToOpen = Path.Combine(drive, mFileToOpen)
                End If
            End If

            Try
                If mFileToOpen Is Nothing Then
                    mFileOnFlash = Nothing
                Else
                    mFileOnFlash = New FileStream(mFileToOpen, FileMode.Open)
                End If
            Catch ex As Exception
                ' something wrong with this, ignore it.
                driveOK = False
            End Try

            If driveOK Then
                If mFileOnFlash Is Nothing Then
                    RegisterForDeviceChange(drive)
                Else
                    RegisterForDeviceChange(True, mFileOnFlash.SafeFileHandle)
                End If
                ' This is set whether or not the registration call obtained a handle;
                ' IsQueryHooked, not HookedDrive, tells whether the hook is live.
                mCurrentDrive = drive
            End If
        End Sub

        ''' <summary>
        ''' Opens the directory itself, not a file inside it, and registers that handle for
        ''' handle-type notifications. If the open fails, the notification handle is reset to zero
        ''' so callers see no hook. The directory handle is kept in mDirHandle so that the release
        ''' path can close it.
        ''' </summary>
        Private Sub RegisterForDeviceChange(ByVal dirPath As String)
            Dim DirHandle As IntPtr = Native.OpenDirectory(dirPath)
            If DirHandle = IntPtr.Zero Then
                mDeviceNotifyHandle = IntPtr.Zero
                Return
            End If

            mDirHandle = DirHandle

            Dim devBH As New DEV_BROADCAST_HANDLE
            With devBH
                .dbch_devicetype = DBT_DEVTYP_HANDLE
                .dbch_reserved = 0
                .dbch_nameoffset = 0
                .dbch_handle = DirHandle
                .dbch_hdevnotify = 0
            End With

            ' dbch_size must hold the marshalled size of the structure, so it is measured from the
            ' filled structure and set before the copy to unmanaged memory.
            Dim Size As Integer = Marshal.SizeOf(devBH)
            devBH.dbch_size = Size
            Dim devBHp As IntPtr = Marshal.AllocHGlobal(Size)
            Marshal.StructureToPtr(devBH, devBHp, True)
            ' Flags 0 names a window handle as the recipient, so notifications arrive as
            ' WM_DEVICECHANGE in WndProc; the unmanaged buffer is freed once the call returns.
            mDeviceNotifyHandle = Native.RegisterDeviceNotification(mRecipientHandle, devBHp, 0)
            Marshal.FreeHGlobal(devBHp)
        End Sub
        ''' <summary>
        ''' With register True, registers the open file's handle in the same way as the directory
        ''' overload, while the stream keeps ownership of that handle. With register False, closes
        ''' the directory handle, unregisters, closes the stream and clears the drive name. Each of
        ''' those steps checks for zero or Nothing first, so the method can run when nothing is
        ''' hooked.
        ''' </summary>
        Private Sub RegisterForDeviceChange(ByVal register As Boolean, ByVal fileHandle As SafeFileHandle)
            If register Then
                Dim Con As DEV_BROADCAST_HANDLE
                Con = New DEV_BROADCAST_HANDLE
                Con.dbch_devicetype = DBT_DEVTYP_HANDLE
                Con.dbch_reserved = 0
                Con.dbch_nameoffset = 0
                ' DangerousGetHandle takes the raw value without adding a reference, so
                ' mFileOnFlash must stay open for as long as the registration is in use.
                Con.dbch_handle = fileHandle.DangerousGetHandle
                Con.dbch_hdevnotify = 0
                Dim size As Integer = Marshal.SizeOf(Con)
                Con.dbch_size = size
                Dim pCon As IntPtr = Marshal.AllocHGlobal(size)
                Marshal.StructureToPtr(Con, pCon, True)
                mDeviceNotifyHandle = Native.RegisterDeviceNotification(mRecipientHandle, pCon, 0)
                Marshal.FreeHGlobal(pCon)
            Else
                If Not mDirHandle = IntPtr.Zero Then
                    Native.CloseDirectoryHandle(mDirHandle)
                End If

                If Not mDeviceNotifyHandle = IntPtr.Zero Then
                    Native.UnregisterDeviceNotification(mDeviceNotifyHandle)
                End If
                ' Zeroing both fields keeps a later call from closing or unregistering the same
                ' handle a second time.
                mDeviceNotifyHandle = IntPtr.Zero
                mDirHandle = IntPtr.Zero
                mCurrentDrive = ""
                If Not mFileOnFlash Is Nothing Then
                    mFileOnFlash.Close()
                    mFileOnFlash = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Finds the letter for a single-bit unit mask by counting how many times the mask can be
        ''' halved before it reaches zero. For mask 8, pom goes 4, 2, 1, 0, so cnt is 3 and the
        ''' result is "D"; mask 1 gives "A". An index past "Z" returns "?".
        ''' </summary>
        Private Shared Function DriveMaskToLetter(ByVal mask As Integer) As Char
            Dim letter As Char
            Dim drives As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            ' 1 = A
            ' 2 = B
            ' 4 = C...

            Dim cnt As Integer = 0
            Dim pom As Integer = CInt(mask / 2)
            While pom <> 0
                pom = CInt(pom / 2)
                cnt = cnt + 1
            End While

            If cnt < drives.Length Then
                letter = drives.Chars(cnt)
            Else
                letter = "?"c
            End If
            Return letter
        End Function

        ''' <summary>
        ''' Sequential layout lets PtrToStructure read this volume broadcast straight from lParam:
        ''' the header size and type, then dbcv_unitmask.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Public Structure DEV_BROADCAST_VOLUME
            Public dbcv_size As Integer
            Public dbcv_devicetype As Integer
            Public dbcv_reserved As Integer
            Public dbcv_unitmask As Integer
        End Structure

        ''' <summary>
        ''' Filter handed to RegisterDeviceNotification for handle-based notifications; sequential
        ''' layout lets StructureToPtr copy it into the buffer passed to Windows.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> _
        Public Structure DEV_BROADCAST_HANDLE
            Public dbch_size As Integer
            Public dbch_devicetype As Integer
            Public dbch_reserved As Integer
            Public dbch_handle As IntPtr
            Public dbch_hdevnotify As IntPtr
            Public dbch_eventguid As Guid
            Public dbch_nameoffset As Long
            Public dbch_data As Byte
            Public dbch_data1 As Byte
        End Structure

        Private Class Native

            Private Const GENERIC_READ As UInteger = &H80000000UI
            Private Const OPEN_EXISTING As UInteger = 3UI
            Private Const FILE_SHARE_READ As UInteger = 1UI
            Private Const FILE_SHARE_WRITE As UInteger = 2UI
            Private Const FILE_ATTRIBUTE_NORMAL As UInteger = &H80UI
            Private Const FILE_FLAG_BACKUP_SEMANTICS As UInteger = &H2000000UI

            <DllImportAttribute("user32.dll", CharSet:=CharSet.Auto)> _
            Public Shared Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As UInt32) As IntPtr
            End Function

            <DllImportAttribute("user32.dll", CharSet:=CharSet.Auto)> _
            Public Shared Function UnregisterDeviceNotification(ByVal hHandle As IntPtr) As UInt32
            End Function

            <DllImport("kernel32", SetLastError:=True)> _
            Public Shared Function CreateFile( _
             ByVal FileName As String, _
             ByVal DesiredAccess As UInteger, _
             ByVal ShareMode As UInteger, _
             ByVal SecurityAttributes As UInteger, _
             ByVal CreationDisposition As UInteger, _
             ByVal FlagsAndAttributes As UInteger, _
             ByVal hTemplateFile As Integer _
           ) As IntPtr

            End Function

            <DllImport("kernel32", SetLastError:=True)> _
            Public Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
            End Function

            Private Shared ReadOnly INVALID_HANDLE_VALUE As IntPtr = New IntPtr(-1)

            ''' <summary>
            ''' CreateFile needs FILE_FLAG_BACKUP_SEMANTICS to open a directory rather than a file,
            ''' and sharing read and write leaves the drive usable by others. INVALID_HANDLE_VALUE
            ''' is mapped to IntPtr.Zero, so callers test one sentinel.
            ''' </summary>
            Public Shared Function OpenDirectory(ByVal dirPath As String) As IntPtr
                Dim handle As IntPtr = CreateFile(dirPath, _
                           GENERIC_READ, _
                           FILE_SHARE_READ Or FILE_SHARE_WRITE, _
                           Nothing, _
                           OPEN_EXISTING, _
                           FILE_ATTRIBUTE_NORMAL Or FILE_FLAG_BACKUP_SEMANTICS, _
                           0)
                If handle = INVALID_HANDLE_VALUE Then Return IntPtr.Zero
                Return handle
            End Function

            Public Shared Function CloseDirectoryHandle(ByVal handle As IntPtr) As Boolean
                Return CloseHandle(handle)
            End Function
        End Class
    End Class
End Namespace
