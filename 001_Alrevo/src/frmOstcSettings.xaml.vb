' Reads the settings of a dive computer over a serial port, shows them as generated editable rows
' grouped in expanders, and writes changed groups back. A read runs as a chain of device events.
' tbbRead calls GetFingerPrint, FingerPrintReceived starts ReadEEPROM1, and DownloadComplete runs
' ReadSettings, which rebuilds the whole UI from clsOstc. Each row is a Grid with the label
' TextBlock as child 0, the editor as child 1 and the default value in Tag. Row_Changed bolds
' non-default rows and sets one of three changed flags. WriteSettings then sends one block per
' call, and the WriteComplete handler chains to the next pending block while WriteTimer acts as a
' stall watchdog.
Imports System.IO
Imports Alrevo.Download
Imports Alrevo.Tools.Graphic
Imports Alrevo.Tools.USB
Imports vb = Microsoft.VisualBasic
Imports Alrevo.Tools
Imports Alrevo.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors.Popups

Namespace Alrevo
''' <summary>
''' Window state is shared between the device event handlers and the UI handlers. Device events may
''' arrive off the UI thread, which is why each handler checks Dispatcher.CheckAccess before
''' touching controls.
''' </summary>
Public Class frmOstcSettings

#Region "Declarations"
    ''' <summary>
    ''' Device object that every read and write goes through. It raises the FingerPrintReceived,
    ''' DownloadComplete, DownloadError, WriteStatus and WriteComplete events handled below.
    ''' </summary>
    Private WithEvents clsOstc As New OSTC
    ''' <summary>
    ''' Created in Loaded with the window passed in. Its arrival and removal events reload the port
    ''' list for serial devices only.
    ''' </summary>
    Private WithEvents DeviceWatcher As DriveDetector
    ''' <summary>
    ''' Used as a watchdog during writes. WriteSettings sets its interval to 1000 and starts it, and
    ''' each progress report restarts it. If it ever ticks, no progress arrived for a full interval,
    ''' and WriteComplete unlocks the UI.
    ''' </summary>
    Private WithEvents WriteTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Set by Row_Changed for any row outside the Cfn II and III expanders: info, Cfn I, gas and
    ''' ppO2. All of those go to the device in one WriteEEPROM call. The flag is cleared by
    ''' ReadSettings and by a WriteComplete report for block 1.
    ''' </summary>
    Private CF1Changed As Boolean = False
    ''' <summary>
    ''' Set for edits inside the ExpCfnII expander and cleared by a WriteComplete report for block
    ''' 2. It is only acted on after CF1Changed is clear.
    ''' </summary>
    Private CF2Changed As Boolean = False
    ''' <summary>
    ''' Set for edits inside the ExpCfnIII expander and cleared by a WriteComplete report for block
    ''' 3. It is written last.
    ''' </summary>
    Private CF3Changed As Boolean = False
    ''' <summary>
    ''' 256-entry color palette built once in Loaded. It is assigned to every ColorField editor, so
    ''' it must exist before ReadSettings runs.
    ''' </summary>
    Private ColorPal As PaletteCollection
    ''' <summary>
    ''' Row Grid that currently holds focus. Row_GotFocus sets it, Row_LostFocus clears it, and
    ''' tbbReset acts on it.
    ''' </summary>
    Private CurRow As Grid
#End Region

#Region "Window Events"

    ''' <summary>
    ''' Only prepares the window. No device data is shown until a read finishes and ReadSettings
    ''' builds the rows.
    ''' </summary>
    Private Sub frmOstcSettings_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        WindowCustomizer.SetCanMaximize(Me, False)
        WindowCustomizer.SetCanMinimize(Me, False)

        Translate()
        ' Fills the port combo and selects a port, which through cmbPort_SelectionChanged also
        ' sets clsOstc.PortName.
        LoadPorts()
        ' Built before any row exists, because AddItem hands this collection to each color editor.
        ColorPal = GetColorPalette()

        ' Assigning the WithEvents field here is what connects the DeviceArrived and DeviceRemoved
        ' handlers.
        DeviceWatcher = New DriveDetector(Me)

        ' Set once before any read, so every later device exchange uses this receive timeout.
        clsOstc.ReceiveTimeOut1 = 1000
    End Sub

#End Region

#Region "Designer Events"

    ''' <summary>
    ''' Persists the selected port under section "Download", key "COM", so LoadPorts can preselect
    ''' it on the next open. Focus then returns to the main form.
    ''' </summary>
    Private Sub frmOstcSettings_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Settings.SaveString("Download", "COM", Converter.Format.ToNormalString(cmbPort.SelectedItem))
        MainForm.Focus()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Localizes only the three toolbar tooltips, by text ID. Row labels and expander headers built
    ''' in ReadSettings stay fixed English strings.
    ''' </summary>
    Private Sub Translate()
        Dim lng As Language = lngDLL

        tbbSave.ToolTip = lng.LoadText(4555)
        tbbPrint.ToolTip = lng.LoadText(15003)
        tbbCopy.ToolTip = lng.LoadText(18096)

        lng = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds the port list while trying to keep a sensible selection. It prefers the previous
    ''' selection if still present, then the saved port, then the first port. Example: COM3 selected
    ''' and then removed, leaving COM1; COM3 is not in the list, the saved "COM3" matches nothing,
    ''' so index 0 (COM1) is chosen.
    ''' </summary>
    Private Sub LoadPorts()
        Dim myData() As String = SystemTools.GetPortNames()
        Dim I As Integer
        ' Captured before Clear, because clearing the items also drops the selection.
        Dim Current As Object = cmbPort.SelectedItem

        cmbPort.Items.Clear()
        ' An empty array gives UBound -1, so the loop adds nothing and the list stays empty.
        For I = 0 To UBound(myData)
            cmbPort.Items.Add(myData(I))
        Next I

        ' Any failure while restoring the selection is swallowed. The index check below still
        ' picks a port.
        Try
            If Current IsNot Nothing AndAlso cmbPort.Items.Contains(Current) Then
                cmbPort.SelectedItem = Current
            Else
                cmbPort.SelectedItem = Settings.GetString("Download", "COM", "")
            End If
        Catch
        End Try
        ' Setting SelectedIndex raises SelectionChanged, which pushes the port name into clsOstc.
        If cmbPort.Items.Count > 0 AndAlso cmbPort.SelectedIndex = -1 Then cmbPort.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Rebuilds every settings expander from the values clsOstc holds after a download. Expander
    ''' Names (ExpInfo, ExpCfnI, ExpCfnII, ExpCfnIII, ExpGas, ExpHistory, ExpPPO2) are the keys
    ''' GetExp and Row_Changed use. WriteSettings reads most rows back by position, so the row order
    ''' built here must match the loops there.
    ''' </summary>
    Private Sub ReadSettings()
        ' Drops the previous rows entirely. CurRow may still point at a removed Grid until focus
        ' moves.
        stkMain.Children.Clear()

        Dim Expander As New Expander
        Expander.Name = "ExpInfo"
        Expander.Header = "Computer Information"
        Expander.IsExpanded = True
        Expander.Style = Resources("ExpanderStyle")
        Dim Stack As New StackPanel
        Stack.Style = Resources("StackStyle")

        ' Read-only rows get no default, so their Tag is Nothing. Row_Changed ignores them and
        ' they get no reset menu.
        Stack.Children.Add(AddItem("Serial Number", clsOstc.OstcSerial, True, eFieldType.TextField))
        If clsOstc.OstcFirmware IsNot Nothing Then
            ' Minor is padded to two digits: Major 1, Minor 5 gives "1.05".
            Stack.Children.Add(AddItem("Firmware Version", clsOstc.OstcFirmware.Major.ToString & "." & clsOstc.OstcFirmware.Minor.ToString("00"), True, eFieldType.TextField))
        End If
        Stack.Children.Add(AddItem("Dive Count", clsOstc.OstcDiveCount, True, eFieldType.TextField))
        ' The voltage row is added only when a positive voltage was read.
        If clsOstc.OstcVoltage > 0 Then Stack.Children.Add(AddItem("Voltage", Math.Round(clsOstc.OstcVoltage, 2).ToString & " V", True, eFieldType.TextField))
        ' The stored date format is used directly as an index into this list. These exact strings
        ' are also matched in WriteSettings to map the choice back.
        Dim myList() As String = {"MM/DD/YY", "DD/MM/YY", "YY/MM/DD"}
        Try
            ' An out-of-range stored value throws on the index and lands in the Catch, which shows
            ' the first entry instead. The Name "OstcDateFormat" is how WriteSettings finds the
            ' row.
            Stack.Children.Add(AddItem("Date Format", myList(clsOstc.OstcDateFormat), False, eFieldType.ListField, "Select the Date format for all outputs", "MM/DD/YY", "OstcDateFormat", myList))
        Catch ex As Exception
            Stack.Children.Add(AddItem("Date Format", "MM/DD/YY", False, eFieldType.ListField, "Select the Date format for all outputs", "MM/DD/YY", "OstcDateFormat", myList))
        End Try
        ' Same index mapping for the deco type. The strings must stay identical to those tested in
        ' WriteSettings.
        myList = {"ZH-L16 OC", "Gauge", "ZH-L16 CC", "Apnoe", "ZH-L16 GF OC", "ZH-L16 GF CC"}
        Try
            Stack.Children.Add(AddItem("Decotype", myList(clsOstc.OstcDecoType), False, eFieldType.ListField, "Select the deco type the OSTC should use (Default = ZH-L16 OC)", "ZH-L16 OC", "OstcDecoType", myList))
        Catch ex As Exception
            Stack.Children.Add(AddItem("Decotype", "ZH-L16 OC", False, eFieldType.ListField, "Select the deco type the OSTC should use (Default = ZH-L16 OC)", "ZH-L16 OC", "OstcDecoType", myList))
        End Try
        Stack.Children.Add(AddItem("Display Custom Text", clsOstc.OstcCustomTextEnabled, False, eFieldType.BooleanField, "Display custom text in surface mode", False, "OstcCustomTextEnabled"))
        Stack.Children.Add(AddItem("Custom Text", clsOstc.OstcCustomText, False, eFieldType.TextField, "The text which should be displayed in surface mode (max. 24 characters)", "", "OstcCustomText"))
        ' Reaches the TextBox of the row just added, which is child 1 as built by AddItem, and
        ' caps it at 24 characters.
        CType(CType(Stack.Children(Stack.Children.Count - 1), Grid).Children(1), TextBox).MaxLength = 24
        Stack.Children.Add(AddItem("Debug Mode", clsOstc.OstcDebugMode, False, eFieldType.BooleanField, "Enable/Disable debug mode", False, "OstcDebugMode"))
        Stack.Children.Add(AddItem("Dim OLED", clsOstc.OstcDimOLED, False, eFieldType.BooleanField, "Dim Display in Divemode", False, "OstcDimOLED"))
        Stack.Children.Add(AddItem("Use O2 Sensor", clsOstc.OstcUseO2Sensor, False, eFieldType.BooleanField, "Use O2 Sensor Module in CC Modes", False, "OstcUseO2Sensor"))
        ' Salinity is stored as 100 to 104, so the list index is the value minus 100. For example,
        ' 102 shows "1.02 kg/l". Any other value throws and the Catch falls back to 1.00.
        myList = {"1.00 kg/l", "1.01 kg/l", "1.02 kg/l", "1.03 kg/l", "1.04 kg/l"}
        Try
            Stack.Children.Add(AddItem("Salinity Setting", myList(clsOstc.OstcSalinitySetting - 100), False, eFieldType.ListField, "Select the salinity setting the OSTC should use (Default = 1.00 kg/l)", "1.00 kg/l", "OstcSalinitySetting", myList))
        Catch ex As Exception
            Stack.Children.Add(AddItem("Salinity Setting", "1.00 kg/l", False, eFieldType.ListField, "Select the salinity setting the OSTC should use (Default = 1.00 kg/l)", "1.00 kg/l", "OstcSalinitySetting", myList))
        End Try

        Expander.Content = Stack
        stkMain.Children.Add(Expander)

        Expander = New Expander
        Expander.Name = "ExpCfnI"
        Expander.Header = "Custom Functions I"
        Expander.Style = Resources("ExpanderStyle")
        Stack = New StackPanel
        Stack.Style = Resources("StackStyle")
        Dim Value As String
        ' Count is the number of entries whose set value differs from the default. It is appended
        ' to the header, as in "Custom Functions I [3]".
        Dim Count As Integer = 0
        For I As Integer = 0 To 31
            ' The tooltip text is the localized description plus the default. Row_GotFocus later
            ' shows it in lblDescription.
            Value = clsOstc.GetCFDescription(I, lngDLL.SelectedLanguage) & " (Default = " & clsOstc.OstcCustomFunction(I, OSTC.eCFType.DevaultValue) & ")"
            ' Cfn rows have no Name. WriteSettings reads them back as children 0 to 31 of this
            ' stack, so this loop order is what ties the UI to the device indices.
            Stack.Children.Add(AddItem("Cfn " & I.ToString, clsOstc.OstcCustomFunction(I, OSTC.eCFType.SetValue), False, eFieldType.TextField, Value, clsOstc.OstcCustomFunction(I, OSTC.eCFType.DevaultValue)))
            If clsOstc.OstcCustomFunction(I, OSTC.eCFType.DevaultValue) <> clsOstc.OstcCustomFunction(I, OSTC.eCFType.SetValue) Then Count += 1
        Next I
        If Count > 0 Then Expander.Header &= " [" & Count.ToString & "]"

        Expander.Content = Stack
        stkMain.Children.Add(Expander)

        ' The second block is shown only when its first entry has a nonzero default. Otherwise no
        ' ExpCfnII expander exists in stkMain.
        If clsOstc.OstcCustomFunction2(0, OSTC.eCFType.DevaultValue) <> 0 Then
            Expander = New Expander
            Expander.Name = "ExpCfnII"
            Expander.Header = "Custom Functions II"
            Expander.Style = Resources("ExpanderStyle")
            Stack = New StackPanel
            Stack.Style = Resources("StackStyle")
            Count = 0
            For I As Integer = 0 To 31
                ' Descriptions are numbered 32 to 63, but OstcCustomFunction2 is indexed 0 to 31.
                ' Labels therefore use I + 32 while data access uses I.
                Value = clsOstc.GetCFDescription(I + 32, lngDLL.SelectedLanguage) & " (Default = " & clsOstc.OstcCustomFunction2(I, OSTC.eCFType.DevaultValue) & ")"
                ' On Mk2 devices, Cfn 34 to 37 (I = 2 to 5) hold a color packed into one byte and
                ' get a color picker. WriteSettings applies the same test to decide whether to
                ' read a picker or a TextBox.
                If clsOstc.IsMk2() AndAlso I + 32 >= 34 AndAlso I + 32 <= 37 Then
                    Stack.Children.Add(AddItem("Cfn " & (I + 32).ToString, ColorFromDrawingColor(Converter.Binary.ByteToArgbColor(clsOstc.OstcCustomFunction2(I, OSTC.eCFType.SetValue))), False, eFieldType.ColorField, Value, ColorFromDrawingColor(Converter.Binary.ByteToArgbColor(clsOstc.OstcCustomFunction2(I, OSTC.eCFType.DevaultValue)))))
                Else
                    Stack.Children.Add(AddItem("Cfn " & (I + 32).ToString, clsOstc.OstcCustomFunction2(I, OSTC.eCFType.SetValue), False, eFieldType.TextField, Value, clsOstc.OstcCustomFunction2(I, OSTC.eCFType.DevaultValue)))
                End If
                If clsOstc.OstcCustomFunction2(I, OSTC.eCFType.DevaultValue) <> clsOstc.OstcCustomFunction2(I, OSTC.eCFType.SetValue) Then Count += 1
            Next I
            If Count > 0 Then Expander.Header = Expander.Header & " [" & Count.ToString & "]"

            Expander.Content = Stack
            stkMain.Children.Add(Expander)
        End If

        ' The third block follows the same rules as the second, with descriptions numbered 64 to
        ' 95.
        If clsOstc.OstcCustomFunction3(0, OSTC.eCFType.DevaultValue) <> 0 Then
            Expander = New Expander
            Expander.Name = "ExpCfnIII"
            Expander.Header = "Custom Functions III"
            Expander.Style = Resources("ExpanderStyle")
            Stack = New StackPanel
            Stack.Style = Resources("StackStyle")
            Count = 0
            For I As Integer = 0 To 31
                Value = clsOstc.GetCFDescription(I + 64, lngDLL.SelectedLanguage) & " (Default = " & clsOstc.OstcCustomFunction3(I, OSTC.eCFType.DevaultValue) & ")"
                ' On Mk2 devices only Cfn 64 (I = 0) in this block is a color.
                If clsOstc.IsMk2() AndAlso I + 64 = 64 Then
                    Stack.Children.Add(AddItem("Cfn " & (I + 64).ToString, ColorFromDrawingColor(Converter.Binary.ByteToArgbColor(clsOstc.OstcCustomFunction3(I, OSTC.eCFType.SetValue))), False, eFieldType.ColorField, Value, ColorFromDrawingColor(Converter.Binary.ByteToArgbColor(clsOstc.OstcCustomFunction3(I, OSTC.eCFType.DevaultValue)))))
                Else
                    Stack.Children.Add(AddItem("Cfn " & (I + 64).ToString, clsOstc.OstcCustomFunction3(I, OSTC.eCFType.SetValue), False, eFieldType.TextField, Value, clsOstc.OstcCustomFunction3(I, OSTC.eCFType.DevaultValue)))
                End If
                If clsOstc.OstcCustomFunction3(I, OSTC.eCFType.DevaultValue) <> clsOstc.OstcCustomFunction3(I, OSTC.eCFType.SetValue) Then Count += 1
            Next I
            If Count > 0 Then Expander.Header = Expander.Header & " [" & Count.ToString & "]"

            Expander.Content = Stack
            stkMain.Children.Add(Expander)
        End If

        Expander = New Expander
        Expander.Name = "ExpGas"
        Expander.Header = "Gas Setup"
        Expander.Style = Resources("ExpanderStyle")
        Stack = New StackPanel
        Stack.Style = Resources("StackStyle")

        ' The value goes through CInt so it equals one of the Integer items and SelectedItem can
        ' match it. This row is child 0 of the gas stack, ahead of the six gas expanders.
        Stack.Children.Add(AddItem("First Gas", CInt(clsOstc.OstcFirstGas), False, eFieldType.ListField, "Select the gas which should be used at the beginning of a dive (Default = 1)", 1, "OstcFirstGas", {1, 2, 3, 4, 5}))

        ' Each of the six gases gets a nested expander at Stack.Children(GasNr + 1). Its Tag holds
        ' the gas number that RefreshExpanderGas uses to rebuild the header.
        For GasNr As Integer = 0 To 5
            Dim ExpGas As New Expander
            ExpGas.Tag = GasNr
            ExpGas.Name = "ExpGas" & GasNr.ToString
            ExpGas.Style = Resources("ExpanderStyle")
            ' The header summarizes the current values, for example "Gas 1 [O2=21%; He=0%; Active;
            ' Change in=0m]". RefreshExpanderGas reproduces this format on edits.
            ExpGas.Header = "Gas " & (GasNr + 1).ToString & " [O2=" & clsOstc(GasNr, OSTC.eGas.O2SetValue) & "%; He=" & clsOstc(GasNr, OSTC.eGas.HESetValue) & "%"

            Dim StackGas As New StackPanel
            StackGas.Style = Resources("StackStyle")
            ' O2 is row 0 and He is row 1 of every gas. WriteSettings and RefreshExpanderGas
            ' address them by these indices.
            StackGas.Children.Add(AddItem("O2", clsOstc(GasNr, OSTC.eGas.O2SetValue), False, eFieldType.TextField, "Default = " & clsOstc(GasNr, OSTC.eGas.O2DefaultValue), clsOstc(GasNr, OSTC.eGas.O2DefaultValue)))
            StackGas.Children.Add(AddItem("He", clsOstc(GasNr, OSTC.eGas.HESetValue), False, eFieldType.TextField, "Default = " & clsOstc(GasNr, OSTC.eGas.HEDefaultValue), clsOstc(GasNr, OSTC.eGas.HEDefaultValue)))
            Value = "Default: O2 = " & clsOstc(GasNr, OSTC.eGas.O2DefaultValue) & "%; He = " & clsOstc(GasNr, OSTC.eGas.HEDefaultValue) & "%"
            ' Only gases 0 to 4 carry the active flag (row 2) and change depth (row 3). The sixth
            ' gas has just O2 and He.
            If GasNr < 5 Then
                ' The stored flag is turned into a Boolean for the checkbox. WriteSettings
                ' converts it back with ToBooleanInt.
                StackGas.Children.Add(AddItem("Active Gas", Converter.Format.ToBoolean(clsOstc(GasNr, OSTC.eGas.Active)), False, eFieldType.BooleanField, "Default = Yes", True))
                StackGas.Children.Add(AddItem("Change in", clsOstc(GasNr, OSTC.eGas.ChangeDepth), False, eFieldType.TextField, "Depth in m (Default = 0)", 0))
                Value &= vbNewLine & "Active Gas = Yes; Change in = 0"
                ' The header treats a stored flag of exactly 1 as Active and anything else as
                ' Inactive.
                ExpGas.Header &= "; " & IIf(clsOstc(GasNr, OSTC.eGas.Active) = 1, "Active", "Inactive") & "; Change in=" & clsOstc(GasNr, OSTC.eGas.ChangeDepth) & "m"
            End If
            ExpGas.Header &= "]"

            ExpGas.Content = StackGas
            Stack.Children.Add(ExpGas)
        Next

        Expander.Content = Stack
        stkMain.Children.Add(Expander)

        Expander = New Expander
        Expander.Name = "ExpHistory"
        Expander.Header = "History"
        Expander.Style = Resources("ExpanderStyle")
        Stack = New StackPanel
        Stack.Style = Resources("StackStyle")

        ' Voltage is rounded to two decimals, so 3.9876 shows "3.99 V".
        Stack.Children.Add(AddItem("Min Voltage", Math.Round(clsOstc.OstcVoltageMin, 2).ToString & " V", True, eFieldType.TextField, "Lowest battery voltage"))
        ' Dates with a year of 2000 or earlier are shown as an empty string instead of a date.
        If clsOstc.OstcVoltageMinDate.Year > 2000 Then
            Value = clsOstc.OstcVoltageMinDate.ToShortDateString
        Else
            Value = ""
        End If
        Stack.Children.Add(AddItem("Min Voltage Date", Value, True, eFieldType.TextField, "Lowest battery voltage (Date)"))
        Stack.Children.Add(AddItem("Min Voltage Temp.", clsOstc.OstcVoltageMinTemp & " °C", True, eFieldType.TextField, "Lowest battery voltage (Temperature)"))
        If clsOstc.OstcLastCharge.Year > 2000 Then
            Value = clsOstc.OstcLastCharge.ToShortDateString
        Else
            Value = ""
        End If
        Stack.Children.Add(AddItem("Last Charge", Value, True, eFieldType.TextField, "Last complete charge"))
        Stack.Children.Add(AddItem("Charge Cycles", clsOstc.OstcChargeCycles, True, eFieldType.TextField, "Total charge cycles"))
        Stack.Children.Add(AddItem("Full Charge Cycles", clsOstc.OstcChargeCyclesComplete, True, eFieldType.TextField, "Total complete charge cycles"))

        Stack.Children.Add(AddItem("Min Temperature", clsOstc.OstcTempMin & " °C", True, eFieldType.TextField, "Lowest temperature"))
        If clsOstc.OstcTempMinDate.Year > 2000 Then
            Value = clsOstc.OstcTempMinDate.ToShortDateString
        Else
            Value = ""
        End If
        Stack.Children.Add(AddItem("Min Temp. Date", Value, True, eFieldType.TextField, "Lowest temperature (Date)"))
        Stack.Children.Add(AddItem("Max Temperature", clsOstc.OstcTempMax & " °C", True, eFieldType.TextField, "Highest temperature"))
        If clsOstc.OstcTempMaxDate.Year > 2000 Then
            Value = clsOstc.OstcTempMaxDate.ToShortDateString
        Else
            Value = ""
        End If
        Stack.Children.Add(AddItem("Max Temp. Date", Value, True, eFieldType.TextField, "Highest temperature (Date)"))

        Expander.Content = Stack
        stkMain.Children.Add(Expander)

        Expander = New Expander
        Expander.Name = "ExpPPO2"
        Expander.Header = "ppO2 Setup"
        Expander.Style = Resources("ExpanderStyle")
        Stack = New StackPanel
        Stack.Style = Resources("StackStyle")
        For I As Integer = 0 To 2
            ' OstcMix holds ppO2 in hundredths of a bar, so 120 shows as 1.2. WriteSettings
            ' multiplies by 100 on the way back.
            Stack.Children.Add(AddItem("Mix " & (I + 1).ToString, CSng(clsOstc.OstcMix(I, 0) / 100), False, eFieldType.TextField, "Constant ppO2 in bar (Default = 1)", 1.0F))
        Next I
        Expander.Content = Stack
        stkMain.Children.Add(Expander)

        ' The freshly built UI matches the device, so no block is pending. Row_Changed did run
        ' during construction, but it exited early because each editor had no parent Grid yet.
        CF1Changed = False
        CF2Changed = False
        CF3Changed = False

        ' Re-enables what tbbRead disabled and clears the wait cursor. tbbWrite stays as it was
        ' until the next edit.
        tbbSave.IsEnabled = True
        tbbPrint.IsEnabled = True
        tbbCopy.IsEnabled = True
        brdToolbar.IsEnabled = True
        stkMain.IsEnabled = True
        Cursor = Nothing
    End Sub

    ''' <summary>
    ''' Sends at most one changed block per call, in priority I, then II, then III. Control values
    ''' are copied into clsOstc first, then the matching WriteEEPROM call is made. The WriteComplete
    ''' handler calls this again for any block still pending.
    ''' </summary>
    Private Sub WriteSettings()
        ' The UI is locked and the watchdog started before any value is copied. A stalled transfer
        ' therefore still ends in WriteComplete after one second without progress.
        If CF1Changed OrElse CF2Changed OrElse CF3Changed Then
            WriteTimer.Interval = 1000
            WriteTimer.Start()
            tbbWrite.IsEnabled = False
            brdToolbar.IsEnabled = False
            stkMain.IsEnabled = False
            Cursor = Cursors.Wait
        End If

        If CF1Changed Then
            Dim Exp As Expander
            Dim Stack As StackPanel
            Dim Grid As Grid
            Dim Box As TextBox

            Exp = GetExp(stkMain, "ExpInfo")
            Stack = CType(Exp.Content, StackPanel)
            ' Every child of the ExpInfo stack is a Grid from AddItem, so the For Each cast holds.
            ' The checks below pick rows by the Name given in ReadSettings.
            For Each Grid In Stack.Children
                If Grid.Name = "OstcDateFormat" Then
                    Dim Selected As Object = CType(Grid.Children(1), ComboBox).SelectedValue
                    ' The selected text is compared with the strings used in ReadSettings.
                    ' Anything unmatched falls back to MM_DD_YY.
                    If Selected = "MM/DD/YY" Then
                        clsOstc.OstcDateFormat = OSTC.eDateFormat.MM_DD_YY
                    ElseIf Selected = "DD/MM/YY" Then
                        clsOstc.OstcDateFormat = OSTC.eDateFormat.DD_MM_YY
                    ElseIf Selected = "YY/MM/DD" Then
                        clsOstc.OstcDateFormat = OSTC.eDateFormat.YY_MM_DD
                    Else
                        clsOstc.OstcDateFormat = OSTC.eDateFormat.MM_DD_YY
                    End If
                End If
                If Grid.Name = "OstcDecoType" Then
                    Dim Selected As Object = CType(Grid.Children(1), ComboBox).SelectedValue
                    ' Any text not matched below falls back to ZH_L16_OC, as the Else branch
                    ' shows.
                    If Selected = "Gauge" Then
                        clsOstc.OstcDecoType = OSTC.eDecoType.Gauge
                    ElseIf Selected = "ZH-L16 CC" Then
                        clsOstc.OstcDecoType = OSTC.eDecoType.ZH_L16_CC
                    ElseIf Selected = "Apnoe" Then
                        clsOstc.OstcDecoType = OSTC.eDecoType.Apnoe
                    ElseIf Selected = "ZH-L16 GF OC" Then
                        clsOstc.OstcDecoType = OSTC.eDecoType.L16_GF_OC
                    ElseIf Selected = "ZH-L16 GF CC" Then
                        clsOstc.OstcDecoType = OSTC.eDecoType.L16_GF_CC
                    Else
                        clsOstc.OstcDecoType = OSTC.eDecoType.ZH_L16_OC
                    End If
                End If
                ' IsChecked is a nullable Boolean converted to the property's type on assignment.
                If Grid.Name = "OstcCustomTextEnabled" Then clsOstc.OstcCustomTextEnabled = CType(Grid.Children(1), CheckBox).IsChecked
                If Grid.Name = "OstcCustomText" Then clsOstc.OstcCustomText = CType(Grid.Children(1), TextBox).Text
                If Grid.Name = "OstcDebugMode" Then clsOstc.OstcDebugMode = CType(Grid.Children(1), CheckBox).IsChecked
                If Grid.Name = "OstcDimOLED" Then clsOstc.OstcDimOLED = CType(Grid.Children(1), CheckBox).IsChecked
                If Grid.Name = "OstcUseO2Sensor" Then clsOstc.OstcUseO2Sensor = CType(Grid.Children(1), CheckBox).IsChecked
                If Grid.Name = "OstcSalinitySetting" Then
                    Dim Selected As Object = CType(Grid.Children(1), ComboBox).SelectedValue
                    ' The selected text maps back to the enum, mirroring the index minus 100
                    ' mapping in ReadSettings.
                    If Selected = "1.01 kg/l" Then
                        clsOstc.OstcSalinitySetting = OSTC.eSalinitySetting.Salinity101
                    ElseIf Selected = "1.02 kg/l" Then
                        clsOstc.OstcSalinitySetting = OSTC.eSalinitySetting.Salinity102
                    ElseIf Selected = "1.03 kg/l" Then
                        clsOstc.OstcSalinitySetting = OSTC.eSalinitySetting.Salinity103
                    ElseIf Selected = "1.04 kg/l" Then
                        clsOstc.OstcSalinitySetting = OSTC.eSalinitySetting.Salinity104
                    Else
                        clsOstc.OstcSalinitySetting = OSTC.eSalinitySetting.Salinity100
                    End If
                End If
            Next

            Exp = GetExp(stkMain, "ExpCfnI")
            Stack = CType(Exp.Content, StackPanel)

            For I As Integer = 0 To 31
                Box = CType(CType(Stack.Children(I), Grid).Children(1), TextBox)
                ' Non-numeric text is skipped, so that entry keeps whatever value clsOstc already
                ' held.
                If IsNumeric(Box.Text) Then clsOstc.OstcCustomFunction(I, OSTC.eCFType.SetValue) = CInt(Box.Text)
            Next I

            Exp = GetExp(stkMain, "ExpGas")
            Stack = CType(Exp.Content, StackPanel)

            ' The selected item (1 to 5) becomes the first gas number.
            clsOstc.OstcFirstGas = CByte(CType(CType(Stack.Children(0), Grid).Children(1), ComboBox).SelectedValue)

            For GasNr = 0 To 5
                ' Gas rows are read by position: 0 is O2, 1 is He, 2 is Active and 3 is the change
                ' depth, as laid out in ReadSettings.
                Box = CType(GetRow(CType(Stack.Children(GasNr + 1), Expander), 0).Children(1), TextBox)
                If IsNumeric(Box.Text) Then clsOstc(GasNr, OSTC.eGas.O2SetValue) = CInt(Box.Text)
                Box = CType(GetRow(CType(Stack.Children(GasNr + 1), Expander), 1).Children(1), TextBox)
                If IsNumeric(Box.Text) Then clsOstc(GasNr, OSTC.eGas.HESetValue) = CInt(Box.Text)
                If GasNr < 5 Then
                    clsOstc(GasNr, OSTC.eGas.Active) = Converter.Format.ToBooleanInt(CType(GetRow(CType(Stack.Children(GasNr + 1), Expander), 2).Children(1), CheckBox).IsChecked)
                    Box = CType(GetRow(CType(Stack.Children(GasNr + 1), Expander), 3).Children(1), TextBox)
                    If IsNumeric(Box.Text) Then
                        clsOstc(GasNr, OSTC.eGas.ChangeDepth) = CInt(Box.Text)
                    End If
                End If
            Next
            Exp = GetExp(stkMain, "ExpPPO2")
            Stack = CType(Exp.Content, StackPanel)
            For I As Integer = 0 To 2
                Box = CType(CType(Stack.Children(I), Grid).Children(1), TextBox)
                ' Text "1.3" becomes 130, the hundredths-of-a-bar form that ReadSettings divided
                ' by 100.
                If IsNumeric(Box.Text) Then clsOstc.OstcMix(I, 0) = CSng(Box.Text) * 100
            Next I

            ' Progress runs from 0 to 252. WriteOSTCStatus moves it as WriteStatus reports counts
            ' and ignores counts above the maximum.
            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = 252
            ProgressBar1.Value = 0
            ProgressBar1.Visibility = Visibility.Visible
            ' The progress bar replaces the description label for the duration of the write.
            ' WriteComplete swaps them back.
            lblDescription.Visibility = Visibility.Collapsed

            ' Completion arrives through clsOstc_WriteComplete, which clears CF1Changed when the
            ' reported block is 1.
            clsOstc.WriteEEPROM()

        ElseIf Not CF1Changed AndAlso CF2Changed Then
            Dim Exp As Expander = GetExp(stkMain, "ExpCfnII")
            Dim Stack As StackPanel = CType(Exp.Content, StackPanel)

            Dim Box As TextBox
            Dim Cp As PopupColorEdit

            For I As Integer = 0 To 31
                ' Uses the same Mk2 color test as ReadSettings. The picker's color is packed back
                ' into one byte by ArgbColorTo8Bit.
                If clsOstc.IsMk2() AndAlso I + 32 >= 34 AndAlso I + 32 <= 37 Then
                    Cp = CType(CType(Stack.Children(I), Grid).Children(1), PopupColorEdit)
                    clsOstc.OstcCustomFunction2(I, OSTC.eCFType.SetValue) = Converter.Binary.ArgbColorTo8Bit(ColorToDrawingColor(Cp.EditValue))
                Else
                    Box = CType(CType(Stack.Children(I), Grid).Children(1), TextBox)
                    If IsNumeric(Box.Text) Then clsOstc.OstcCustomFunction2(I, OSTC.eCFType.SetValue) = CInt(Box.Text)
                End If
            Next I

            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = 252
            ProgressBar1.Value = 0
            ProgressBar1.Visibility = Visibility.Visible
            lblDescription.Visibility = Visibility.Collapsed

            clsOstc.WriteEEPROM2()

        ElseIf Not CF1Changed AndAlso Not CF2Changed AndAlso CF3Changed Then
            Dim Exp As Expander = GetExp(stkMain, "ExpCfnIII")
            Dim Stack As StackPanel = CType(Exp.Content, StackPanel)

            Dim Box As TextBox
            Dim Cp As PopupColorEdit

            For I As Integer = 0 To 31
                ' On Mk2 devices Cfn 64 (I = 0) is read from a color picker instead of a TextBox.
                If clsOstc.IsMk2() AndAlso I + 64 = 64 Then
                    Cp = CType(CType(Stack.Children(I), Grid).Children(1), PopupColorEdit)
                    clsOstc.OstcCustomFunction3(I, OSTC.eCFType.SetValue) = Converter.Binary.ArgbColorTo8Bit(ColorToDrawingColor(Cp.EditValue))
                Else
                    Box = CType(CType(Stack.Children(I), Grid).Children(1), TextBox)
                    If IsNumeric(Box.Text) Then clsOstc.OstcCustomFunction3(I, OSTC.eCFType.SetValue) = CInt(Box.Text)
                End If
            Next I

            ProgressBar1.Minimum = 0
            ProgressBar1.Maximum = 252
            ProgressBar1.Value = 0
            ProgressBar1.Visibility = Visibility.Visible
            lblDescription.Visibility = Visibility.Collapsed

            clsOstc.WriteEEPROM3()
        End If
    End Sub

    ''' <summary>
    ''' Each progress report restarts the watchdog. The timer therefore fires only after a whole
    ''' interval passes with no report.
    ''' </summary>
    Private Sub WriteOSTCStatus(ByVal ByteCount As Integer)
        If ByteCount <= ProgressBar1.Maximum Then
            ProgressBar1.Value = ByteCount
            WriteTimer.Stop()
            WriteTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Shared end state for a finished write and for a watchdog timeout. It stops the timer, hides
    ''' progress and unlocks the panel and toolbar.
    ''' </summary>
    Private Sub WriteComplete()
        WriteTimer.Stop()

        ProgressBar1.Value = 0
        ProgressBar1.Visibility = Visibility.Collapsed
        lblDescription.Visibility = Visibility.Visible

        stkMain.IsEnabled = True
        brdToolbar.IsEnabled = True
        Cursor = Nothing
    End Sub

    ''' <summary>
    ''' Recomputes the "[n]" suffix from the label weights, since a bold label marks a non-default
    ''' row. The expander Name selects the base header text.
    ''' </summary>
    Private Sub RefreshExpanderCfn(ByVal Exp As Expander)
        Dim Count As Integer = 0
        Dim Stack As StackPanel = CType(Exp.Content, StackPanel)
        For Each Grid As Grid In Stack.Children
            If CType(Grid.Children(0), TextBlock).FontWeight = FontWeights.Bold Then Count += 1
        Next

        Select Case Exp.Name
            Case "ExpCfnI"
                Exp.Header = "Custom Functions I"
                If Count > 0 Then Exp.Header &= " [" & Count.ToString & "]"
            Case "ExpCfnII"
                Exp.Header = "Custom Functions II"
                If Count > 0 Then Exp.Header &= " [" & Count.ToString & "]"
            Case "ExpCfnIII"
                Exp.Header = "Custom Functions III"
                If Count > 0 Then Exp.Header &= " [" & Count.ToString & "]"
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds a gas header from the editors' current text rather than from clsOstc, so it tracks
    ''' unsaved edits. The format matches the one used in ReadSettings.
    ''' </summary>
    Private Sub RefreshExpanderGas(ByVal Exp As Expander)
        Dim Header As String = "Gas " & (CInt(Exp.Tag) + 1).ToString & " [O2=" & CType(GetRow(Exp, 0).Children(1), TextBox).Text & "%; He=" & CType(GetRow(Exp, 1).Children(1), TextBox).Text & "%"

        ' Tag 5 is the sixth gas, which has no Active or change-depth rows, so nothing is
        ' appended.
        If CInt(Exp.Tag) < 5 Then
            Header &= "; " & IIf(CType(GetRow(Exp, 2).Children(1), CheckBox).IsChecked.Value, "Active", "Inactive") & "; Change in=" & CType(GetRow(Exp, 3).Children(1), TextBox).Text & "m"
        End If

        Exp.Header = Header
    End Sub

    ''' <summary>
    ''' Builds one setting row: a 150-wide label column and an editor column. The editor is always
    ''' child 1, which Row_Changed, tbbReset, GetAllText and WriteSettings all rely on. Tag holds
    ''' the default, Name is the lookup key, and ToolTip holds the description.
    ''' </summary>
    Private Function AddItem(ByVal Label As String, ByVal Value As Object, Optional ByVal IsReadOnly As Boolean = False, Optional ByVal FieldType As eFieldType = eFieldType.TextField, Optional ByVal Description As String = "", Optional ByVal DefaultValue As Object = Nothing, Optional ByVal Name As String = "", Optional ByVal Items As System.Collections.IEnumerable = Nothing) As Grid
        Dim NewCol As New Grid
        Dim Txt As New TextBlock

        NewCol.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(150)})
        NewCol.ColumnDefinitions.Add(New ColumnDefinition)
        NewCol.Margin = New Thickness(5, 2, 5, 0)
        NewCol.Background = Brushes.Transparent
        ' The default stored here is what Row_Changed compares against and what tbbReset restores.
        ' Nothing means the row has no default.
        NewCol.Tag = DefaultValue
        If Description <> "" Then NewCol.ToolTip = Description
        If Name <> "" Then NewCol.Name = Name

        ' Focus and mouse events on the row Grid drive the highlight, the description text and
        ' CurRow.
        AddHandler NewCol.GotFocus, AddressOf Row_GotFocus
        AddHandler NewCol.LostFocus, AddressOf Row_LostFocus
        AddHandler NewCol.MouseUp, AddressOf Row_MouseUp

        Txt.Text = Label
        Txt.VerticalAlignment = VerticalAlignment.Center
        Txt.Margin = New Thickness(4, 0, 0, 0)

        ' Late-bound comparison of two Objects. For example, a default of 21 against a value of 32
        ' gives a bold label marking a changed setting.
        If DefaultValue IsNot Nothing AndAlso DefaultValue <> Value Then
            Txt.FontWeight = FontWeights.Bold
        End If

        If DefaultValue IsNot Nothing Then
            ' The reset menu appears only on rows with a default. Row_GotFocus uses its presence
            ' to enable tbbReset.
            NewCol.ContextMenu = Resources("mnuReset")
        End If

        NewCol.Children.Add(Txt)

        Select Case FieldType
            Case eFieldType.TextField
                Dim Box As New TextBox

                ' The handler is attached before the text is set. That first TextChanged fires
                ' while the box has no parent, so Row_Changed returns at once.
                AddHandler Box.TextChanged, AddressOf Row_Changed

                Grid.SetColumn(Box, 1)
                Box.IsEnabled = Not IsReadOnly
                Box.Text = Value

                NewCol.Children.Add(Box)
            Case eFieldType.ListField
                Dim Combo As New ComboBox

                AddHandler Combo.SelectionChanged, AddressOf Row_Changed

                Grid.SetColumn(Combo, 1)
                Combo.IsEnabled = Not IsReadOnly
                Combo.IsEditable = False
                If Items IsNot Nothing Then Combo.ItemsSource = Items
                ' Selection works only if Value equals one of Items. ReadSettings passes a value
                ' taken from the same list.
                Combo.SelectedItem = Value

                NewCol.Children.Add(Combo)
            Case eFieldType.ListEditField
                Dim Combo As New ComboBox

                AddHandler Combo.SelectionChanged, AddressOf Row_Changed

                Grid.SetColumn(Combo, 1)
                Combo.IsEnabled = Not IsReadOnly
                Combo.IsEditable = True
                If Items IsNot Nothing Then Combo.ItemsSource = Items
                ' Editable combos take the value as text, so it need not be one of the items.
                Combo.Text = Value

                NewCol.Children.Add(Combo)
            Case eFieldType.BooleanField
                Dim Box As New CheckBox

                AddHandler Box.Checked, AddressOf Row_Changed
                AddHandler Box.Unchecked, AddressOf Row_Changed

                Grid.SetColumn(Box, 1)
                Box.IsEnabled = Not IsReadOnly
                ' Value is converted to the checkbox's nullable Boolean.
                Box.IsChecked = Value
                Box.Margin = New Thickness(0, 2, 0, 2)

                NewCol.Children.Add(Box)
            Case eFieldType.DateField
                Dim Box As New DateEdit()

                AddHandler Box.EditValueChanged, AddressOf Row_Changed
                Grid.SetColumn(Box, 1)
                Box.IsEnabled = Not IsReadOnly
                Box.EditValue = Value
                ' The "g" mask shows general date and time, and it doubles as the display format.
                Box.Mask = "g"
                Box.MaskUseAsDisplayFormat = True
                Box.ShowClearButton = False
                Box.AllowNullInput = False
                ThemeManager.SetTheme(Box, DevExpressTheme)

                NewCol.Children.Add(Box)
            Case eFieldType.ColorField
                Dim Box As New PopupColorEdit()

                AddHandler Box.EditValueChanged, AddressOf Row_Changed
                Grid.SetColumn(Box, 1)
                Box.IsEnabled = Not IsReadOnly
                Box.ShowDefaultColorButton = False
                Box.ShowMoreColorsButton = False
                ' Thirty-two columns lay the 256 palette colors out as an 8-row grid.
                Box.ColumnCount = 32
                Box.EditValue = Value
                Box.Palettes = ColorPal
                ThemeManager.SetTheme(Box, DevExpressTheme)

                NewCol.Children.Add(Box)
        End Select

        Return NewCol
    End Function

    ''' <summary>
    ''' Returns the row at a position inside an expander's stack. It throws if that child is not a
    ''' Grid, for example when the index points at a nested gas expander.
    ''' </summary>
    Private Function GetRow(ByVal Category As Expander, ByVal Index As Integer) As Grid
        Return CType(CType(Category.Content, StackPanel).Children(Index), Grid)
    End Function

    ''' <summary>
    ''' Returns the first row with the given Name, or Nothing if no row has it.
    ''' </summary>
    Private Function GetRow(ByVal Category As Expander, ByVal Name As String) As Grid
        Dim Stack As StackPanel = CType(Category.Content, StackPanel)

        For Each Col As Grid In Stack.Children
            If Col.Name = Name Then Return Col
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when the expander is absent, as ExpCfnII and ExpCfnIII are when ReadSettings
    ''' skipped them.
    ''' </summary>
    Private Function GetExp(ByVal Parent As StackPanel, ByVal Name As String) As Expander
        For Each Exp As Expander In Parent.Children
            If Exp.Name = Name Then Return Exp
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Offers one color for each byte value 0 to 255 through ByteToArgbColor. The picker therefore
    ''' only shows colors that a single byte produces.
    ''' </summary>
    Private Function GetColorPalette() As PaletteCollection
        Dim myList As New List(Of Color)

        For I As Integer = 0 To 255
            myList.Add(ColorFromDrawingColor(Converter.Binary.ByteToArgbColor(I)))
        Next

        Dim myPalette As New CustomPalette("8 Bit Colors", myList)
        Return New PaletteCollection("8 Bit Colors", myPalette)
    End Function

    ''' <summary>
    ''' Flattens the UI for save, print and copy. Each expander header takes its own line, followed
    ''' by one "label&lt;TAB&gt;value" line per row. Nested gas expanders contribute only their
    ''' header line. An empty panel yields "", which the callers treat as nothing to do.
    ''' </summary>
    Private Function GetAllText() As String
        Dim Result As String = ""

        If stkMain.Children.Count > 0 Then
            For Each myExp As Object In stkMain.Children
                If TypeOf myExp Is Expander Then
                    Result &= CType(myExp, Expander).Header & vbNewLine

                    For Each Block As Object In CType(CType(myExp, Expander).Content, StackPanel).Children
                        If TypeOf Block Is Grid Then
                            Dim myGrid As Grid = CType(Block, Grid)

                            Result &= CType(myGrid.Children(0), TextBlock).Text & vbTab
                            If TypeOf myGrid.Children(1) Is TextBox Then
                                Result &= CType(myGrid.Children(1), TextBox).Text
                            ElseIf TypeOf myGrid.Children(1) Is ComboBox Then
                                Result &= CType(myGrid.Children(1), ComboBox).SelectedValue
                            ElseIf TypeOf myGrid.Children(1) Is CheckBox Then
                                Result &= CType(myGrid.Children(1), CheckBox).IsChecked
                            ElseIf TypeOf myGrid.Children(1) Is IBaseEdit Then
                                Result &= CType(myGrid.Children(1), IBaseEdit).EditValue.ToString
                            End If
                        ElseIf TypeOf Block Is Expander Then
                            Result &= CType(Block, Expander).Header
                        End If

                        Result &= vbNewLine
                    Next
                End If
            Next

            ' TrimEnd with the CR and LF characters removes every trailing line break, not just
            ' the last one.
            Result = Result.TrimEnd(vbNewLine.ToCharArray)
        End If

        Return Result
    End Function

#End Region

#Region "OSTC Events"

    ''' <summary>
    ''' GotFocus is routed and bubbles up from the editor, so focusing any editor lands here on its
    ''' row.
    ''' </summary>
    Private Sub Row_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim Col As Grid = CType(sender, Grid)
        CurRow = Col
        ' The row's ToolTip text is copied into lblDescription while the row has focus.
        lblDescription.Text = Col.ToolTip
        ' The row is highlighted with the application's accent brush while it holds focus.
        Col.Background = CType(Application.Current.Resources("AccentBrushTransparent2"), Brush)
        If Col.ContextMenu IsNot Nothing Then
            ' Reset is offered only for rows with a context menu, which AddItem adds only when a
            ' default exists.
            tbbReset.IsEnabled = True
        Else
            tbbReset.IsEnabled = False
        End If
    End Sub

    Private Sub Row_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim Col As Grid = CType(sender, Grid)
        lblDescription.Text = ""
        Col.Background = Brushes.Transparent
        CurRow = Nothing
    End Sub

    ''' <summary>
    ''' A click anywhere on the row focuses its editor. Focus then bubbles back to Row_GotFocus.
    ''' </summary>
    Private Sub Row_MouseUp(sender As Object, e As Input.MouseButtonEventArgs)
        CType(sender, Grid).Children(1).Focus()
    End Sub

    ''' <summary>
    ''' Common change handler for every editor type. The editor's parent is its row Grid. Rows with
    ''' no parent (still under construction) or no default are ignored, so the changed flags are not
    ''' touched for them.
    ''' </summary>
    Private Sub Row_Changed(sender As Object, e As RoutedEventArgs)
        Dim Col As Grid = CType(CType(sender, FrameworkElement).Parent, Grid)
        Dim Value As Object = Nothing
        If Col Is Nothing OrElse Col.Tag Is Nothing Then Exit Sub
        If TypeOf sender Is TextBox Then
            Value = CType(sender, TextBox).Text
        ElseIf TypeOf sender Is ComboBox Then
            Value = CType(sender, ComboBox).SelectedValue
        ElseIf TypeOf sender Is CheckBox Then
            Value = CType(sender, CheckBox).IsChecked
        ElseIf TypeOf sender Is IBaseEdit Then
            Value = CType(sender, IBaseEdit).EditValue
        End If

        ' A numeric default paired with a non-numeric value, such as an empty box mid-edit, leaves
        ' the bold state and the flags unchanged.
        If IsNumeric(Col.Tag) AndAlso Not IsNumeric(Value) Then Exit Sub

        Try
            ' The late-bound comparison can throw for mismatched types. If it does, the label
            ' weight stays as it was.
            If Value = Col.Tag Then
                CType(Col.Children(0), TextBlock).FontWeight = FontWeights.Normal
            Else
                CType(Col.Children(0), TextBlock).FontWeight = FontWeights.Bold
            End If
        Catch ex As Exception

        End Try
        ' Cfn rows update their expander's "[n]" count.
        If CType(Col.Children(0), TextBlock).Text.StartsWith("Cfn") Then RefreshExpanderCfn(CType(CType(Col.Parent, StackPanel).Parent, Expander))
        ' Gas sub-expanders are named ExpGas0 to ExpGas5, but the first-gas row sits directly in
        ' "ExpGas", which matches the same prefix. Its Name excludes it, since that expander has
        ' no gas rows or Tag.
        If CType(CType(Col.Parent, StackPanel).Parent, Expander).Name.StartsWith("ExpGas") AndAlso Col.Name <> "OstcFirstGas" Then RefreshExpanderGas(CType(CType(Col.Parent, StackPanel).Parent, Expander))

        Dim Exp As Expander = CType(CType(Col.Parent, StackPanel).Parent, Expander)
        Select Case Exp.Name
            Case "ExpCfnII"
                CF2Changed = True
            Case "ExpCfnIII"
                CF3Changed = True
            Case Else
                CF1Changed = True
        End Select

        ' Enabled on any counted edit. WriteSettings disables it again when a write starts.
        tbbWrite.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Second step of a read. Once the fingerprint is in, the first EEPROM read starts, and it ends
    ''' in DownloadComplete or DownloadError.
    ''' </summary>
    Private Sub clsOstc_FingerPrintReceived() Handles clsOstc.FingerPrintReceived
        clsOstc.ReadEEPROM1()
    End Sub

    ''' <summary>
    ''' ReadSettings builds controls, so it must run on the UI thread. Dispatcher.Invoke waits until
    ''' it has finished.
    ''' </summary>
    Private Sub clsOstc_DownloadComplete() Handles clsOstc.DownloadComplete
        If Not Dispatcher.CheckAccess Then
            Dim d As New DelgLoadSettings(AddressOf ReadSettings)
            Dispatcher.Invoke(d)
        Else
            ReadSettings()
        End If
    End Sub

    ''' <summary>
    ''' Called off the UI thread, it re-invokes itself there and returns. Codes 1 to 3 get specific
    ''' text, and any other code shows "Error n". It unlocks the panel and toolbar before the
    ''' message box.
    ''' </summary>
    Private Sub clsOstc_DownloadError(ByVal ErrNr As Integer, ByVal ErrMsg As String) Handles clsOstc.DownloadError
        If Not Dispatcher.CheckAccess Then
            Dispatcher.Invoke(New Action(Sub() clsOstc_DownloadError(ErrNr, ErrMsg)))
            Exit Sub
        End If
        Dim Msg As String = "Error " & ErrNr.ToString
        Select Case ErrNr
            Case 1
                Msg = "Transfer interupted!"
            Case 2
                Msg = lngDLL.LoadText(20045, "OSTC")
            Case 3
                Msg = "COM port could not be opened!"
        End Select

        Cursor = Nothing
        brdToolbar.IsEnabled = True
        stkMain.IsEnabled = True

        MessageBox.Show(Msg, "OSTC Settings", MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    ''' <summary>
    ''' Forwards the reported count to WriteOSTCStatus on the UI thread, passed as a one-element
    ''' parameter array.
    ''' </summary>
    Private Sub clsOstc_WriteStatus(ByVal ByteCount As Integer) Handles clsOstc.WriteStatus
        Dim Param(0) As Object

        If Not Dispatcher.CheckAccess Then
            Param(0) = ByteCount
            Dim d As New DelgWriteOSTCStatus(AddressOf WriteOSTCStatus)
            Dispatcher.Invoke(d, Param)
        Else
            WriteOSTCStatus(ByteCount)
        End If
    End Sub

    Private Sub clsOstc_WriteComplete(ByVal EEPROM As Integer) Handles clsOstc.WriteComplete
        If EEPROM = 1 Then CF1Changed = False
        If EEPROM = 2 Then CF2Changed = False
        If EEPROM = 3 Then CF3Changed = False
        If CF2Changed OrElse CF3Changed Then
            ' The watchdog is stopped before the pause, so the 3-second sleep cannot end the
            ' write. The sleep blocks whichever thread raised the event.
            WriteTimer.Stop()
            System.Threading.Thread.Sleep(3000)
            If Not Dispatcher.CheckAccess Then
                Dim d As New DelgWriteEEPROM(AddressOf WriteSettings)
                Dispatcher.Invoke(d)
            Else
                WriteSettings()
            End If
        Else
            If Not Dispatcher.CheckAccess Then
                Dim d As New DelgWriteEEPROMComplete(AddressOf WriteComplete)
                Dispatcher.Invoke(d)
            Else
                WriteComplete()
            End If
        End If
    End Sub

#End Region

#Region "OSTC Timers"

    ''' <summary>
    ''' Reached only after a full interval passes with no WriteStatus report.
    ''' </summary>
    Private Sub WriteTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles WriteTimer.Tick
        WriteComplete()
    End Sub


#End Region

#Region "USB Events"

    ''' <summary>
    ''' Serial arrivals and removals rebuild the port list. Other device types are ignored.
    ''' </summary>
    Private Sub DeviceWatcher_DeviceArrived(sender As Object, e As DriveDetectorEventArgs) Handles DeviceWatcher.DeviceArrived
        If e.DeviceType = DriveDetectorEventArgs.eDeviceType.Serial Then LoadPorts()
    End Sub

    Private Sub DeviceWatcher_DeviceRemoved(sender As Object, e As DriveDetectorEventArgs) Handles DeviceWatcher.DeviceRemoved
        If e.DeviceType = DriveDetectorEventArgs.eDeviceType.Serial Then LoadPorts()
    End Sub

#End Region

#Region "Toolbar Events"

    ''' <summary>
    ''' Keeps clsOstc.PortName in step with the combo. Null selections, such as during Clear in
    ''' LoadPorts, are skipped.
    ''' </summary>
    Private Sub cmbPort_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cmbPort.SelectionChanged
        If cmbPort.SelectedItem IsNot Nothing AndAlso clsOstc IsNot Nothing Then
            clsOstc.PortName = CStr(cmbPort.SelectedItem)
        End If
    End Sub

    ''' <summary>
    ''' Starts the read chain with the UI locked. ReadSettings unlocks it on success and
    ''' clsOstc_DownloadError on failure.
    ''' </summary>
    Private Sub tbbRead_Click(sender As Object, e As RoutedEventArgs) Handles tbbRead.Click
        If cmbPort.SelectedItem Is Nothing Then Exit Sub

        Cursor = Cursors.Wait
        brdToolbar.IsEnabled = False
        stkMain.IsEnabled = False
        clsOstc.GetFingerPrint()
    End Sub

    ''' <summary>
    ''' Writes only the pending blocks. Nothing is sent unless an edit has set a changed flag.
    ''' </summary>
    Private Sub tbbWrite_Click(sender As Object, e As RoutedEventArgs) Handles tbbWrite.Click
        WriteSettings()
    End Sub

    ''' <summary>
    ''' Puts the row's default back into its editor. That raises Row_Changed, which sets the block
    ''' flag and refreshes the expander header. The label is then forced back to normal weight.
    ''' </summary>
    Private Sub tbbReset_Click(sender As Object, e As RoutedEventArgs) Handles tbbReset.Click
        If CurRow IsNot Nothing AndAlso CurRow.Tag IsNot Nothing Then
            Dim Box As Object = CurRow.Children(1)

            If TypeOf Box Is TextBox Then
                CType(Box, TextBox).Text = CurRow.Tag
            ElseIf TypeOf Box Is ComboBox Then
                CType(Box, ComboBox).SelectedValue = CurRow.Tag
            ElseIf TypeOf Box Is CheckBox Then
                CType(Box, CheckBox).IsChecked = CurRow.Tag
            ElseIf TypeOf Box Is IBaseEdit Then
                CType(Box, IBaseEdit).EditValue = CurRow.Tag
            End If

            CType(CurRow.Children(0), TextBlock).FontWeight = FontWeights.Normal
        End If
    End Sub

    ''' <summary>
    ''' Delegates to the toolbar reset, so the context menu acts on CurRow too.
    ''' </summary>
    Private Sub mnuReset_Click(sender As Object, e As RoutedEventArgs)
        tbbReset.PerformClick()
    End Sub

    ''' <summary>
    ''' Sends the current local time straight to the device, without locking the UI or waiting for a
    ''' reply.
    ''' </summary>
    Private Sub tbbTime_Click(sender As Object, e As RoutedEventArgs) Handles tbbTime.Click
        clsOstc.WriteDateTime(Date.Now)
    End Sub

    ''' <summary>
    ''' Saves the GetAllText output to a chosen .txt file. Nothing happens when there is no text or
    ''' the dialog is cancelled.
    ''' </summary>
    Private Sub tbbSave_Click(sender As Object, e As RoutedEventArgs) Handles tbbSave.Click
        Dim Right As String = GetAllText()
        If Right <> "" Then
            Dim mySave As New System.Windows.Forms.SaveFileDialog
            mySave.Filter = "Text (*.txt)|*.txt"
            mySave.FileName = "OSTC Settings"
            If mySave.ShowDialog = System.Windows.Forms.DialogResult.OK Then IO.File.WriteAllText(mySave.FileName, Right)
        End If
    End Sub

    ''' <summary>
    ''' Each line of GetAllText becomes a row split on the tab into Field and Value. Header lines
    ''' have no tab and so give a single cell.
    ''' </summary>
    Private Sub tbbPrint_Click(sender As Object, e As RoutedEventArgs) Handles tbbPrint.Click
        Dim Right As String = GetAllText()
        Dim mylist As New List(Of String())
        Dim myCol As New GridViewColumnCollection
        If Right <> "" Then
            For Each Line As String In Right.Split(New String() {vbNewLine}, StringSplitOptions.None)
                mylist.Add(Line.Split(vbTab))
            Next
            myCol.Add(New GridViewColumn With {.Header = "Field", .Width = 280})
            myCol.Add(New GridViewColumn With {.Header = "Value", .Width = 150})
            Print.ListView(mylist, myCol, "OSTC Settings")
        End If
    End Sub

    ''' <summary>
    ''' Copies the same text used for save and print to the clipboard.
    ''' </summary>
    Private Sub tbbCopy_Click(sender As Object, e As RoutedEventArgs) Handles tbbCopy.Click
        Dim Right As String = GetAllText()
        If Right <> "" Then My.Computer.Clipboard.SetText(Right)
    End Sub

#End Region

    ''' <summary>
    ''' Delegate types used to marshal device events onto the UI thread with Dispatcher.Invoke.
    ''' </summary>
    Public Delegate Sub DelgLoadSettings()
    Public Delegate Sub DelgWriteEEPROM()
    Public Delegate Sub DelgWriteEEPROMComplete()
    Public Delegate Sub DelgWriteOSTCStatus(ByVal ByteCount As Integer)

    ''' <summary>
    ''' Selects which editor AddItem creates in column 1 of a row.
    ''' </summary>
    Public Enum eFieldType
        TextField = 0
        ListField = 1
        ListEditField = 2
        BooleanField = 3
        DateField = 4
        ColorField = 5
    End Enum

End Class
End Namespace
