' Hosts three calculators in one window: a unit converter backed by a Units.mdb database, a Nitrox
' calculator and a SAC calculator, chosen through Display before the window loads. On load the
' captions are translated and either the unit converter or the shared Nitrox/SAC view is built.
' The navigation list then decides what is shown: in unit mode each entry reloads both unit
' combos, otherwise it swaps the Nitrox and SAC panels. Every edit to an input box or combo
' recalculates at once. The Common flags UnitFeet, UnitPsi and UnitCuft pick the labels and the
' conversions applied before calculating.
Imports Alrevo.Tools
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports Alrevo.Calculations
Imports Alrevo.Controls

Namespace Alrevo
Public Class frmCalculator

    ''' <summary>
    ''' Picks the calculator the window opens with; Nitrox and SAC share one view and differ only in
    ''' the navigation entry selected first.
    ''' </summary>
    Public Enum eDisplay
        UnitCalculator = 0
        NitroxCalculator = 1
        SACCalculator = 2
    End Enum

#Region "Member Variables"

    Private clsUnits As Calculations.UnitCalculator
    Private clsNitrox As Calculations.Nitrox
    ''' <summary>
    ''' Read by the Loaded handler, so Display must be set before the window is shown; changing it
    ''' later does not rebuild the view.
    ''' </summary>
    Private m_Display As eDisplay = eDisplay.SACCalculator
#End Region

#Region "Properties"

    Public Property Display() As eDisplay
        Get
            Return m_Display
        End Get
        Set(ByVal value As eDisplay)
            m_Display = value
        End Set
    End Property

#End Region

