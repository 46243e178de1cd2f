Imports Alrevo

' Job: the program's start (Common.ReadSettings, Common.OpenLogbook) and the registration check.
<Collection("Common")>
Public Class StartTests

    ''' <summary>
    ''' Each setting the test writes, as category/key pairs; their values are read first and written
    ''' back in Finally so the stored settings survive the run.
    ''' </summary>
    Private Shared ReadOnly Keys As String()() = {
        New String() {"Start", "UnitFeet"}, New String() {"Start", "UnitPsi"}, New String() {"Start", "EquipWarn"},
        New String() {"Start", "History01"}, New String() {"Start", "Autostart"}, New String() {"Start", "AppDocumentsPath"},
        New String() {"Logbook", "DiveTimeSeconds"}}

    <Fact>
    Public Sub ReadSettingsTakesTheStoredValuesAndTheLastLogbook()
        ' A unique folder, so the documents path and the template folder made under it can be
        ' removed whole at the end.
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "AlrevoStart" & Guid.NewGuid.ToString("N"))
        Dim Saved = Keys.Select(Function(k) Settings.GetString(k(0), k(1), "")).ToArray
        ' LogFile and AppDocumentsPath are shared state in Common that other tests of the "Common"
        ' collection also read, so both are kept for restoring.
        Dim SavedLogFile As String = Common.LogFile, SavedDocuments As String = Common.AppDocumentsPath
        Try
            Settings.SaveString("Start", "UnitFeet", "1")
            Settings.SaveString("Start", "UnitPsi", "0")
            Settings.SaveString("Start", "EquipWarn", "30")
            Settings.SaveString("Start", "History01", IO.Path.Combine(Folder, "Last.mdb"))
            Settings.SaveString("Start", "Autostart", "Statistics")
            Settings.SaveString("Start", "AppDocumentsPath", Folder)
            Settings.SaveString("Logbook", "DiveTimeSeconds", "1")

            ' LogFile is cleared so ReadSettings takes History01 as the last logbook; the second
            ' call below shows that a LogFile already set is kept.
            Common.LogFile = ""
            Common.ReadSettings()

            ' The stored strings "1" and "0" are expected to become booleans, and "30" a number.
            Assert.True(Common.UnitFeet)
            Assert.False(Common.UnitPsi)
            Assert.True(Common.DiveTimeSeconds)
            Assert.Equal(30, Common.EquipmentNotification)
            Assert.Equal(IO.Path.Combine(Folder, "Last.mdb"), Common.LogFile)
            Assert.Equal("Statistics", Common.StartupCommand)
            ' A trailing separator is expected on the documents path, and ReadSettings is expected
            ' to create the template folder under it.
            Assert.Equal(Folder & IO.Path.DirectorySeparatorChar, Common.AppDocumentsPath)
            Assert.True(IO.Directory.Exists(Common.AppTemplatePath))

            ' A toast that started the program wins over the autostart setting; a later call
            ' (after the Settings dialog) keeps the open logbook.
            Common.NotificationCommand = "Equipment"
            ' History01 now names another file; the assertion below shows the second call left
            ' LogFile on Last.mdb.
            Settings.SaveString("Start", "History01", IO.Path.Combine(Folder, "Other.mdb"))
            Common.ReadSettings()
            Assert.Equal("Equipment", Common.StartupCommand)
            Assert.Equal(IO.Path.Combine(Folder, "Last.mdb"), Common.LogFile)
        Finally
            ' NotificationCommand is cleared because, while set, it wins over the autostart
            ' command in later calls.
            Common.NotificationCommand = ""
            For i = 0 To Keys.Length - 1
                Settings.SaveString(Keys(i)(0), Keys(i)(1), Saved(i))
            Next
            Common.UnitFeet = False
            Common.DiveTimeSeconds = False
            Common.EquipmentNotification = 0
            Common.LogFile = SavedLogFile
            ' The documents path is restored through SetFolders, skipped when none was set before
            ' the test.
            If SavedDocuments IsNot Nothing Then Common.SetFolders(SavedDocuments)
            ' The recursive delete also removes the template folder created inside.
            If IO.Directory.Exists(Folder) Then IO.Directory.Delete(Folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub OpenLogbookRefusesAMissingFile()
        Dim SavedLogFile As String = Common.LogFile
        Try
            Common.LogFile = ""
            ' Both an empty name and a name in the temp folder that no file has are expected to be
            ' refused, leaving the database closed.
            Assert.False(Common.OpenLogbook())
            Common.LogFile = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".mdb")
            Assert.False(Common.OpenLogbook())
            Assert.False(Common.LogDB.IsOpen)
        Finally
            Common.LogFile = SavedLogFile
        End Try
    End Sub

    <Fact>
    Public Sub RegistrationRefusesAMadeUpCode()
        Dim SavedName As String = Tools.Reg.GetRegName, SavedCode As String = Tools.Reg.GetRegCode
        Try
            ' A made-up code is expected to be refused, and afterwards neither the check nor
            ' IsRegistered reports a registration.
            Assert.False(Tools.Reg.SetRegistration("Jane Diver", "DL6.0-123-4567890123"))
            Assert.False(Tools.Reg.CheckRegistration())
            Assert.False(Common.IsRegistered)
        Finally
            ' Name and code are set back in Finally so the test leaves the stored registration as
            ' it found it.
            Tools.Reg.SetRegName(SavedName)
            Tools.Reg.SetRegCode(SavedCode)
        End Try
    End Sub

End Class
