Imports System.Windows.Forms

' Jobs of the Scubase import wizard (002) that run without SQL Server and Jet: its unit conversion
' of a Scubase row's fields, and the wizard's pages from the logbook to the dives and the options.
Public Class ImportScubaseTests

    <Fact>
    Public Sub ImperialFieldsAreConvertedAndEmptyFieldsStayEmpty()
        Dim Conv As New ImperialConvert
        Assert.Equal(30.48, Conv.impConv(100, ImperialConvert.impConvert.FeetToMeter, 2, False, True))
        Assert.Equal(206.84, Conv.impConv("3000", ImperialConvert.impConvert.PsiToBar, 2, False, True))
        Assert.Equal(10.0, Conv.impConv(50, ImperialConvert.impConvert.FahrenhToCelsius, 2, False, True))
        ' An empty field of a data row stays empty (DBNull), a profile value gets "".
        Assert.Equal(DBNull.Value, Conv.impConv(DBNull.Value, ImperialConvert.impConvert.LbsToKg, 2, False, True))
        Assert.Equal("", Conv.impConv(DBNull.Value, ImperialConvert.impConvert.FeetToMeter, 2, False, False))
    End Sub

    <Fact>
    Public Sub WizardGoesFromTheLogbookToTheDivesAndTheOptions()
        Dim Logbook = IO.Path.GetTempFileName()
        Dim f As New Global.ImportScubase.Form1
        Try
            f.Show()
            Dim Find = Function(Name As String) f.Controls.Find(Name, True)(0)
            Dim InFront = Function(Name As String) Find(Name).Parent.Controls.GetChildIndex(Find(Name)) = 0
            Dim btnNext = CType(Find("btnNext"), Button)
            Assert.True(InFront("Panel1"))
            Assert.False(btnNext.Enabled)

            ' What reading the Scubase database leaves: the dive list and Next enabled.
            Find("txtAlreVo").Text = Logbook
            Dim Dives = CType(Find("ListBox1"), ListBox)
            Dives.Items.AddRange({"1 (Ann) - 01.05.2010", "2 (Ann) - 02.05.2010"})
            btnNext.Enabled = True

            btnNext.PerformClick()
            Assert.True(InFront("Panel2"))
            Assert.Equal("0 of 2 Dive(s) Selected.", Find("Label7").Text)
            Dives.SetSelected(1, True)
            btnNext.PerformClick()
            Assert.True(InFront("Panel3"))
            Assert.Equal("Finish", btnNext.Text)

            CType(Find("btnBack"), Button).PerformClick()
            Assert.True(InFront("Panel2"))
            Assert.Equal("Next >", btnNext.Text)
        Finally
            f.Close()
            IO.File.Delete(Logbook)
        End Try
    End Sub

End Class