#Region "Form related Methods"

    Private Sub frmCalculator_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        Translate()

        If SystemTools.RunsOnWin10() Then
            ModifyFor10()
        End If

        ' The unit converter fills lstNav from the database, while the Nitrox and SAC modes share
        ' one fixed two-entry list.
        Select Case Me.m_Display

            Case eDisplay.UnitCalculator
                Me.panUnitCalc.Visibility = Windows.Visibility.Visible
                LoadUnitCalculator()

            Case eDisplay.NitroxCalculator, eDisplay.SACCalculator
                Me.panUnitCalc.Visibility = Windows.Visibility.Collapsed
                LoadCalculator()

        End Select

    End Sub

    ''' <summary>
    ''' Escape closes the window from any focused control, since KeyUp is handled on the window
    ''' itself.
    ''' </summary>
    Private Sub frmCalculator_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp

        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Loads captions by numeric text id from the language library; the mode-specific loaders set
    ''' the window Title afterwards.
    ''' </summary>
    Private Sub Translate()

        With Common.lngDLL

            Me.btnSwitch.Content = .LoadText(1203)
            Me.lblNitrox3.Text = .LoadText(1402)
            Me.lblSAC1.Text = .LoadText(1422)
            Me.lblSAC2.Text = .LoadText(1423)
            Me.lblSAC3.Text = .LoadText(1424)
            Me.lblSAC4.Text = .LoadText(1425)
            Me.lblSAC5.Text = .LoadText(1426)
            Me.lblSAC6.Text = .LoadText(18210)

        End With

    End Sub

    ''' <summary>
    ''' Shows the extra top border only when SystemTools reports Windows 10.
    ''' </summary>
    Private Sub ModifyFor10()

        Me.TopBorder.Visibility = Windows.Visibility.Visible

    End Sub

    Private Sub lstNav_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles lstNav.SelectionChanged

        ' Clearing or changing the list can raise this with no selection, so nothing is done until
        ' an item is selected.
        If Me.lstNav.SelectedItem Is Nothing = False Then

            Me.panContent.Header = DirectCast(Me.lstNav.SelectedItem, NavListBoxItem).Label

            Select Case Me.m_Display

                Case eDisplay.UnitCalculator

                    ' Clearing both combos raises their SelectionChanged with no selected item,
                    ' which their handlers skip.
                    Me.cmbUnits1.Items.Clear()
                    Me.cmbUnits2.Items.Clear()

                    ' The Tag holds the category key taken from UnitList in LoadUnitCalculator, so
                    ' the entries shown match the chosen category.
                    clsUnits.LoadUnitEntries(DirectCast(Me.lstNav.SelectedItem, NavListBoxItem).Tag.ToString())

                    For Each udt In clsUnits.UnitEntries
                        Me.cmbUnits1.Items.Add(udt)
                        Me.cmbUnits2.Items.Add(udt)
                    Next

                    ' Both sides start on the first entry; each assignment fires the combo handler
                    ' and recalculates.
                    Me.cmbUnits1.SelectedIndex = 0
                    Me.cmbUnits2.SelectedIndex = 0

                Case Else

                    ' Index 0 and 1 follow the order in which LoadCalculator adds the Nitrox and
                    ' SAC entries.
                    Select Case Me.lstNav.SelectedIndex

                        Case 0

                            Me.panNitroxCalc.Visibility = Windows.Visibility.Visible
                            Me.panSAC.Visibility = Windows.Visibility.Collapsed

                        Case 1

                            Me.panNitroxCalc.Visibility = Windows.Visibility.Collapsed
                            Me.panSAC.Visibility = Windows.Visibility.Visible

                    End Select

            End Select

        End If

    End Sub

#End Region

#Region "Unit Calculator Methods"

    ''' <summary>
    ''' Load the Unit Calculator into listbox and combos
    ''' </summary>
    Private Sub LoadUnitCalculator()

        ' Without the database clsUnits stays Nothing, and CalculateUnit then does nothing because
        ' of its null check.
        If IO.File.Exists(Common.AppPath & "Units.mdb") = True Then

            clsUnits = New Calculations.UnitCalculator(Common.AppPath & "Units.mdb", Common.lngDLL.SelectedLanguage)

            For Each de In clsUnits.UnitList
                ' Each key serves as the image file name and as the Tag later passed to
                ' LoadUnitEntries.
                Me.lstNav.Items.Add(New NavListBoxItem(SystemTools.GetImageFromResource("Calculations/Images/" & de.Key & ".png"), de.Value) With {.Tag = de.Key})
            Next

            ' Selecting the first entry fires lstNav_SelectionChanged, which fills the unit
            ' combos.
            Me.lstNav.SelectedIndex = 0

        Else

            MessageBox.Show("Units.mdb not found", Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)

        End If

        ' Eleven entries, 0 to 10, whose index is the number of decimal places CalculateUnit uses
        ' in its format string.
        For i As Integer = 0 To 10
            Me.cmbUnits3.Items.Add(Common.lngDLL.LoadText(1201) & " " & i.ToString())
        Next

        ' Index 3 gives three decimals by default.
        Me.cmbUnits3.SelectedIndex = 3

        'translation and icon
        With Common.lngDLL
            Me.Title = .LoadText(1200)
        End With

        Me.Icon = SystemTools.GetImageFromResource("/Images/Main/CalcTools16x16.png")

    End Sub

    ''' <summary>
    ''' Helper function for Unit conversion
    ''' </summary>
    Private Sub cmbUnits1_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbUnits1.SelectionChanged

        If Me.cmbUnits1.SelectedItem Is Nothing = False Then
            ' Shows the unit text of the chosen entry next to the box, then recalculates with the
            ' new source unit.
            Me.lblUnits1.Text = CType(Me.cmbUnits1.SelectedItem, Calculations.UnitCalculator.Unit).Unit
            CalculateUnit()
        End If

    End Sub

    ''' <summary>
    ''' Helper function for Unit conversion
    ''' </summary>
    Private Sub cmbUnits2_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbUnits2.SelectionChanged

        If Me.cmbUnits2.SelectedItem Is Nothing = False Then
            Me.lblUnits2.Text = CType(Me.cmbUnits2.SelectedItem, Calculations.UnitCalculator.Unit).Unit
            CalculateUnit()
        End If

    End Sub

    ''' <summary>
    ''' Helper function for Unit conversion
    ''' </summary>
    Private Sub cmbUnits3_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles cmbUnits3.SelectionChanged
        CalculateUnit()
    End Sub

    ''' <summary>
    ''' Helper function for Unit conversion
    ''' </summary>
    Private Sub txtUnits1_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtUnits1.TextChanged
        CalculateUnit()
    End Sub

    ''' <summary>
    ''' Swap metric and imperial
    ''' </summary>
    Private Sub btnSwitch_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSwitch.Click

        ' Each index assignment fires its combo handler, so the result is recomputed during the
        ' swap as well as once at the end.
        Dim i As Integer = Me.cmbUnits2.SelectedIndex
        Me.cmbUnits2.SelectedIndex = Me.cmbUnits1.SelectedIndex
        Me.cmbUnits1.SelectedIndex = i

        CalculateUnit()

    End Sub

    ''' <summary>
    ''' Core function, calculation from unit left is calculated with unit on the left side.
    ''' </summary>
    Private Sub CalculateUnit()

        ' Runs only with a loaded converter and a numeric input; otherwise txtUnits2 keeps its
        ' last value.
        If Me.clsUnits IsNot Nothing AndAlso IsNumeric(Me.txtUnits1.Text) = True Then

            Dim d As Double = Me.clsUnits.Calculate(DirectCast(Me.cmbUnits1.SelectedItem, Calculations.UnitCalculator.Unit), DirectCast(Me.cmbUnits2.SelectedItem, Calculations.UnitCalculator.Unit), CType(Me.txtUnits1.Text, Double))

            ' For example index 3 gives "F3", so a result of 2.54 shows as "2.540".
            Dim s As String = "F" & Me.cmbUnits3.SelectedIndex.ToString()

            Me.txtUnits2.Text = d.ToString(s)

        End If

    End Sub

