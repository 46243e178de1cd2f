Imports System.Windows.Media.Imaging
Imports Microsoft.Win32

Namespace Tools
    ''' <summary>
    ''' Static helpers for the Windows version, icons and packaged images.
    ''' </summary>
    Public Class SystemTools
        '////////////////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Gets the actual Windows version. </summary>
        ''' <remarks> The value of OSVersion will be changed in the application manifest, therefore querying
        '''           the correct version from environment may return the OS' compatibility version </remarks>
        ''' <returns>   The real version. </returns>
        Public Shared Function GetRealVersion() As Version
            ' Only when 6.2 or higher is reported is the value checked against the registry. The
            ' version is built as "CurrentVersion.CurrentBuild", or as "Major.Minor.CurrentBuild"
            ' where CurrentMajorVersionNumber exists. For example, "6.3" and "9600" give 6.3.9600.
            If Environment.OSVersion.Version >= New Version(6, 2) Then
                ' The "6.2" and "0" defaults apply when a value is absent, which gives 6.2.0.
                Dim ReleaseId As String = CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion", "CurrentVersion", "6.2"))
                Dim Major As Object = Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion", "CurrentMajorVersionNumber", Nothing)
                If Major IsNot Nothing Then ReleaseId = CStr(Major) & "." & CStr(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion", "CurrentMinorVersionNumber", 0))
                ReleaseId = ReleaseId & "." & Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion", "CurrentBuild", "0")
                Return New Version(ReleaseId)
            End If
            ' Below 6.2 the reported version is returned unchanged.
            Return Environment.OSVersion.Version
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Determines whether running on Windows Vista. </summary>
        ''' <returns>   true if runs on Windows Vista, false if not. </returns>
        Public Shared Function RunsOnVista() As Boolean
            ' This is an "at least" test, so it is also true on every later version.
            Return (Environment.OSVersion.Version >= New Version(6, 0))
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Determines whether running on Windows 7. </summary>
        ''' <returns>   true if runs on Windows 7, false if not. </returns>
        Public Shared Function RunsOnWin7() As Boolean
            ' This is an "at least" test, so it is also true on every later version.
            Return (Environment.OSVersion.Version >= New Version(6, 1))
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Determines whether running on Windows 8. </summary>
        ''' <returns>   true if runs on Windows 8, false if not. </returns>
        Public Shared Function RunsOnWin8() As Boolean
            ' This is an "at least" test, so it is also true on every later version.
            Return (Environment.OSVersion.Version >= New Version(6, 2))
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Determines whether running on Windows 81. </summary>
        ''' <returns>   true if runs on Windows 81, false if not. </returns>
        Public Shared Function RunsOnWin81() As Boolean
            ' A reported 6.2 can hide a newer system, so in that case the registry decides.
            If Environment.OSVersion.Version >= New Version(6, 3) Then
                Return True
            ElseIf Environment.OSVersion.Version >= New Version(6, 2) Then
                Return (GetRealVersion() >= New Version(6, 3))
            Else
                Return False
            End If
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Determines whether running on Windows 10. </summary>
        ''' <returns>   true if runs on Windows 10, false if not. </returns>
        Public Shared Function RunsOnWin10() As Boolean
            ' This is true whenever 10.0 or higher is reported.
            If Environment.OSVersion.Version >= New Version(10, 0) Then
                Return True
            ElseIf Environment.OSVersion.Version >= New Version(6, 2) Then
                Return (GetRealVersion() >= New Version(10, 0))
            Else
                Return False
            End If
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Determines whether running on Windows 10. </summary>
        ''' <returns>   true if runs on Windows 10, false if not. </returns>
        Public Shared Function RunsOnWin10(ByVal MinBuild As Integer) As Boolean
            ' Only the build is checked against MinBuild. An equal build counts, because the
            ' reported revision of 0 is greater than the undefined revision here. For example,
            ' MinBuild 17763 gives True on 10.0.19045. A negative MinBuild throws
            ' ArgumentOutOfRangeException.
            If Environment.OSVersion.Version >= New Version(10, 0, MinBuild) Then
                Return True
            Else
                Return False
            End If
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Determines whether running on Windows 11. </summary>
        ''' <returns>   true if runs on Windows 11, false if not. </returns>
        Public Shared Function RunsOnWin11() As Boolean
            ' These builds still report major version 10, so only the build number marks the
            ' threshold.
            If Environment.OSVersion.Version >= New Version(10, 0, 22000) Then
                Return True
            Else
                Return False
            End If
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Gets version of the current Windows. </summary>
        ''' <returns>   The windows version. </returns>
        Public Shared Function GetWindowsVersion() As String
            ' Only the 6.2 case consults the registry. Every other branch uses the reported
            ' version as it is.
            Dim y As OperatingSystem = Environment.OSVersion
            Select Case y.Platform
                Case PlatformID.Win32Windows
                    Select Case y.Version.Minor
                        Case 0
                            Return "Windows 95"
                        Case 10
                            Select Case y.Version.Revision.ToString
                                Case "2222A"
                                    Return "Windows 98 Second Edition"
                                Case Else
                                    Return "Windows 98"
                            End Select
                        Case 90
                            Return "Windows Me"
                        Case Else
                            Return "Unknown"
                    End Select
                Case PlatformID.Win32NT
                    Select Case y.Version.Major
                        Case 3
                            Return "Windows NT 3.51"
                        Case 4
                            Return "Windows NT 4.0"
                        Case 5
                            Select Case y.Version.Minor
                                Case 0
                                    Return "Windows 2000"
                                Case 1
                                    Return "Windows XP"
                                Case 2
                                    Return "Windows Server 2003"
                                Case Else
                                    Return "Unknown"
                            End Select
                        Case 6
                            Select Case y.Version.Minor
                                Case 0
                                    Return "Windows Vista"
                                Case 1
                                    Return "Windows 7"
                                Case 2
                                    ' A reported 6.2 may be the compatibility value, so the
                                    ' registry chooses between 8, 8.1 and later versions.
                                    Dim Real As Version = GetRealVersion()
                                    If Real.Major = 10 Then
                                        Return If(Real.Build >= 22000, $"Windows 11 ({GetWindows11Build(Real.Build)} | Build {Real.Build})", $"Windows 10 ({GetWindows10Build(Real.Build)} | Build {Real.Build})")
                                    ElseIf Real >= New Version(6, 3) Then
                                        Return "Windows 8.1"
                                    Else
                                        Return "Windows 8"
                                    End If
                                Case 3
                                    Return "Windows 8.1"
                                Case Else
                                    Return "Unknown"
                            End Select
                        Case 10
                            Select Case y.Version.Minor
                                Case 0
                                    ' For example, build 17763 gives "Windows 10 (1809 | Build
                                    ' 17763)". Builds missing from the table leave the parentheses
                                    ' with no name.
                                    If y.Version.Build >= 22000 Then Return $"Windows 11 ({GetWindows11Build(y.Version.Build)} | Build {y.Version.Build})"
                                    Return $"Windows 10 ({GetWindows10Build(y.Version.Build)} | Build {y.Version.Build})"
                                Case Else
                                    Return "Unknown"
                            End Select
                        Case Else
                            Return "Unknown"
                    End Select
                Case Else
                    Return "Unknown"
            End Select
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Gets the corresponding Win10 version</summary>
        ''' <returns>   The Windows 10 code. </returns>
        Public Shared Function GetWindows10Build(ByVal Build As Integer) As String
            ' Only the exact builds listed here match. Any other build, including later ones,
            ' returns an empty string rather than Nothing.
            Select Case Build

                Case 10240
                    Return "1507"       'released July 29, 2015
                Case 10586
                    Return "1511"       'released Nov 12, 2015
                Case 14393
                    Return "1607"       'released August 2, 2016
                Case 15063
                    Return "1703"
                Case 16299
                    Return "1709"
                Case 17134
                    Return "1803"       'released April 30, 2018
                Case 17763
                    Return "1809"       'released November 13, 2018
                Case Else
                    Return ""
            End Select
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Gets the corresponding Win11 version</summary>
        ''' <returns>   The Windows 11 code. </returns>
        Public Shared Function GetWindows11Build(ByVal Build As Integer) As String
            ' Only the exact builds listed here match. Any other build returns an empty string
            ' rather than Nothing.
            Select Case Build

                Case 22000
                    Return "21H2"       'released Oct 4, 2021
                Case 22621
                    Return "22H2"       'released Sept, 2022
                Case Else
                    Return ""
            End Select
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Gets current system icon as Bitmap source for usage in WPF </summary>
        ''' <param name="Icon">     The icon. </param>
        ''' <returns>   The system icon. </returns>
        Public Shared Function GetSystemIcon(ByVal Icon As Drawing.Icon) As BitmapSource
            ' Int32Rect.Empty takes the whole icon, and the empty size options keep its native
            ' size. The icon must not be disposed before this call.
            Return System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(
                Icon.Handle,
                System.Windows.Int32Rect.Empty,
                System.Windows.Media.Imaging.BitmapSizeOptions.FromEmptyOptions())
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Gets an image from resource. </summary>
        ''' <param name="Path">     Full pathname of the file. </param>
        ''' <returns>   The image from resource. </returns>
        Public Shared Function GetImageFromResource(ByVal Path As String) As BitmapImage
            Try
                Dim Bitmap As New BitmapImage(New Uri("pack://application:,,,/Obtavan;component/" & Path))
                Return Bitmap
            Catch ex As Exception
                ' Any failure while building the URI or loading the image gives Nothing, so
                ' callers must check the result.
                Return Nothing
            End Try
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Gets the names of the serial (COM) ports of this system. </summary>
        Public Shared Function GetPortNames() As String()
            Return IO.Ports.SerialPort.GetPortNames()
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Gets the COM ports of Bluetooth serial links (devices enumerated by BTHENUM). </summary>
        Public Shared Function GetBluetoothPortNames() As String()
            Dim Ports As New List(Of String)
            For Each Device In GetSerialDevices()
                If CStr(Device("PNPDeviceID")).StartsWith("BTHENUM", StringComparison.OrdinalIgnoreCase) Then
                    Dim Name As String = CStr(Device("Name"))
                    Ports.Add(Name.Substring(Name.LastIndexOf("(COM") + 1).TrimEnd(")"c))
                End If
            Next
            Return Ports.ToArray
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Gets the device name of a serial port, e.g. "USB Serial Port (COM3)"; "" if none is found. </summary>
        Public Shared Function GetSerialDeviceName(ByVal PortName As String) As String
            For Each Device In GetSerialDevices()
                If CStr(Device("Name")).EndsWith("(" & PortName & ")", StringComparison.OrdinalIgnoreCase) Then Return CStr(Device("Name"))
            Next
            Return ""
        End Function

        ''' <summary>   The devices whose name ends with a COM port; none where WMI cannot be asked. </summary>
        Private Shared Function GetSerialDevices() As List(Of Management.ManagementBaseObject)
            Dim Devices As New List(Of Management.ManagementBaseObject)
            Try
                Using Searcher As New Management.ManagementObjectSearcher("SELECT Name, PNPDeviceID FROM Win32_PnPEntity WHERE Name LIKE '%(COM%)'")
                    For Each Device As Management.ManagementBaseObject In Searcher.Get()
                        Devices.Add(Device)
                    Next
                End Using
            Catch ex As Exception
            End Try
            Return Devices
        End Function

        '//////////////////////////////////////////////////////////////////////////////////////////
        '/// <summary>   Shows a progress in percent (0-100) on the main window's taskbar button. </summary>
        Public Shared Sub TaskbarSetProgress(ByVal Progress As Integer, Optional ByVal IsIndeterminate As Boolean = False)
            SetTaskbar(If(IsIndeterminate, Shell.TaskbarItemProgressState.Indeterminate, Shell.TaskbarItemProgressState.Normal), Progress / 100)
        End Sub

        '/// <summary>   Shows Value of Maximum on the main window's taskbar button. </summary>
        Public Shared Sub TaskbarSetProgress(ByVal Value As Integer, ByVal Maximum As Integer)
            SetTaskbar(Shell.TaskbarItemProgressState.Normal, If(Maximum > 0, Value / Maximum, 0))
        End Sub

        Public Shared Sub TaskbarIndeterminate()
            SetTaskbar(Shell.TaskbarItemProgressState.Indeterminate, 0)
        End Sub

        Public Shared Sub TaskbarHideProgress()
            SetTaskbar(Shell.TaskbarItemProgressState.None, 0)
        End Sub

        ''' <summary>   Callers may run on a worker thread, so the change goes through the dispatcher. </summary>
        Private Shared Sub SetTaskbar(ByVal State As Shell.TaskbarItemProgressState, ByVal Value As Double)
            Dim App As Application = Application.Current
            If App Is Nothing Then Return
            App.Dispatcher.BeginInvoke(
                Sub()
                    If App.MainWindow Is Nothing Then Return
                    If App.MainWindow.TaskbarItemInfo Is Nothing Then App.MainWindow.TaskbarItemInfo = New Shell.TaskbarItemInfo
                    App.MainWindow.TaskbarItemInfo.ProgressState = State
                    App.MainWindow.TaskbarItemInfo.ProgressValue = Value
                End Sub)
        End Sub

        Private Const WindowSizesKey As String = "Software\Alrevo\Alrevo60\WindowSizes"

        ''' <summary>
        ''' Gives the open (loaded) window of the given type, or Nothing. A window that is only
        ''' constructed is not open.
        ''' </summary>
        Public Shared Function FormIsOpen(ByVal FormType As Type) As Window
            For Each Win As Window In Application.Current.Windows
                If Win.IsLoaded AndAlso Win.GetType Is FormType Then Return Win
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' True if a window of the same type as Form, Form itself included, is open (loaded); that
        ''' window is brought to the front. Nothing is not open.
        ''' </summary>
        Public Shared Function FormIsOpen(ByVal Form As Window) As Boolean
            Return FormIsOpen(Form, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' As FormIsOpen(Form), counting only windows whose property PropertyName equals Value.
        ''' </summary>
        Public Shared Function FormIsOpen(ByVal Form As Window, ByVal PropertyName As String, ByVal Value As Object) As Boolean
            If Form Is Nothing Then Return False
            For Each Win As Window In Application.Current.Windows
                If Win.IsLoaded AndAlso Win.GetType Is Form.GetType AndAlso
                    (PropertyName Is Nothing OrElse Equals(CallByName(Win, PropertyName, CallType.Get), Value)) Then
                    If Win.WindowState = WindowState.Minimized Then Win.WindowState = WindowState.Normal
                    Win.Activate()
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' True if visual styles are switched on.
        ''' </summary>
        Public Shared Function AppIsThemed() As Boolean
            Return System.Windows.Forms.VisualStyles.VisualStyleInformation.IsEnabledByUser
        End Function

        ''' <summary>
        ''' Gives the top left corner that centres Child over Parent.
        ''' </summary>
        Public Shared Function GetCenterParent(ByVal Parent As Window, ByVal Child As Window) As Point
            If Parent Is Nothing Then Return New Point(Double.NaN, Double.NaN)
            Dim Bounds As Rect = If(Parent.WindowState = WindowState.Normal, New Rect(Parent.Left, Parent.Top, Parent.ActualWidth, Parent.ActualHeight), Parent.RestoreBounds)
            If Parent.WindowState = WindowState.Maximized Then Bounds = SystemParameters.WorkArea
            Return New Point(Bounds.Left + (Bounds.Width - Child.Width) / 2, Bounds.Top + (Bounds.Height - Child.Height) / 2)
        End Function

        ''' <summary>
        ''' Restores the size, place and state saved by SetWindowSize under the window's name. A
        ''' window saved nowhere gets the default state, size and place.
        ''' </summary>
        Public Shared Sub GetWindowSize(ByVal Win As Window, ByVal DefaultState As WindowState, Optional ByVal DefaultSize As Size = Nothing, Optional ByVal DefaultLocation As Point = Nothing)
            Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey(WindowSizesKey & "\" & Win.Name)
                If Key Is Nothing Then
                    If DefaultSize.Width > 0 Then
                        Win.Width = DefaultSize.Width
                        Win.Height = DefaultSize.Height
                    End If
                    If Not Double.IsNaN(DefaultLocation.X) AndAlso (DefaultLocation.X <> 0 OrElse DefaultLocation.Y <> 0) Then
                        Win.WindowStartupLocation = WindowStartupLocation.Manual
                        Win.Left = DefaultLocation.X
                        Win.Top = DefaultLocation.Y
                    End If
                    Win.WindowState = DefaultState
                Else
                    Win.WindowStartupLocation = WindowStartupLocation.Manual
                    Win.Left = CDbl(Key.GetValue("Left", Win.Left))
                    Win.Top = CDbl(Key.GetValue("Top", Win.Top))
                    Win.Width = CDbl(Key.GetValue("Width", Win.Width))
                    Win.Height = CDbl(Key.GetValue("Height", Win.Height))
                    Win.WindowState = CType(CInt(Key.GetValue("State", DefaultState)), WindowState)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Saves the window's normal size and place and its state (minimized counts as normal).
        ''' </summary>
        Public Shared Sub SetWindowSize(ByVal Win As Window)
            Dim Bounds As Rect = If(Win.WindowState = WindowState.Normal, New Rect(Win.Left, Win.Top, Win.ActualWidth, Win.ActualHeight), Win.RestoreBounds)
            If Bounds.IsEmpty Then Return
            Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(WindowSizesKey & "\" & Win.Name)
                Key.SetValue("Left", Bounds.Left.ToString)
                Key.SetValue("Top", Bounds.Top.ToString)
                Key.SetValue("Width", Bounds.Width.ToString)
                Key.SetValue("Height", Bounds.Height.ToString)
                Key.SetValue("State", CInt(If(Win.WindowState = WindowState.Maximized, WindowState.Maximized, WindowState.Normal)).ToString)
            End Using
        End Sub

        ''' <summary>
        ''' Gives a window the background brush of the current style.
        ''' </summary>
        Public Shared Sub SetWindowBackground(ByVal Win As Window)
            Dim Brush As Object = Application.Current.TryFindResource("WindowBackground1")
            If Brush IsNot Nothing Then Win.Background = Brush
        End Sub

        ''' <summary>
        ''' Gives the program's taskbar button a jump list with the logbooks opened last.
        ''' </summary>
        Public Shared Sub TaskbarAddTasks()
            Dim Tasks As New Shell.JumpList With {.ShowRecentCategory = True}
            Shell.JumpList.SetJumpList(Application.Current, Tasks)
            Tasks.Apply()
        End Sub

        ''' <summary>
        ''' Gives a text followed by its shortcut, such as "Refresh (F5)".
        ''' </summary>
        ''' <summary>
        ''' The text of a shortcut alone, for example "Ctrl+0".
        ''' </summary>
        Public Shared Function GetShortcutString(ByVal Shortcut As System.Windows.Forms.Shortcut) As String
            Return New System.Windows.Forms.KeysConverter().ConvertToString(CType(Shortcut, System.Windows.Forms.Keys))
        End Function

        Public Shared Function GetShortcutString(ByVal Text As String, ByVal Shortcut As System.Windows.Forms.Shortcut) As String
            Return Text & " (" & New System.Windows.Forms.KeysConverter().ConvertToString(CType(Shortcut, System.Windows.Forms.Keys)) & ")"
        End Function

        ''' <summary>
        ''' Gives a cursor from a cursor or icon file packaged with the program.
        ''' </summary>
        Public Shared Function GetCursor(ByVal Path As String) As Input.Cursor
            Return New Input.Cursor(Application.GetResourceStream(New Uri("pack://application:,,,/Obtavan;component/" & Path)).Stream)
        End Function

        ''' <summary>
        ''' Gives a resource embedded in the program (Obtavan) under the name Alrevo.Name, or Nothing.
        ''' </summary>
        Public Shared Function GetResourceStream(ByVal Name As String) As IO.Stream
            Return Reflection.Assembly.Load("Obtavan").GetManifestResourceStream("Alrevo." & Name)
        End Function

        ''' <summary>
        ''' Loads an image file without keeping it locked; Nothing if it cannot be read.
        ''' </summary>
        Public Shared Function GetImageFromFile(ByVal Path As String) As BitmapImage
            Try
                Dim Bitmap As New BitmapImage
                Bitmap.BeginInit()
                Bitmap.CacheOption = BitmapCacheOption.OnLoad
                Bitmap.UriSource = New Uri(Path)
                Bitmap.EndInit()
                Return Bitmap
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Calls a number or contact with the program Windows has for tel: links.
        ''' </summary>
        Public Shared Sub CallPhone(ByVal Number As String)
            Process.Start("tel:" & Number)
        End Sub

        ''' <summary>
        ''' The display name of the framework the program is built for, such as ".NET Framework 4.8".
        ''' </summary>
        Public Shared Function GetTargetFramework() As String
            Return ".NET Framework " & GetTargetFrameworkVersion().ToString
        End Function

        ''' <summary>
        ''' The .NET Framework version the program is built for.
        ''' </summary>
        Public Shared Function GetTargetFrameworkVersion() As Version
            Dim Attr = CType(Attribute.GetCustomAttribute(Reflection.Assembly.Load("Obtavan"), GetType(Runtime.Versioning.TargetFrameworkAttribute)), Runtime.Versioning.TargetFrameworkAttribute)
            Return New Runtime.Versioning.FrameworkName(Attr.FrameworkName).Version
        End Function

        ''' <summary>
        ''' True if the installed .NET Framework 4 is at least the given version, read from the
        ''' release number Windows keeps in the registry.
        ''' </summary>
        Public Shared Function FrameworkInstalled(ByVal MinVersion As Version) As Boolean
            Using Key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")
                If Key Is Nothing Then Return False
                Dim Release As Integer = CInt(Key.GetValue("Release", 0))
                Dim Releases As New SortedList(Of Integer, Version) From {
                    {378389, New Version(4, 5)}, {378675, New Version(4, 5, 1)}, {379893, New Version(4, 5, 2)},
                    {393295, New Version(4, 6)}, {394254, New Version(4, 6, 1)}, {394802, New Version(4, 6, 2)},
                    {460798, New Version(4, 7)}, {461308, New Version(4, 7, 1)}, {461808, New Version(4, 7, 2)},
                    {528040, New Version(4, 8)}}
                Dim Installed As New Version(4, 0)
                For Each Entry In Releases
                    If Release >= Entry.Key Then Installed = Entry.Value
                Next
                Return Installed >= MinVersion
            End Using
        End Function
    End Class
End Namespace
