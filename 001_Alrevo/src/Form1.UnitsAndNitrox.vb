' This part of Form1 drives two panels: a unit converter backed by the UnitCalc database, and a
' calculator with three numeric inputs. cmbUnits1 lists the database tables. Choosing a table
' fills cmbUnits2 and cmbUnits3 with unit names, and choosing a unit shows its Unit column in a
' label. Every query overwrites the shared UnitCalc.DBTable, so each handler reads rows right
' after its own LoadData call. The calculator boxes filter keystrokes, check ranges when they lose
' focus, and are evaluated when btnNitrox2 is clicked.
Option Explicit On

Imports Alrevo.Main

Namespace Alrevo
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Forms Designer generated code "

#End Region

#Region "Units"

    ''' <summary>
    ''' Only rows whose TABLE_TYPE is TABLE become entries. If there are none, setting SelectedIndex
    ''' to 0 throws an exception. Setting it also raises cmbUnits1_SelectedIndexChanged, which runs
    ''' the same table load.
    ''' </summary>
    Private Sub LoadUnits()
        Dim r As DataRow
        Dim t As DataTable = UnitCalc.GetTableNames

        cmbUnits1.Items.Clear()
        For Each r In t.Rows
            If r("TABLE_TYPE").ToString.ToUpper = "TABLE" Then cmbUnits1.Items.Add(r("TABLE_NAME").ToString)
        Next
        cmbUnits1.SelectedIndex = 0

        UnitCalc.LoadData("SELECT * FROM " + cmbUnits1.SelectedItem.ToString, "Units")

        cmbUnits2.Items.Clear()
        cmbUnits3.Items.Clear()
        ' This loop must finish before the SelectedIndex assignments below. They fire handlers
        ' that replace DBTable with a single row.
        For Each r In UnitCalc.DBTable.Rows
            cmbUnits2.Items.Add(r("Name"))
            cmbUnits3.Items.Add(r("Name"))
        Next

        cmbUnits2.SelectedIndex = 0
        cmbUnits3.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Swaps the source and target units. Each assignment raises that box's SelectedIndexChanged
    ''' handler, which refreshes its label.
    ''' </summary>
    Private Sub ButtonUnits1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonUnits1.Click
        Dim i As Long
        i = cmbUnits3.SelectedIndex
        cmbUnits3.SelectedIndex = cmbUnits2.SelectedIndex
        cmbUnits2.SelectedIndex = CType(i, Int32)
    End Sub

    ''' <summary>
    ''' Converts in two steps through the table's base unit. Columns are read by position: 2 is the
    ''' unit symbol, 3 the factor and 4 the offset. The arithmetic on these Object cells is late
    ''' bound, which works because this file does not turn on Option Strict. A missing row or bad
    ''' cell ends up in the Catch block, which shows "Error".
    ''' </summary>
    Private Sub ButtonUnits2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonUnits2.Click
        Try
            ' Empty or non-numeric input clears both boxes instead of converting.
            If txtUnits1.Text <> "" And IsNumeric(txtUnits1.Text) Then
                txtUnits2.Text = ""
                Dim r As DataRow
                Dim Wert As Double = CDbl(txtUnits1.Text)
                Dim Sql As String

                Sql = "SELECT * FROM " + cmbUnits1.SelectedItem.ToString + " WHERE Name='" + Replace(cmbUnits2.SelectedItem.ToString, "'", "''") + "'"
                UnitCalc.LoadData(Sql, "Units")
                r = UnitCalc.DBTable.Rows(0)
                If NullCheck(r(2), FTyp.Text).ToString = "°F" Then
                    ' These special symbols use the offset as well as the factor. With factor 2
                    ' and offset 10, an input of 30 becomes (30-10)*2=40.
                    Wert = (Wert - r(4)) * r(3)
                ElseIf NullCheck(r(2), FTyp.Text) = "K" Then
                    Wert = Wert - r(4)
                ElseIf NullCheck(r(2), FTyp.Text) = "m" And NullCheck(r(4), FTyp.Zahl) = 1 Then
                    Wert = Wert * r(3) + r(4)
                Else
                    ' In the plain case only the factor is used. With a source factor of 1000, an
                    ' input of 5 becomes 5000 in the base unit.
                    Wert = r(3) * Wert
                End If

                Sql = "SELECT * FROM " + cmbUnits1.SelectedItem.ToString + " WHERE Name='" + Replace(cmbUnits3.SelectedItem.ToString, "'", "''") + "'"
                UnitCalc.LoadData(Sql, "Units")
                r = UnitCalc.DBTable.Rows(0)
                If NullCheck(r(2), FTyp.Text) = "°F" Then
                    Wert = Wert / r(3) + r(4)
                ElseIf NullCheck(r(2), FTyp.Text) = "K" Then
                    Wert = r(4) + Wert
                ElseIf NullCheck(r(2), FTyp.Text) = "m" And NullCheck(r(4), FTyp.Zahl) = 1 Then
                    Wert = (Wert - r(4)) / r(3)
                Else
                    ' This undoes the target's factor. With a target factor of 1000, the base
                    ' value of 5000 from above becomes 5, so choosing the same unit on both sides
                    ' returns the input unchanged.
                    Wert = 1 / r(3) * Wert
                End If
                ' The result is rounded to three decimals.
                txtUnits2.Text = CType(Math.Round(Wert, 3), String)
            Else
                txtUnits1.Text = ""
                txtUnits2.Text = ""
            End If
        Catch ex As Exception
            txtUnits2.Text = "Error"
        End Try
    End Sub

    Private Sub ButtonUnits3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonUnits3.Click
        ' The database is closed before the panel is hidden.
        UnitCalc.CloseDB()
        PanelUnits.Visible = False
    End Sub

    Private Sub cmbUnits1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbUnits1.SelectedIndexChanged
        Dim r As DataRow

        UnitCalc.LoadData("SELECT * FROM " + cmbUnits1.SelectedItem.ToString, "Units")
        cmbUnits2.Items.Clear()
        cmbUnits3.Items.Clear()
        For Each r In UnitCalc.DBTable.Rows
            cmbUnits2.Items.Add(r("Name"))
            cmbUnits3.Items.Add(r("Name"))
        Next

        cmbUnits2.SelectedIndex = 0
        cmbUnits3.SelectedIndex = 0
    End Sub

    Private Sub cmbUnits2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbUnits2.SelectedIndexChanged
        ' Overwrites DBTable with the chosen unit's row. If no row matches, Rows(0) throws here,
        ' because there is no Try block.
        UnitCalc.LoadData("SELECT * FROM " + cmbUnits1.SelectedItem.ToString + " WHERE Name = '" + Replace(cmbUnits2.SelectedItem.ToString, "'", "''") + "'", "Units")
        lblUnits1.Text = CType(NullCheck(UnitCalc.DBTable.Rows(0)("Unit"), FTyp.Text), String)
    End Sub

    Private Sub cmbUnits3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbUnits3.SelectedIndexChanged
        UnitCalc.LoadData("SELECT * FROM " + cmbUnits1.SelectedItem.ToString + " WHERE Name = '" + Replace(cmbUnits3.SelectedItem.ToString, "'", "''") + "'", "Units")
        lblUnits2.Text = CType(NullCheck(UnitCalc.DBTable.Rows(0)("Unit"), FTyp.Text), String)
    End Sub

    Private Sub txtUnits1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUnits1.GotFocus
        ' Turns on the on-screen input panel while the box has focus.
        InputPanel1.Enabled = True
    End Sub
#End Region

#Region "Events Control"

    ''' <summary>
    ''' Each result is computed only when its inputs are nonzero, and shown only when the result
    ''' itself is nonzero. Every conversion error is swallowed, which leaves the four output boxes
    ''' empty.
    ''' </summary>
    Private Sub btnNitrox2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNitrox2.Click
        Dim O2, N2, Depth, PartOfO2, EAD, EnvirAD, OTU As Single
        Try
            txtNitrox4.Text = ""
            txtNitrox5.Text = ""
            txtNitrox6.Text = ""
            txtNitrox7.Text = ""
            If txtNitrox1.Text = "" And txtNitrox2.Text = "" And txtNitrox3.Text = "" Then Exit Sub
            ' CType parses using the current culture, so which of comma or period counts as the
            ' decimal separator depends on that setting.
            If txtNitrox1.Text <> "" Then O2 = CType(txtNitrox1.Text, Single)
            If txtNitrox2.Text <> "" Then N2 = CType(txtNitrox2.Text, Single)
            If txtNitrox3.Text <> "" Then
                If Units.UnitFeet Then
                    Depth = CType(Units.impConv(txtNitrox3.Text, ImperialConvert.impConvert.FeetToMeter, 2, False), Single)
                Else
                    Depth = CType(txtNitrox3.Text, Single)
                End If
            End If

            ' For example, with 1.4 in the first box and 32 in the second: (1.4/0.32 - 1)*10 =
            ' 33.75.
            If O2 <> 0 And N2 <> 0 Then EAD = ((O2 / (N2 / 100)) - 1) * 10
            ' For example, with 1.4 in the first box and a depth of 30: 1.4/(30/10+1)*100 = 35.
            If O2 <> 0 And Depth <> 0 Then EnvirAD = O2 / (Depth / 10 + 1) * 100
            ' For example, with 32 and a depth of 30: (1-0.32)*40/0.79 - 10 ≈ 24.43.
            If N2 <> 0 And Depth <> 0 Then OTU = (1 - (N2 / 100)) * (Depth + 10) / 0.79 - 10
            ' For example, with 32 and a depth of 30: 40/10*0.32 = 1.28.
            If N2 <> 0 And Depth <> 0 Then PartOfO2 = (Depth + 10) / 10 * (N2 / 100)

            ' Only EAD and OTU are converted back to feet. EnvirAD and PartOfO2 are shown
            ' unconverted in either unit mode.
            If Units.UnitFeet Then
                If EAD <> 0 Then txtNitrox5.Text = CType(Units.impConv(EAD, ImperialConvert.impConvert.MeterToFeet, 2, False), String)
                If OTU <> 0 Then txtNitrox7.Text = CType(Units.impConv(OTU, ImperialConvert.impConvert.MeterToFeet, 2, False), String)
            Else
                If EAD <> 0 Then txtNitrox5.Text = CType(System.Math.Round(EAD, 2), String)
                If OTU <> 0 Then txtNitrox7.Text = CType(System.Math.Round(OTU, 2), String)
            End If

            If EnvirAD <> 0 Then txtNitrox6.Text = CType(System.Math.Round(EnvirAD, 2), String)
            If PartOfO2 <> 0 Then txtNitrox4.Text = CType(System.Math.Round(PartOfO2, 2), String)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnNitrox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNitrox1.Click
        PanelNitrox.Visible = False
    End Sub

    Private Sub txtNitrox1_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNitrox1.GotFocus
        InputPanel1.Enabled = True
    End Sub

    Private Sub txtNitrox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNitrox1.KeyPress
        Dim c As Char = e.KeyChar
        ' Allows only digits, backspace, comma and period. This does not stop repeated separators,
        ' which the later parsing handles.
        If Not ((c >= "0"c AndAlso c <= "9"c) OrElse c = ControlChars.Back OrElse c = ","c OrElse c = "."c) Then
            e.Handled = True
        End If
    End Sub

    Private Sub txtNitrox1_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNitrox1.LostFocus
        Dim MaxValue, MinValue As Single
        Try
            MaxValue = 1.6!
            MinValue = 1.2!
            ' A value outside 1.2–1.6 is kept but turns red. Text that cannot be parsed goes to
            ' the Catch block and turns red as well.
            If txtNitrox1.Text <> "" AndAlso (CType(txtNitrox1.Text, Single) > MaxValue Or CType(txtNitrox1.Text, Single) < MinValue) Then txtNitrox1.ForeColor = System.Drawing.Color.Red Else txtNitrox1.ForeColor = SystemColors.WindowText
            If txtNitrox1.Text = "" Then txtNitrox1.ForeColor = SystemColors.WindowText
        Catch ex As Exception
            txtNitrox1.ForeColor = System.Drawing.Color.Red
        End Try
    End Sub

    Private Sub txtNitrox2_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNitrox2.GotFocus
        InputPanel1.Enabled = True
    End Sub

    Private Sub txtNitrox2_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNitrox2.KeyPress
        Dim c As Char = e.KeyChar
        If Not ((c >= "0"c AndAlso c <= "9"c) OrElse c = ControlChars.Back OrElse c = ","c OrElse c = "."c) Then
            e.Handled = True
        End If
    End Sub

    Private Sub txtNitrox2_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNitrox2.LostFocus
        Dim MaxValue, MinValue As Single
        Try
            MaxValue = 100
            MinValue = 21
            ' Unlike the first box, a value outside 21–100 is cleared rather than colored. Empty
            ' text makes CType throw, and the Catch block leaves the box empty.
            If CType(txtNitrox2.Text, Single) > MaxValue Or CType(txtNitrox2.Text, Single) < MinValue Then txtNitrox2.Text = ""
        Catch ex As Exception
            txtNitrox2.Text = ""
        End Try
    End Sub

    Private Sub txtNitrox3_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNitrox3.GotFocus
        InputPanel1.Enabled = True
    End Sub

    Private Sub txtNitrox3_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtNitrox3.KeyPress
        Dim c As Char = e.KeyChar
        ' Uses the same keystroke filter as the other two input boxes.
        If Not ((c >= "0"c AndAlso c <= "9"c) OrElse c = ControlChars.Back OrElse c = ","c OrElse c = "."c) Then
            e.Handled = True
        End If
    End Sub

#End Region

End Class
End Namespace