#End Region

#Region "Nitrox/SAC Calculator Methods"

    Private Sub LoadCalculator()

        'add to NavListBox
        lstNav.Items.Clear()
        lstNav.Items.Add(New NavListBoxItem(SystemTools.GetImageFromResource("Calculations/Images/Nitrox.png"), "Nitrox Calculator"))
        lstNav.Items.Add(New NavListBoxItem(SystemTools.GetImageFromResource("Calculations/Images/SAC.png"), "SAC Calculator"))
        ' Selecting an entry fires lstNav_SelectionChanged, which shows the matching panel: 1 for
        ' SAC, 0 for Nitrox.
        lstNav.SelectedIndex = If(Me.m_Display = eDisplay.SACCalculator, 1, 0)

        'translation and icon
        With Common.lngDLL
            Me.Title = .LoadText(1400)
        End With

        Me.Icon = SystemTools.GetImageFromResource("/Images/Main/CalcTools16x16.png")

        'prepare units
        clsNitrox = New Nitrox

        ' Only imperial settings overwrite labels; with metric settings the labels keep their text
        ' from the markup.
        If Common.UnitFeet = True Then

            Me.lblNitrox6.Text = "ft"
            Me.lblNitrox12.Text = "ft"
            Me.lblNitrox14.Text = "ft"
            Me.lblSAC7.Text = "ft"

        End If

        If Common.UnitPsi = True Then

            Me.lblSAC8.Text = "psi"
            Me.lblSAC12.Text = "psi"

            Me.lblNitrox4.Text = "atm"
            Me.lblNitrox11.Text = "atm"

        End If

        ' txtSAC6 and its labels are shown only with cubic feet; CalculateSAC still reads the box,
        ' so its psi branch runs only when it holds a number.
        If Common.UnitCuft = True Then

            Me.lblSAC9.Text = "cu ft"
            Me.lblSAC11.Text = "ft³/min"

            Me.lblSAC6.Visibility = Windows.Visibility.Visible
            Me.lblSAC12.Visibility = Windows.Visibility.Visible
            Me.txtSAC6.Visibility = Windows.Visibility.Visible

        Else

            Me.lblSAC6.Visibility = Windows.Visibility.Collapsed
            Me.lblSAC12.Visibility = Windows.Visibility.Collapsed
            Me.txtSAC6.Visibility = Windows.Visibility.Collapsed

        End If

    End Sub

#Region "Nitrox Calculator Methods"

    Private Sub CalculateNitrox()

        ' Outputs are cleared first so stale results vanish when the inputs become empty or
        ' invalid.
        Me.txtNitrox4.Text = ""
        Me.txtNitrox5.Text = ""
        Me.txtNitrox6.Text = ""
        Me.txtNitrox7.Text = ""

        ' Exits only when all three inputs are empty; any non-empty but invalid field is turned
        ' into 0 by SetValues.
        If Me.txtNitrox1.Text = "" And Me.txtNitrox2.Text = "" And Me.txtNitrox3.Text = "" Then
            Exit Sub
        End If

        clsNitrox.PO2 = SetValues(Me.txtNitrox1.Text)
        clsNitrox.FO2 = SetValues(Me.txtNitrox2.Text)
        clsNitrox.Depth = SetValues(Me.txtNitrox3.Text)

        clsNitrox.Calculate()

        ' GetResult blanks any result of -1 or below, so such values show as empty boxes.
        Me.txtNitrox4.Text = GetResult(clsNitrox.ResultPO2)
        Me.txtNitrox5.Text = GetResult(clsNitrox.ResultMOD)
        Me.txtNitrox6.Text = GetResult(clsNitrox.ResultBestMix)
        Me.txtNitrox7.Text = GetResult(clsNitrox.ResultEAD)

    End Sub

#End Region

