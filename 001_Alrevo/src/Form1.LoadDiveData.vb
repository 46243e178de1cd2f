' Moves one logbook dive record between the database and the form's detail view, in both
' directions. LoadDiveData reads the row by ID, converts metric values to the user's imperial
' units where Units flags ask for it, and fills the detail items, the navigation label, the
' profile holder and the comments box. SaveDiveDataOld goes the other way: it converts imperial
' entries back to metric and hands each field to an EditData builder in a fixed order. It then
' runs the built statement and reloads the dive list at the affected row. Both methods rely on the
' same Units flags, so values converted on load are converted back on save.
Namespace Alrevo
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region " WinForm Designer"

#End Region

    ''' <summary>
    ''' Fills every dive field in DetView1 from the Logbook row whose ID equals LogID, converting
    ''' the stored metric values for display where the matching Units flag is set.
    ''' </summary>
    Private Sub LoadDiveData(ByVal LogID As Long)

        Cursor.Current = Cursors.WaitCursor

        ' LogID is a Long, so the concatenated WHERE clause can only contain its digits.
        Dim sqlQuery As String = "SELECT * FROM Logbook WHERE ID=" & CStr(LogID)
        LogDB.LoadData(sqlQuery, "Logbook")


        ' Only the first row is read; if no row matches LogID, Rows(0) throws, so the caller must
        ' pass an existing ID.
        Dim MyDataRow As DataRow = LogDB.DBTable.Rows(0)

        Dim dci As Resco.Controls.DetailView.ItemComboBox

        DetView1.Items("ID").Value = NullCheck(MyDataRow("ID"), FTyp.GetNothing)
        DetView1.Items("Number").Value = NullCheck(MyDataRow("Number"), FTyp.GetNothing)
        ' The navigation label shows the dive number; SaveDiveDataOld later reads it back with
        ' CInt to number a new dive.
        lblNav.Text = NullCheck(MyDataRow("Number"), FTyp.Text)

        DetView1.Items("Divedate").Value = NullCheck(MyDataRow("Divedate"), FTyp.GetNothing)
        DetView1.Items("Entrytime").Value = NullCheck(MyDataRow("Entrytime"), FTyp.GetNothing)

        DetView1.Items("Country").Value = NullCheck(MyDataRow("Country"), FTyp.GetNothing)
        DetView1.Items("City").Value = NullCheck(MyDataRow("City"), FTyp.GetNothing)
        DetView1.Items("Place").Value = NullCheck(MyDataRow("Place"), FTyp.GetNothing)

        DetView1.Items("Divetime").Value = NullCheck(MyDataRow("Divetime"), FTyp.GetNothing)

        ' Depth is converted from meters to feet for display here, and SaveDiveDataOld converts
        ' feet back to meters, so the two flag checks must stay paired.
        If Units.UnitFeet = True Then
            DetView1.Items("Depth").Value = Units.impConv(NullCheck(MyDataRow("Depth"), FTyp.GetNothing), ImperialConvert.impConvert.MeterToFeet, 1, False)
        Else
            DetView1.Items("Depth").Value = NullCheck(MyDataRow("Depth"), FTyp.GetNothing)
        End If

        DetView1.Items("Buddy").Value = NullCheck(MyDataRow("Buddy"), FTyp.GetNothing)
        DetView1.Items("Signature").Value = NullCheck(MyDataRow("Signature"), FTyp.GetNothing)

        ' The Signature item keeps the stored value in Value, while its Text shows localized
        ' string 1012 when a signature exists and is blank otherwise.
        If NullCheck(MyDataRow("Signature"), FTyp.Text).ToString <> "" Then DetView1.Items("Signature").Text = lngDLL.LoadText(1012) Else DetView1.Items("Signature").Text = ""

        dci = DetView1.Items("Water")
        ' The stored column is used directly as the combo box index, so each number must match the
        ' position of an entry in the Water list; Entry, Tanktype and Visibility follow the same
        ' rule.
        dci.SelectedIndex = NullCheck(MyDataRow("Water"), FTyp.Zahl)
        dci = DetView1.Items("Entry")
        dci.SelectedIndex = NullCheck(MyDataRow("Entry"), FTyp.Zahl)

        dci = DetView1.Items("Tanktype")
        dci.SelectedIndex = NullCheck(MyDataRow("Tanktype"), FTyp.Zahl)

        If Units.UnitCuft = True Then
            DetView1.Items("Tanksize").Value = Units.impConv(NullCheck(MyDataRow("Tanksize"), FTyp.GetNothing), ImperialConvert.impConvert.LiterToCuft, 1, False)
        Else
            DetView1.Items("Tanksize").Value = NullCheck(MyDataRow("Tanksize"), FTyp.GetNothing)
        End If

        If Units.UnitPsi = True Then
            ' Pressures pass 0 as the third impConv argument, where the other conversions on this
            ' load pass 1.
            DetView1.Items("PresS").Value = Units.impConv(NullCheck(MyDataRow("PresS"), FTyp.GetNothing), ImperialConvert.impConvert.BarToPsi, 0, False)
            DetView1.Items("PresE").Value = Units.impConv(NullCheck(MyDataRow("PresE"), FTyp.GetNothing), ImperialConvert.impConvert.BarToPsi, 0, False)
        Else
            DetView1.Items("PresS").Value = NullCheck(MyDataRow("PresS"), FTyp.GetNothing)
            DetView1.Items("PresE").Value = NullCheck(MyDataRow("PresE"), FTyp.GetNothing)
        End If

        DetView1.Items("Gas").Value = NullCheck(MyDataRow("Gas"), FTyp.GetNothing)
        DetView1.Items("Weather").Value = NullCheck(MyDataRow("Weather"), FTyp.GetNothing)
        DetView1.Items("UWCurrent").Value = NullCheck(MyDataRow("UWCurrent"), FTyp.GetNothing)
        DetView1.Items("Surface").Value = NullCheck(MyDataRow("Surface"), FTyp.GetNothing)
        dci = DetView1.Items("Visibility")
        dci.SelectedIndex = NullCheck(MyDataRow("Visibility"), FTyp.Zahl)

        If Units.UnitFahrenh = True Then
            DetView1.Items("Airtemp").Value = Units.impConv(NullCheck(MyDataRow("Airtemp"), FTyp.GetNothing), ImperialConvert.impConvert.CelsiusToFahrenh, 1, False)
            DetView1.Items("Watertemp").Value = Units.impConv(NullCheck(MyDataRow("Watertemp"), FTyp.GetNothing), ImperialConvert.impConvert.CelsiusToFahrenh, 1, False)
        Else
            DetView1.Items("Airtemp").Value = NullCheck(MyDataRow("Airtemp"), FTyp.GetNothing)
            DetView1.Items("Watertemp").Value = NullCheck(MyDataRow("Watertemp"), FTyp.GetNothing)
        End If

        If Units.UnitLbs = True Then
            ' Weight is the only conversion on this load that passes True as the fourth impConv
            ' argument.
            DetView1.Items("Weight").Value = Units.impConv(NullCheck(MyDataRow("Weight"), FTyp.GetNothing), ImperialConvert.impConvert.KgToLbs, 1, True)
        Else
            DetView1.Items("Weight").Value = NullCheck(MyDataRow("Weight"), FTyp.GetNothing)
        End If

        DetView1.Items("Deco").Value = NullCheck(MyDataRow("Deco"), FTyp.GetNothing)
        DetView1.Items("Decostops").Value = NullCheck(MyDataRow("Decostops"), FTyp.GetNothing)
        DetView1.Items("Rep").Value = NullCheck(MyDataRow("Rep"), FTyp.GetNothing)
        DetView1.Items("Altitude").Value = NullCheck(MyDataRow("Altitude"), FTyp.GetNothing)
        DetView1.Items("Divesuit").Value = NullCheck(MyDataRow("Divesuit"), FTyp.GetNothing)
        DetView1.Items("Computer").Value = NullCheck(MyDataRow("Computer"), FTyp.GetNothing)

        ' The raw profile text and its interval are only handed to Profil here; nothing in this
        ' method draws them.
        Profil.Gesamtprofil = NullCheck(MyDataRow("Profile"), FTyp.Text)
        Profil.Interval = NullCheck(MyDataRow("ProfileInt"), FTyp.Zahl)

        Dim comment As String = NullCheck(MyDataRow("Comments"), FTyp.Text)
        ' Line endings are normalized in two steps so mixed input does not get doubled carriage
        ' returns: "a" CRLF "b" LF "c" first becomes "a" LF "b" LF "c", then "a" CRLF "b" CRLF
        ' "c".
        comment = comment.Replace(ChrW(13) & ChrW(10), ChrW(10)).Replace(ChrW(10), ChrW(13) & ChrW(10))
        Comments.Text = comment

        Cursor.Current = Cursors.Default

    End Sub

    ''' <summary>
    ''' Builds an insert or update statement for the current dive through EditData, runs it, and
    ''' reloads the list so the saved row stays selected.
    ''' </summary>
    Private Sub SaveDiveDataOld(Optional ByVal AddNew As Boolean = True)

        Cursor.Current = Cursors.WaitCursor

        Dim EditDB As New EditData
        EditDB.DetailView = DetView1
        EditDB.Tabelle = "Logbook"

        ' With no active list row there is nothing to update, so the save becomes an insert
        ' whatever the caller passed.
        If AdvList1.ActiveRowIndex = -1 Then AddNew = True

        Dim rowc As Integer

        If Not (AddNew) Then

            EditDB.EditTyp = EditData.ETyp.Bearbeiten
            ' The record key is taken from the first column of the active list row.
            EditDB.EditID = AdvList1.DataRows(AdvList1.ActiveRowIndex).StringData(0)
            rowc = AdvList1.ActiveRowIndex

        Else

            ' A new dive gets the number shown in lblNav plus one, so lblNav.Text must hold an
            ' integer or CInt throws.
            DetView1.Items("Number").Value = (CInt(lblNav.Text) + 1).ToString
            EditDB.EditTyp = EditData.ETyp.Einfuegen
            ' The current row count is the index a row would take if it were added at the end of
            ' the list; it is passed to LoadDiveList after the save.
            rowc = AdvList1.DataRows.Count

        End If


        ' NewString starts the statement, and fields are then added one by one in order.
        EditDB.NewString()

        ' Where the third argument is Nothing, no value is supplied here; EditDB holds DetView1 as
        ' its DetailView. Converted or specially formatted fields pass an explicit value instead.
        EditDB.AddField("Number", EditData.FTyp.Zahl, Nothing)
        EditDB.AddField("Divedate", EditData.FTyp.Datum, Nothing)
        ' Entrytime is stored as 24-hour "HH:mm" text, for example 14:05. A value that is not a
        ' date leaves the field out of the statement entirely.
        If IsDate(DetView1.Items("Entrytime").Value) Then
            EditDB.AddField("Entrytime", EditData.FTyp.Text, CDate(DetView1.Items("Entrytime").Value).ToString("HH:mm"))
        End If
        EditDB.AddField("Country", EditData.FTyp.Text, Nothing)
        EditDB.AddField("City", EditData.FTyp.Text, Nothing)
        EditDB.AddField("Place", EditData.FTyp.Text, Nothing)
        EditDB.AddField("Divetime", EditData.FTyp.Zahl, Nothing)

        If Units.UnitFeet = False Then
            EditDB.AddField("Depth", EditData.FTyp.Zahl, Nothing)
        Else
            ' Unit conversions back to metric pass 2 as the third impConv argument, while the
            ' display conversions in LoadDiveData pass 1 or 0.
            EditDB.AddField("Depth", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("Depth").Value, ImperialConvert.impConvert.FeetToMeter, 2, False))
        End If

        EditDB.AddField("Buddy", EditData.FTyp.Text, Nothing)
        ' Signature is passed from Value, because its Text holds only the display label set in
        ' LoadDiveData.
        EditDB.AddField("Signature", EditData.FTyp.Text, DetView1.Items("Signature").Value)

        EditDB.AddField("Water", EditData.FTyp.Dropdown, Nothing)
        EditDB.AddField("Entry", EditData.FTyp.Dropdown, Nothing)
        EditDB.AddField("Tanktype", EditData.FTyp.Dropdown, Nothing)

        If Units.UnitCuft = False Then
            EditDB.AddField("Tanksize", EditData.FTyp.Zahl, Nothing)
        Else
            EditDB.AddField("Tanksize", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("Tanksize").Value, ImperialConvert.impConvert.CuftToLiter, 2, False))
        End If

        If Units.UnitPsi = False Then
            EditDB.AddField("PresS", EditData.FTyp.Zahl, Nothing)
            EditDB.AddField("PresE", EditData.FTyp.Zahl, Nothing)
        Else
            EditDB.AddField("PresS", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("PresS").Value, ImperialConvert.impConvert.PsiToBar, 2, False))
            EditDB.AddField("PresE", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("PresE").Value, ImperialConvert.impConvert.PsiToBar, 2, False))
        End If

        EditDB.AddField("Gas", EditData.FTyp.Text, Nothing)
        EditDB.AddField("Weather", EditData.FTyp.Text, Nothing)
        EditDB.AddField("UWCurrent", EditData.FTyp.Text, Nothing)
        EditDB.AddField("Surface", EditData.FTyp.Text, Nothing)
        EditDB.AddField("Visibility", EditData.FTyp.Dropdown, Nothing)

        If Units.UnitFahrenh = False Then
            EditDB.AddField("Airtemp", EditData.FTyp.Zahl, Nothing)
            EditDB.AddField("Watertemp", EditData.FTyp.Zahl, Nothing)
        Else
            EditDB.AddField("Airtemp", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("Airtemp").Value, ImperialConvert.impConvert.FahrenhToCelsius, 2, False))
            EditDB.AddField("Watertemp", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("Watertemp").Value, ImperialConvert.impConvert.FahrenhToCelsius, 2, False))
        End If


        If Units.UnitLbs = False Then
            EditDB.AddField("Weight", EditData.FTyp.Zahl, Nothing)
        Else
            EditDB.AddField("Weight", EditData.FTyp.Zahl, Units.impConv(DetView1.Items("Weight").Value, ImperialConvert.impConvert.LbsToKg, 2, False))
        End If

        EditDB.AddField("Deco", EditData.FTyp.JaNein, Nothing)
        EditDB.AddField("Decostops", EditData.FTyp.Text, Nothing)
        EditDB.AddField("Rep", EditData.FTyp.JaNein, Nothing)
        EditDB.AddField("Altitude", EditData.FTyp.Text, Nothing)
        EditDB.AddField("Divesuit", EditData.FTyp.Text, Nothing)

        ' Comments come from the separate Comments text box, not from DetView1.
        EditDB.AddField("Comments", EditData.FTyp.Text, Comments.Text)

        ' Only new dives are given an empty profile with interval 0; an edit leaves both fields
        ' out of the statement.
        If AddNew Then
            EditDB.AddField("ProfileInt", EditData.FTyp.Zahl, "0")
            EditDB.AddField("Profile", EditData.FTyp.Text, "")
        End If
        ' Endkomma is turned off just before the final AddField, so Computer must remain the last
        ' field added.
        EditDB.Endkomma = False
        EditDB.AddField("Computer", EditData.FTyp.Text, Nothing)

        Try
            ' A failed query is only shown in a message box, and the list is still reloaded
            ' afterwards.
            LogDB.SQLQuery(EditDB.SQLstr)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

        ' The list is reloaded and positioned at rowc, which is the edited row or the new
        ' end-of-list index.
        LoadDiveList("", rowc)

        Cursor.Current = Cursors.Default
    End Sub

End Class
End Namespace
