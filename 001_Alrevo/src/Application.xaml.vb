' Configures the WPF application at startup. It installs crash handling and popup alignment, then
' merges style dictionaries chosen by Windows version, visual-theme state and a saved theme
' setting. On Windows 10 it also subscribes to toast activation. That handler records the
' requested command and ID in shared Common fields and opens the matching window when a main form
' exists.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Toolkit.Uwp.Notifications

Namespace Alrevo
Public Class Application

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup

        Tools.CrashReporter.HandleExceptions()

        Tools.Touch.SetPopupAlignment()

        'Hiermit wird aktuell noch das klassische Theme benutzt (in der künftigen DevEx-Version sonst nicht mehr!)
        DevExpress.Xpf.Core.ApplicationThemeHelper.UseLegacyDefaultTheme = True

        ' Merged dictionaries added later win on duplicate keys. This one is added first, so any
        ' dictionary merged below can override its styles.
        If Alrevo.Tools.SystemTools.RunsOnWin8 Then
            Dim win8 As New ResourceDictionary With {.Source = New Uri("Styles/Windows8.xaml", UriKind.Relative)}
            Dim st As Style = CType(win8("DefaultTextbox"), Style)
            ' The setter is added before the dictionary is merged: WPF seals a style that it hands
            ' out of the application's resources, and a sealed style rejects new setters.
            st.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(0, 1, 0, 2)))
            Application.Current.Resources.MergedDictionaries.Add(win8)
        End If

        ' Classic styles are used before Vista or when visual themes are off. For example, Vista
        ' with themes disabled gets Classic only, while XP gets Classic followed by WindowsXP,
        ' whose keys take precedence.
        If (Not Tools.SystemTools.RunsOnVista() OrElse Not Tools.SystemTools.AppIsThemed) Then
            Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("Styles/Classic.xaml", UriKind.Relative)})
            If (Not Tools.SystemTools.RunsOnVista) Then
                Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("Styles/WindowsXP.xaml", UriKind.Relative)})
            End If
        Else
            ' An empty default or any unlisted value merges nothing, so the built-in styles stay
            ' in effect. Cases 1, 3 and 4 merge Office2010Blue first so the second dictionary
            ' overrides the keys they share.
            Select Case Settings.GetString("Mainwindow", "Theme1", "")
                Case "1"
                    Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("Styles/Office2010Blue.xaml", UriKind.Relative)})
                    Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("Styles/Office2010Silver.xaml", UriKind.Relative)})

                Case "2"
                    Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("Styles/Office2010Blue.xaml", UriKind.Relative)})

                Case "3"
                    Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("Styles/Office2010Blue.xaml", UriKind.Relative)})
                    Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("Styles/Office2010Black.xaml", UriKind.Relative)})

                Case "4"
                    Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("Styles/Office2010Blue.xaml", UriKind.Relative)})
                    Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("Styles/Alrevo50.xaml", UriKind.Relative)})

                Case "DarkMode"
                    Application.Current.Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("Styles/DarkMode.xaml", UriKind.Relative)})

            End Select

        End If

        ' Only Windows 10 subscribes, so toast activations are not handled on other versions.
        If Tools.SystemTools.RunsOnWin10 Then
            AddHandler ToastNotificationManagerCompat.OnActivated, AddressOf ToastNotificationManagerCompat_OnActivated
        End If

    End Sub

    Private Sub ToastNotificationManagerCompat_OnActivated(e As ToastNotificationActivatedEventArgsCompat)
        ' Invoke runs the body synchronously on the application's dispatcher thread, which is
        ' required because it touches windows.
        Me.Dispatcher.Invoke(Sub()
                                 ' An empty argument leaves the Common fields unchanged.
                                 If e.Argument.Length > 0 Then
                                     Dim args As ToastArguments
                                     args = ToastArguments.Parse(e.Argument)

                                     ' Equipment is tested before Settings, so an argument
                                     ' carrying both keys is treated as Equipment.
                                     If args.Contains("Equipment") Then
                                         ' Command and ID are stored before the MainForm check, so
                                         ' they remain set even when no main form exists yet.
                                         Common.NotificationCommand = "Equipment"
                                         Common.NotificationID = args.GetInt("Equipment")
                                         If Not Common.MainForm Is Nothing Then
                                             Common.MainForm.OpenDetailsWindow(Common.MainForm, frmDetails.eDataType.Equipment, Common.NotificationID)
                                         End If
                                     ElseIf args.Contains("Settings") Then
                                         Common.NotificationCommand = "Settings"
                                         Common.NotificationID = args.GetInt("Settings")
                                         If Not Common.MainForm Is Nothing Then
                                             ' The integer is cast straight to
                                             ' frmSettings.eListIndex, so the toast must carry a
                                             ' value of that enum.
                                             Common.MainForm.OpenSettingsForm(CType(Common.NotificationID, frmSettings.eListIndex))
                                         End If
                                     Else
                                         ' Unrecognised arguments are kept as the raw string, and
                                         ' NotificationID keeps its previous value.
                                         Common.NotificationCommand = e.Argument
                                     End If
                                 End If
                             End Sub)

    End Sub

    ''' <summary>
    ''' Each read builds a new AssemblyInfo for the executing assembly rather than caching one.
    ''' </summary>
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <System.Diagnostics.DebuggerHidden()>
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
End Namespace