#Region "SAC Calculator Methods"

    Private Sub CalculateSAC()

        Me.txtSAC5.Text = ""

        ' All four basic inputs must be numeric, otherwise the result box stays empty.
        If IsNumeric(Me.txtSAC1.Text) = False Or IsNumeric(Me.txtSAC2.Text) = False Or IsNumeric(Me.txtSAC3.Text) = False Or IsNumeric(Me.txtSAC4.Text) = False Then
            Exit Sub
        End If

        Dim Pb, Pe, Ta, Te, SACv As Single

        ' Text is converted implicitly to Single; the numeric check above keeps this conversion
        ' from failing.
        Dim t As Single = Me.txtSAC4.Text

        ' With psi and a numeric txtSAC6 the values stay in imperial units and the feet flag is
        ' passed to GetSAC.
        If Common.UnitPsi = True And IsNumeric(Me.txtSAC6.Text) = True Then

            Te = Me.txtSAC1.Text
            Pb = Me.txtSAC2.Text
            Pe = Me.txtSAC6.Text

            If Common.UnitCuft = False Then
                ' Unless the tank size is already in cubic feet, it is converted with ToCuFt from
                ' the tank entry and the txtSAC6 value.
                Ta = Units.ToCuFt(Me.txtSAC3.Text, Me.txtSAC6.Text)
            Else
                Ta = Me.txtSAC3.Text
            End If

            SACv = SAC.GetSAC(Pb, Pe, Ta, t, Te, Common.UnitFeet)

        Else

            ' Here every input is converted to meters, bar and liters first, and only the
            ' requested output unit depends on UnitCuft.
            If Common.UnitFeet = True Then
                Te = Units.ToMeter(Me.txtSAC1.Text)
            Else
                Te = Me.txtSAC1.Text
            End If

            If Common.UnitPsi = True Then
                Pb = Units.ToBar(Me.txtSAC2.Text)
            Else
                Pb = Me.txtSAC2.Text
            End If

            If Common.UnitCuft = True Then
                Ta = Units.ToLiter(Me.txtSAC3.Text)
            Else
                Ta = Me.txtSAC3.Text
            End If

            If Common.UnitCuft = True Then
                SACv = SAC.GetSAC(Pb, Ta, t, Te, SAC.SACUnit.CuFtPerMin)
            Else
                SACv = SAC.GetSAC(Pb, Ta, t, Te, SAC.SACUnit.LiterPerMin)
            End If

        End If

        ' The result is shown with two decimals, for example 18.456 as "18.46".
        Me.txtSAC5.Text = SACv.ToString("F2")

    End Sub

#End Region

#Region "Common"

    ''' <summary>
    ''' Turns empty or non-numeric text into 0, for example "abc" gives 0.0, so Calculate still runs
    ''' when some fields are blank.
    ''' </summary>
    Private Function SetValues(ByVal Value As String) As Single

        If IsNumeric(Value) = True Then
            Return CType(Value, Single)
        Else
            Return 0.0
        End If

    End Function

    ''' <summary>
    ''' Values above -1 are shown with two decimals, for example 0.5 as "0.50" and -0.5 as "-0.50",
    ''' while -1 or below gives an empty string.
    ''' </summary>
    Private Function GetResult(ByVal Value As Single) As String

        If Value > -1 Then
            Return Value.ToString("F2")
        Else
            Return ""
        End If

    End Function

#End Region

    ''' <summary>
    ''' Recalculates on every edit of the three inputs, then marks a PO2 outside 1.2 to 1.6 in red,
    ''' so 1.7 turns red and 1.4 keeps the default colour.
    ''' </summary>
    Private Sub txtNitrox_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtNitrox1.TextChanged, txtNitrox2.TextChanged, txtNitrox3.TextChanged

        CalculateNitrox()

        If DirectCast(sender, TextBox).Name = "txtNitrox1" Then
            If IsNumeric(Me.txtNitrox1.Text) = True Then
                If CType(Me.txtNitrox1.Text, Single) > 1.6 Or CType(Me.txtNitrox1.Text, Single) < 1.2 Then
                    Me.txtNitrox1.Foreground = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Colors.Red)
                Else
                    Me.txtNitrox1.ClearValue(TextBox.ForegroundProperty)
                End If
            End If

            ' Non-numeric text that is not empty keeps whatever colour it had before; only empty
            ' text resets it.
            If Me.txtNitrox1.Text = "" Then
                Me.txtNitrox1.ClearValue(TextBox.ForegroundProperty)
            End If
        End If

    End Sub

    ''' <summary>
    ''' txtSAC6 is wired here too, so a change to it also recalculates.
    ''' </summary>
    Private Sub txtSAC_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs) Handles txtSAC1.TextChanged, txtSAC2.TextChanged, txtSAC3.TextChanged, txtSAC4.TextChanged, txtSAC6.TextChanged
        CalculateSAC()
    End Sub

#End Region

End Class
End Namespace
