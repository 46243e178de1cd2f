' Simulates dive depths for a device reached through clsOSTC on a serial port, either by hand (the
' depth slider, or a target depth and time ramped once per second) or by replaying a logbook
' profile point by point. Every depth change ends in Simulate, which updates the depth label and,
' when live communication is checked, sends the rounded depth to the device. Four WinForms timers
' share CurDepth, CurTime, CurProfilePoint, DeltaTime and DeltaDepth, and SimRuns gates all of
' them so that slider moves outside a run do nothing. btnStart_Click switches between start and
' stop by reading its own caption, and the closing handler and the replay timer call it to stop a
' run. A second tab asks the device for a screenshot and saves, copies or prints it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace Alrevo
Public Class frmOstcSimulator
    ''' <summary>
    ''' Combo box item that pairs a logbook ID with its display label; ToString returns the label so
    ''' the combo box shows it, and ID -1 marks the placeholder entry used when no profile exists.
    ''' </summary>
    Private Class MyListData
        Private m_ItemID As Integer
        Private m_ItemLabel As String

        Public Sub New(ItemID As Integer, ItemLabel As String)
            m_ItemID = ItemID
            m_ItemLabel = ItemLabel
        End Sub

        Public ReadOnly Property ItemID As Integer
            Get
                Return m_ItemID
            End Get
        End Property

        Public ReadOnly Property ItemLabel As String
            Get
                Return m_ItemLabel
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return m_ItemLabel
        End Function
    End Class

    ''' <summary>
    ''' True from start to stop of a run; Simulate and the slider handler do nothing while it is
    ''' false.
    ''' </summary>
    Private SimRuns As Boolean
    ''' <summary>
    ''' CurDepth is in metres, as the labels show; CurTime counts whole minutes, one per tmrTime
    ''' tick.
    ''' </summary>
    Private CurDepth, CurTime As Single
    ''' <summary>
    ''' Index of the current profile point during a replay, starting at 1.
    ''' </summary>
    Private CurProfilePoint As Long
    ''' <summary>
    ''' DeltaTime is the number of one-second autodive ticks still to run; DeltaDepth is the depth
    ''' change applied on each tick.
    ''' </summary>
    Private DeltaTime As Integer
    Private DeltaDepth As Single
    ''' <summary>
    ''' The same builder object is handed to Profile1, so filling or clearing it changes what the
    ''' display draws after the next Refresh.
    ''' </summary>
    Private ProfileB As New Logbook.ProfileBuilder
    Private WithEvents clsOSTC As New Download.OSTC
    ''' <summary>
    ''' These are WinForms timers, so their Tick handlers run on the UI thread and can touch the
    ''' controls directly.
    ''' </summary>
    Private WithEvents tmrTime As New System.Windows.Forms.Timer
    Private WithEvents tmrAutodive As New System.Windows.Forms.Timer
    Private WithEvents tmrDrawProfile As New System.Windows.Forms.Timer
    Private WithEvents tmrDiveProfile As New System.Windows.Forms.Timer
    Private WithEvents DeviceWatcher As Tools.USB.DriveDetector

    ''' <summary>
    ''' Slider and option state are set before AddHandlers, so checking optManual here does not yet
    ''' run optManual_Checked.
    ''' </summary>
    Private Sub frmOstcSimulator_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        DeviceWatcher = New Tools.USB.DriveDetector(Me)

        SimRuns = False
        ' The slider runs upside down: depth = Maximum - Value, so Value = Maximum is the surface;
        ' with a maximum of 100, a value of 70 means 30 m.
        sldDepth.Value = sldDepth.Maximum
        optManual.IsChecked = True

        ' Sprache einstellen
        Translate()
        ' Handler hinzufügen
        AddHandlers()
        ' Portliste erstellen
        LoadPorts()

        ' Profil definieren
        Profile1.ProfileB = ProfileB

        ' Symbolische linke Profilgrenze
        Profile1.ProfileThickness = 1

        ' Hintergrund übernehmen
        Profile1.Background = brdProfile.Background
        Profile1.InnerBackground = brdProfile.Background
        ' Schriftgröße verringern
        Profile1.FontSize = 9
        ' Randfarbe
        Profile1.BorderColor = SystemColors.ControlDarkColor

        ' Schriftgröße für "Kein Profil definiert"-Text
        Profile1.NoProfileFontSize = 17

        ' Aus Performancegründen
        Profile1.MarkerType = Controls.Profile.eMarkerType.Dot
        Profile1.MarkerSize = 6
        Profile1.Freeze()

        ' Screenshot-Tab initialisieren
        btnScreenSave.IsEnabled = False
        btnScreenCopy.IsEnabled = False
        btnScreenPrint.IsEnabled = False

        ' Profilliste erstellen
        LoadProfileList(True)

        ' Profil löschen
        ClearProfile()
    End Sub

    ''' <summary>
    ''' Warns before closing during a run, stops the run if the user agrees, and then stores the
    ''' chosen port.
    ''' </summary>
    Private Sub frmOstcSimulator_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim Meldung As String = ""

        ' Simulator noch an?
        If SimRuns Then
            ' In Tiefe?
            If (chkLive.IsChecked) And (CurDepth > 3) Then
                ' Alarm festlegen
                Meldung = lngDLL.LoadText(20064) + vbCrLf + vbCrLf
            End If

            ' The depth warning is only put in front when live mode is on and the depth is below 3
            ' m; the closing question is always added.
            Meldung = Meldung + lngDLL.LoadText(20065)

            ' Soll wirklich beendet werden?
            If MessageBox.Show(Meldung, Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.Yes) <> MessageBoxResult.Yes Then
                ' Cancelling keeps the window open and the simulation running.
                e.Cancel = True
            Else
                ' Depth is set to 0 first, so the stop path below sends the surface depth and
                ' skips its own depth warning, which needs CurDepth > 3.
                CurDepth = 0
                ' Simulator beenden
                btnStart_Click(Nothing, Nothing)
            End If
        End If

        ' Speichern
        Settings.SaveString("Download", "COM", Converter.Format.ToNormalString(cmbPort.SelectedItem))

        ' Schließen
        MainForm.Focus()
    End Sub

    ''' <summary>
    ''' Loads every caption from the language table; btnStart_Click later compares its caption with
    ''' the same text, so both must use the same text number.
    ''' </summary>
    Private Sub Translate()
        Title = lngDLL.LoadText(20049)
        lblSlider.Text = lngDLL.LoadText(20050)
        optManual.Content = lngDLL.LoadText(20051)
        Label1.Text = lngDLL.LoadText(20052)
        Label2.Text = lngDLL.LoadText(20053)
        lblPort.Text = lngDLL.LoadText(20003) + ":"

        btnAutodive.Content = lngDLL.LoadText(20054)
        optProfile.Content = lngDLL.LoadText(20056)
        btnStart.Content = lngDLL.LoadText(20057)
        btnResetDeco.Content = lngDLL.LoadText(20059)
        btnClose.Content = lngDLL.LoadText(20020)

        chkLive.Content = lngDLL.LoadText(20060)
        chkSaveTissueData.Content = lngDLL.LoadText(20061)
        lblStatus.Text = lngDLL.LoadText(20062)

        ' Screenshots
        btnScreenRefresh.Content = lngDLL.LoadText(5203)
        btnScreenSave.Content = lngDLL.LoadText(4555)
        btnScreenCopy.Content = lngDLL.LoadText(18096)
        btnScreenPrint.Content = lngDLL.LoadText(15003)
        btnClose2.Content = lngDLL.LoadText(20020)
    End Sub

    ''' <summary>
    ''' Rebuilds the port list and keeps the current port if it is still there, else tries the
    ''' stored port, else takes the first one.
    ''' </summary>
    Private Sub LoadPorts()
        Dim PortNames As String() = Tools.SystemTools.GetPortNames()
        ' Read before Clear, because clearing the items drops the selection.
        Dim PrevPort As Object = cmbPort.SelectedItem

        ' Verfügbare Ports
        cmbPort.Items.Clear()
        For Cnt = 0 To UBound(PortNames)
            cmbPort.Items.Add(PortNames(Cnt))
        Next

        ' Letzten ausgewählten COM-Port wieder anzeigen
        Try
            If PrevPort IsNot Nothing AndAlso cmbPort.Items.Contains(PrevPort) Then
                cmbPort.SelectedItem = PrevPort
            Else
                ' If the stored name is not among the items, the selection stays empty, and any
                ' error is swallowed; the fallback below then picks the first port.
                cmbPort.SelectedItem = Settings.GetString("Download", "COM", "")
            End If
        Catch
        End Try
        ' Each selection change also reaches cmbPort_SelectionChanged, which passes the port name
        ' to clsOSTC.
        If cmbPort.Items.Count > 0 AndAlso cmbPort.SelectedIndex = -1 Then cmbPort.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Each handler is wired to both Checked and Unchecked, so it also runs when its button loses
    ''' the check, and switching between the two options runs both handlers.
    ''' </summary>
    Private Sub AddHandlers()
        ' Handler hinzufügen
        AddHandler optManual.Checked, AddressOf optManual_Checked
        AddHandler optManual.Unchecked, AddressOf optManual_Checked
        AddHandler optProfile.Checked, AddressOf optProfile_Checked
        AddHandler optProfile.Unchecked, AddressOf optProfile_Checked
    End Sub

    ''' <summary>
    ''' Starts or stops a run depending on the button caption; called with Nothing arguments from
    ''' the closing handler and the replay timer to stop.
    ''' </summary>
    Private Sub btnStart_Click(sender As Object, e As RoutedEventArgs) Handles btnStart.Click
        ' The mode is found only by comparing the caption with text 20057, so a run counts as
        ' stopped exactly when that text is shown.
        If btnStart.Content = lngDLL.LoadText(20057) Then
            ' ------- Start ------------------------------------------------------------------------------------

            ' Lebend-Kommunikation an?
            If chkLive.IsChecked = True Then
                ' Tissue-Daten speichern?
                If chkSaveTissueData.IsChecked = True Then
                    ' Tissue data is saved first, and the UI thread is then blocked for one second
                    ' under a wait cursor before SimulateStart is sent.
                    Cursor = Cursors.Wait
                    clsOSTC.SaveTissueData()
                    System.Threading.Thread.Sleep(1000)
                    Cursor = Nothing
                End If

                ' Kommunikation herstellen
                clsOSTC.SimulateStart()
            End If

            ' Text umstellen
            btnStart.Content = lngDLL.LoadText(20058)

            ' Bedienelemente dieser Funktion sperren
            btnResetDeco.IsEnabled = False

            ' SimRuns is set before the slider reset below, so that reset, if it changes the
            ' value, already runs Simulate with depth 0.
            SimRuns = True
            CurDepth = 0
            CurTime = 0

            ' Bedienelemente sperren
            chkLive.IsEnabled = False
            chkSaveTissueData.IsEnabled = False
            cmbPort.IsEnabled = False
            ' Maximum means 0 m on the inverted slider.
            sldDepth.Value = sldDepth.Maximum
            ClearProfile()

            lblStatus.Text = lngDLL.LoadText(20063) + "..."
            ' Manual run: ProfileB.Interval = 10 matches the 10000 ms draw timer, so each sample
            ' appended later stands for 10 seconds.
            If optManual.IsChecked Then
                ' Manuell
                optProfile.IsEnabled = False

                ' Profil löschen
                ProfileB.Clear()

                ' Intervall festlegen
                ProfileB.Interval = 10

                ' Zeit-Timer festlegen
                tmrTime.Interval = 60000
                ' 60000 ms, so CurTime goes up by one per real minute.
                tmrTime.Start()

                ' Profil aktualisieren
                tmrDrawProfile.Interval = 10000
                tmrDrawProfile.Start()
            Else
                ' Aus Logbuch auf aktuelles Profil
                optManual.IsEnabled = False
                sldDepth.IsEnabled = False
                optProfile.IsEnabled = False
                cmbProfile.IsEnabled = False

                ' Profil laden
                Dim SQL As String = "SELECT * FROM Logbook WHERE ID=" + CStr(CType(cmbProfile.SelectedItem, MyListData).ItemID)
                ' Rows(0) is read without a count check, so the selected item must be a real
                ' logbook entry, not the placeholder with ID -1.
                LogDB.LoadData(SQL, "Logbook")

                ' In Variablen einlesen
                ProfileB.Clear()
                ' The stored profile and its sampling interval in seconds come from the Profile
                ' and ProfileInt columns.
                ProfileB.Profile(1) = CType(LogDB.DBTable.Rows(0)("Profile"), String)
                ProfileB.Interval = CType(LogDB.DBTable.Rows(0)("ProfileInt"), Integer)
                ProfileB.CalcValues()

                DrawProfile()

                ' Replay starts at point 1; the first timer tick moves to point 2.
                CurProfilePoint = 1
                CurDepth = ProfileB.GetDepth(CurProfilePoint)
                sldDepth.Value = sldDepth.Maximum - CurDepth

                ' Sends the first depth right away instead of waiting one interval.
                Simulate()

                ' Zeit-Timer festlegen
                tmrDiveProfile.Interval = ProfileB.Interval * 1000
                ' The interval is in seconds and is turned into milliseconds; with ProfileInt 10 a
                ' point comes every 10 s, so the replay runs in real time.
                tmrDiveProfile.Start()

                ' Zeit-Timer festlegen
                tmrTime.Interval = 60000
                tmrTime.Start()
            End If
        Else
            ' ------- Stop ------------------------------------------------------------------------------------

            Dim Meldung As String

            ' Simulator anhalten
            Meldung = lngDLL.LoadText(20064) + vbCrLf + vbCrLf
            ' This message is shown only if live mode is on and the depth is below 3 m.
            Meldung = Meldung + lngDLL.LoadText(20065)

            ' In Tiefe? Soll wirklich beendet werden?
            If ((chkLive.IsChecked) And (CurDepth > 3)) AndAlso _
               (MessageBox.Show(Meldung, Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.Yes) = MessageBoxResult.No) Then
                ' Answering No leaves the run and all timers going.
                Exit Sub
            End If

            ' Status
            lblStatus.Text = lngDLL.LoadText(20062)

            ' Surface depth is sent while SimRuns is still true; once SimRuns is false, Simulate
            ' would send nothing.
            CurDepth = 0
            Simulate()

            If optManual.IsChecked Then
                btnAutodive.Content = lngDLL.LoadText(20054)
                txtDepth.IsEnabled = True
                txtTime.IsEnabled = True
                sldDepth.IsEnabled = True
                ' Closes the manual profile with a final surface sample before it is drawn.
                ProfileB.Append1(CurDepth)
                DrawProfile()
            Else
                cmbProfile.IsEnabled = True
            End If

            ' Sende Stop-Kommando über Live-Verbindung
            If chkLive.IsChecked Then clsOSTC.SimulateStop()

            ' Text umdrehen
            btnStart.Content = lngDLL.LoadText(20057)

            ' Bedienelemente entsperren
            btnResetDeco.IsEnabled = True

            ' All four timers are stopped, whichever mode was used.
            SimRuns = False
            tmrTime.Stop()
            tmrAutodive.Stop()
            tmrDrawProfile.Stop()
            tmrDiveProfile.Stop()
            sldDepth.Value = sldDepth.Maximum

            ' Bedienelemente entsperren
            chkLive.IsEnabled = True
            chkSaveTissueData.IsEnabled = True
            cmbPort.IsEnabled = True
            optManual.IsEnabled = True
            ' optProfile is only re-enabled when the first list item is not the placeholder; the
            ' text must match the one LoadProfileList uses.
            If CType(cmbProfile.Items(0), MyListData).ItemLabel <> "No profiles in logbook" Then optProfile.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Default answer is No, so pressing Enter does not reset the device's deco data.
    ''' </summary>
    Private Sub btnResetDeco_Click(sender As Object, e As RoutedEventArgs) Handles btnResetDeco.Click
        If MessageBox.Show(lngDLL.LoadText(20066), Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then
            ' Dekotimer zurücksetzen
            clsOSTC.ResetDecoData()
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click, btnClose2.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Works only during a run; the caption switches between starting a ramp to the typed depth and
    ''' cancelling it.
    ''' </summary>
    Private Sub btnAutodive_Click(sender As Object, e As RoutedEventArgs) Handles btnAutodive.Click
        Dim DeltaMin As Integer

        If SimRuns Then
            If btnAutodive.Content = lngDLL.LoadText(20054) Then
                ' Werte eingegeben?
                If IsNumeric(txtDepth.Text) And txtTime.Text = "" Then txtTime.Text = "0"
                ' Tiefe numerisch?
                If Not IsNumeric(txtDepth.Text) Then txtDepth.Text = ""
                ' Zeit numerisch
                If Not IsNumeric(txtTime.Text) Then txtTime.Text = ""

                ' Wenn beides numerisch
                If IsNumeric(txtDepth.Text) And IsNumeric(txtTime.Text) Then
                    ' Negative bereinigen
                    If CSng(txtDepth.Text) < 0 Then txtDepth.Text = "0"
                    ' Negative values become 0, and a depth beyond the slider range is capped at
                    ' sldDepth.Maximum.
                    If CSng(txtTime.Text) < 0 Then txtTime.Text = "0"
                    If CSng(txtDepth.Text) > sldDepth.Maximum Then txtDepth.Text = sldDepth.Maximum.ToString

                    ' Minutes become seconds, which is also the number of one-second ticks; 1.5
                    ' min gives 90.
                    DeltaTime = CInt(CDbl(txtTime.Text) * 60)
                    If DeltaTime > 0 Then
                        ' Delta ermitteln
                        DeltaDepth = CSng((txtDepth.Text - CurDepth) / DeltaTime)
                        ' Delta in Meter/Minute
                        DeltaMin = CInt(-(CDbl(txtDepth.Text) - CurDepth) / CSng(txtTime.Text))

                        ' Timer definieren
                        tmrAutodive.Interval = 1000
                        ' Example: from 0 m to 30 m in 1.5 min gives DeltaTime 90, DeltaDepth 30 /
                        ' 90 ≈ 0.333 m per tick and DeltaMin = CInt(-(30 - 0) / 1.5) = -20.
                        tmrAutodive.Start()

                        ' Button umdrehen
                        btnAutodive.Content = lngDLL.LoadText(20055)

                        ' Status
                        If DeltaMin > 0 Then
                            ' A positive DeltaMin means the target is shallower than CurDepth and
                            ' a negative one means it is deeper; this sign picks which status text
                            ' is shown.
                            lblStatus.Text = lngDLL.LoadText(20067) + txtDepth.Text + " m" + " (" + Math.Round(DeltaMin, 0).ToString + " m/min" + ")..."
                        Else
                            lblStatus.Text = lngDLL.LoadText(20068) + txtDepth.Text + " m" + " (" + Math.Round(DeltaMin, 0).ToString + " m/min" + ")..."
                        End If

                        ' Bedienelemente sperren
                        txtDepth.IsEnabled = False
                        txtTime.IsEnabled = False
                        sldDepth.IsEnabled = False
                    Else
                        ' Ohne Zeit direkt abspringen
                        CurDepth = CSng(txtDepth.Text)
                        ' Setting the slider also raises ValueChanged, which reads CurDepth back
                        ' from the slider and calls Simulate as well.
                        sldDepth.Value = sldDepth.Maximum - CurDepth
                        Simulate()
                    End If
                End If
            Else
                ' Timer stoppen
                tmrAutodive.Stop()

                ' Button umdrehen
                btnAutodive.Content = lngDLL.LoadText(20054)

                ' Status
                lblStatus.Text = lngDLL.LoadText(20063) + "..."

                ' Bedienelemente entsperren
                txtDepth.IsEnabled = True
                ' Cancelling leaves the depth where the ramp stopped.
                txtTime.IsEnabled = True
                sldDepth.IsEnabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns the inverted slider value into depth and sends it, but only during a run.
    ''' </summary>
    Private Sub sldDepth_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles sldDepth.ValueChanged
        If SimRuns Then
            CurDepth = sldDepth.Maximum - sldDepth.Value

            ' Simulation durchführen
            Simulate()
        End If
    End Sub

    ''' <summary>
    ''' Ends a screenshot request: shows the image, enables the save, copy and print buttons and
    ''' clears the wait cursor set by the refresh button.
    ''' </summary>
    Private Sub clsOSTC_ScreenshotReceived(bmp As System.Drawing.Bitmap) Handles clsOSTC.ScreenshotReceived
        ' Bild konvertieren und anzeigen
        picScreenshot.Source = Tools.Graphic.Bitmap2BitmapImage(bmp)

        ' Bedienelemente freigeben
        btnScreenSave.IsEnabled = True
        btnScreenCopy.IsEnabled = True
        btnScreenPrint.IsEnabled = True

        ' Cursor zurücksetzen
        Cursor = Nothing
    End Sub

    Private Sub btnScreenRefresh_Click(sender As Object, e As RoutedEventArgs) Handles btnScreenRefresh.Click
        ' Screenshotrequest
        Cursor = Cursors.Wait
        ' The wait cursor stays until ScreenshotReceived arrives.
        clsOSTC.GetScreenshot()
    End Sub

    Private Sub btnScreenSave_Click(sender As Object, e As RoutedEventArgs) Handles btnScreenSave.Click
        ' Saves the displayed image, while copy and print take their data from clsOSTC.
        Tools.Graphic.SaveImage(picScreenshot.Source, "OSTC", 3)
    End Sub

    Private Sub btnScreenCopy_Click(sender As Object, e As RoutedEventArgs) Handles btnScreenCopy.Click
        My.Computer.Clipboard.SetImage(clsOSTC.Screenshot)
    End Sub

    Private Sub btnScreenPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnScreenPrint.Click
        Printing.Print.Image(clsOSTC.GetScreenshotPrint, "OSTC")
    End Sub

    '-------------------------------------------------------------------------------------------
    ' Simulation
    '-------------------------------------------------------------------------------------------

    Private Sub Simulate()
        ' CInt rounds to the nearest whole number, with .5 going to the even one, so the device
        ' gets whole metres: 12.4 becomes 12 and 12.5 also becomes 12, while the label still shows
        ' 12.4 m.
        If SimRuns Then
            If chkLive.IsChecked Then
                ' Tiefe ans Tauchgerät melden
                clsOSTC.Simulate(CInt(CurDepth))
            End If

            ' Lokale Tiefenanzeige aktualisieren
            lblDepth.Text = CurDepth.ToString("0.0") + " m"
        End If
    End Sub

    ''' <summary>
    ''' One tick per minute while a run is on.
    ''' </summary>
    Private Sub tmrTime_Tick(sender As Object, e As EventArgs) Handles tmrTime.Tick
        CurTime += 1
        lblTime.Text = CurTime.ToString + " min"
    End Sub

    ''' <summary>
    ''' Adds one step of the ramp per second; after DeltaTime ticks the total change is DeltaDepth ×
    ''' DeltaTime, the distance to the target.
    ''' </summary>
    Private Sub tmrAutodive_Tick(sender As Object, e As EventArgs) Handles tmrAutodive.Tick
        CurDepth += DeltaDepth
        sldDepth.Value = sldDepth.Maximum - CurDepth

        ' Simulation durchführen
        Simulate()

        ' Once the countdown reaches zero, the ramp ends and the manual controls come back.
        DeltaTime -= 1
        If DeltaTime <= 0 Then
            tmrAutodive.Stop()

            ' Button umdrehen
            btnAutodive.Content = lngDLL.LoadText(20054)

            ' Status
            lblStatus.Text = lngDLL.LoadText(20063) + "..."

            ' Bedienelemente entsperren
            txtDepth.IsEnabled = True
            txtTime.IsEnabled = True
            sldDepth.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Handles tmrDrawProfile: every 10 s the current depth is appended, the values are
    ''' recalculated and the profile is drawn without a marker.
    ''' </summary>
    Private Sub tmrProfile_Tick(sender As Object, e As EventArgs) Handles tmrDrawProfile.Tick
        ' Profilerstellung
        ProfileB.Append1(CurDepth)

        ' Profil berechnen
        ProfileB.CalcValues()

        ' Profil anzeigen
        DrawProfile(0)
    End Sub

    ''' <summary>
    ''' Steps one profile point per interval, sends its depth, moves the marker and shows progress.
    ''' </summary>
    Private Sub tmrDiveProfile_Tick(sender As Object, e As EventArgs) Handles tmrDiveProfile.Tick
        Dim Percent As Integer

        CurProfilePoint += 1
        CurDepth = ProfileB.GetDepth(CurProfilePoint)
        sldDepth.Value = sldDepth.Maximum - CurDepth

        ' Status
        Simulate()

        ' Profil zeichnen
        DrawProfile(CurProfilePoint)

        ' Fortschritt
        Percent = CInt((CurProfilePoint + 1) / ProfileB.ProfilePoints(1) * 100)
        ' Example: 100 points at point 49 gives CInt(50 / 100 * 100) = 50%.
        lblStatus.Text = lngDLL.LoadText(20063) + " (" + Math.Round(Percent, 0).ToString + "%)..."

        ' At the last point the run is stopped through btnStart_Click, which sends 0 m and may ask
        ' for confirmation.
        If CurProfilePoint >= ProfileB.ProfilePoints(1) Then
            ' Simulator stoppen
            btnStart_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The marker is only set for positive positions, so the default 0 draws the profile without
    ''' one.
    ''' </summary>
    Private Sub DrawProfile(Optional ByVal CursorPos As Long = 0)
        ' Profildaten übergeben
        Profile1.ProfileB = ProfileB

        ' Cursor
        If CursorPos > 0 Then Profile1.SetMarker(CInt(CursorPos), True)

        ' Profil anzeigen
        Profile1.Refresh()
    End Sub

    ''' <summary>
    ''' Empties the shared builder and recalculates it, so the display shows its empty state.
    ''' </summary>
    Private Sub ClearProfile()
        ' Daten
        ProfileB.Clear()
        ProfileB.CalcValues()

        ' Profildaten übergeben
        Profile1.ProfileB = ProfileB

        ' Anzeigen
        Profile1.Refresh()
    End Sub

    ''' <summary>
    ''' Fills the profile combo box with logbook entries that have a profile, or with one
    ''' placeholder (ID -1) if there are none.
    ''' </summary>
    Private Sub LoadProfileList(ByVal DBisOpen As Boolean)
        Dim List As New List(Of MyListData)
        Dim Cnt As Integer
        Dim DateText As String
        Dim DefIndex As Integer

        If DBisOpen Then
            ' Nach Profilen suchen
            LogDB.LoadData("SELECT * FROM Logbook WHERE Profile <> '' ORDER BY Number", "Logbook")

            ' Profile vorhanden?
            If LogDB.DBTable.Rows.Count > 0 Then
                ' Logbucheinträge laden
                For Cnt = 0 To LogDB.DBTable.Rows.Count - 1
                    ' Label format is dive number, date and dive time in minutes, separated by
                    ' dashes.
                    DateText = Converter.Format.ToNumericString(LogDB.DBTable.Rows(Cnt)("Number"), 0) + " - " + Converter.Format.ToDateString(LogDB.DBTable.Rows(Cnt)("Divedate")) + " - " + Converter.Format.ToNumericString(LogDB.DBTable.Rows(Cnt)("Divetime"), 0) + " min"
                    List.Add(New MyListData(CInt(LogDB.DBTable.Rows(Cnt)("ID")), DateText))
                Next

                ' With real entries nothing is preselected; with the placeholder, index 0 is
                ' selected, which clears the profile through the selection handler.
                DefIndex = -1
                optProfile.IsEnabled = True
            Else
                ' Kein Profil gefunden
                List.Add(New MyListData(-1, "No profiles in logbook"))
                DefIndex = 0
                optProfile.IsEnabled = False
            End If
        Else
            ' Datenbank nicht geöffnet
            List.Add(New MyListData(-1, "No profiles in logbook"))
            DefIndex = 0
            optProfile.IsEnabled = False
        End If

        ' The source is reset to Nothing before the new list is assigned, so the combo box binds
        ' to the new list.
        cmbProfile.ItemsSource = Nothing
        cmbProfile.ItemsSource = List
        cmbProfile.SelectedIndex = DefIndex
    End Sub

    ''' <summary>
    ''' ID -1 clears the profile; any other ID loads and draws that entry without starting a run.
    ''' </summary>
    Private Sub cmbProfile_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbProfile.SelectionChanged
        Dim ProfileData As MyListData = CType(cmbProfile.SelectedItem, MyListData)
        Dim SQL As String

        If Not (ProfileData Is Nothing) AndAlso IsNumeric(ProfileData.ItemID) Then
            If ProfileData.ItemID = -1 Then
                ' Profil löschen
                ClearProfile()
            Else
                ' Profil laden
                SQL = "SELECT * FROM Logbook WHERE ID=" + CType(ProfileData.ItemID, String)
                LogDB.LoadData(SQL, "Logbook")

                ' In Variablen einlesen
                ProfileB.Clear()
                ProfileB.Profile(1) = CType(LogDB.DBTable.Rows(0)("Profile"), String)
                ProfileB.Interval = CType(LogDB.DBTable.Rows(0)("ProfileInt"), Integer)
                ProfileB.CalcValues()
                DrawProfile()
            End If
        End If
    End Sub

    '-------------------------------------------------------------------------------------------
    ' Optionen
    '-------------------------------------------------------------------------------------------

    Private Sub cmbPort_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbPort.SelectionChanged
        ' Keeps clsOSTC's port in step with the combo box; it also runs when LoadPorts changes the
        ' selection.
        If cmbPort.SelectedItem IsNot Nothing AndAlso clsOSTC IsNot Nothing Then clsOSTC.PortName = CStr(cmbPort.SelectedItem)
    End Sub

    ''' <summary>
    ''' Setting SelectedIndex to -1 raises SelectionChanged with Nothing, which does nothing there,
    ''' so the profile is cleared here.
    ''' </summary>
    Private Sub optManual_Checked(sender As Object, e As RoutedEventArgs)
        txtDepth.IsEnabled = True
        txtTime.IsEnabled = True
        btnAutodive.IsEnabled = True
        cmbProfile.IsEnabled = False
        cmbProfile.SelectedIndex = -1
        sldDepth.IsEnabled = True
        Label1.IsEnabled = True
        Label2.IsEnabled = True

        Label3.IsEnabled = True
        Label4.IsEnabled = True

        ' Profil löschen
        ClearProfile()
    End Sub

    ''' <summary>
    ''' Selecting index 0 loads the first logbook profile through the selection handler, or clears
    ''' it if that item is the placeholder.
    ''' </summary>
    Private Sub optProfile_Checked(sender As Object, e As RoutedEventArgs)
        txtDepth.IsEnabled = False
        txtTime.IsEnabled = False
        btnAutodive.IsEnabled = False
        cmbProfile.IsEnabled = True
        ' Wenn etwas vorhanden ist, dann das erste auswählen
        If cmbProfile.Items.Count > 0 Then
            cmbProfile.SelectedIndex = 0
        Else
            ClearProfile()
        End If
        sldDepth.IsEnabled = False
        Label1.IsEnabled = False
        Label2.IsEnabled = False

        Label3.IsEnabled = False
        Label4.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Enter does the same as the autodive button; nothing happens outside a run, and the text
    ''' boxes are locked while a ramp is running.
    ''' </summary>
    Private Sub txtDepth_KeyUp(sender As Object, e As KeyEventArgs) Handles txtDepth.KeyUp
        If e.Key = Key.Return Then btnAutodive_Click(Nothing, Nothing)
    End Sub

    Private Sub txtTime_KeyUp(sender As Object, e As KeyEventArgs) Handles txtTime.KeyUp
        If e.Key = Key.Return Then btnAutodive_Click(Nothing, Nothing)
    End Sub

    Private Sub DeviceWatcher_DeviceArrived(sender As Object, e As Tools.USB.DriveDetectorEventArgs) Handles DeviceWatcher.DeviceArrived
        ' Reloading keeps the current port if it is still present; otherwise it restores the port
        ' stored in settings, which is written only when the window closes.
        If e.DeviceType = Tools.USB.DriveDetectorEventArgs.eDeviceType.Serial Then LoadPorts()
    End Sub

    ''' <summary>
    ''' If the removed device held the current port, LoadPorts falls back to the stored port or to
    ''' the first port in the list.
    ''' </summary>
    Private Sub DeviceWatcher_DeviceRemoved(sender As Object, e As Tools.USB.DriveDetectorEventArgs) Handles DeviceWatcher.DeviceRemoved
        If e.DeviceType = Tools.USB.DriveDetectorEventArgs.eDeviceType.Serial Then LoadPorts()
    End Sub

End Class
End Namespace
