Imports Alrevo.Tools

' Job: backup of the logbook (Tools.Backup: zipped copies with a history, the quick .bak copy).
<Collection("Common")>
Public Class BackupTests

    <Fact>
    Public Sub BackupZipsTheLogbookKeepsTheHistoryAndNotesTheDate()
        Dim Logbook As New TestLogbook
        Dim Folder As String = Logbook.Folder
        Dim BackupFolder As String = IO.Path.Combine(Folder, "Backups")
        IO.Directory.CreateDirectory(BackupFolder)
        ' The three Backup settings are read first so that Finally can restore them for other
        ' tests. The "Common" collection keeps tests that share this state from running in
        ' parallel.
        Dim Saved = {"Location", "History", "Zip"}.Select(Function(Name) Settings.GetString("Backup", Name, "")).ToArray
        Try
            IO.File.WriteAllText(Common.LogFile, "logbook")
            ' The two asserts below pin down the pruning with History 2. The new zip and the
            ' newest old zip are kept. The older zip and the dated .mdb are removed, and "Log
            ' notes.txt", which has no date stamp, is left alone, giving 3 files.
            For Each Old In {"Log20200101000000.zip", "Log20200102000000.mdb", "Log20200103000000.zip", "Log notes.txt"}
                IO.File.WriteAllText(IO.Path.Combine(BackupFolder, Old), "old")
            Next

            Settings.SaveString("Backup", "Location", BackupFolder)
            Settings.SaveString("Backup", "History", "2")
            Settings.SaveString("Backup", "Zip", "1")
            Assert.True(Backup.PerformBackup())

            ' The names are sorted so that the asserts can index them. The notes file sorts before
            ' the dated names, and the new backup's later timestamp puts it last, at index 2.
            Dim Kept = IO.Directory.GetFiles(BackupFolder).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToList
            Assert.Equal(3, Kept.Count)
            Assert.Equal("Log notes.txt", Kept(0))
            Assert.Equal("Log20200103000000.zip", Kept(1))
            Using Zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(IO.Path.Combine(BackupFolder, Kept(2)))
                Assert.Equal("Log.mdb", Zip.Entries.Single.FileName)
            End Using
            ' The backup notes its date in the open logbook.
            Assert.NotEqual(DBNull.Value, Common.LogDB.SQLScalar("SELECT LastBackup FROM DBInfo"))

            ' A location that does not exist makes PerformBackup return False.
            Settings.SaveString("Backup", "Location", IO.Path.Combine(Folder, "missing"))
            Assert.False(Backup.PerformBackup())

            ' The quick copy is Log.bak beside the log file, so it holds the "logbook" text
            ' written above.
            Backup.QuickBackup()
            Assert.Equal("logbook", IO.File.ReadAllText(IO.Path.Combine(Folder, "Log.bak")))
        Finally
            Settings.SaveString("Backup", "Location", Saved(0))
            Settings.SaveString("Backup", "History", Saved(1))
            Settings.SaveString("Backup", "Zip", Saved(2))
            Logbook.Dispose()
        End Try
    End Sub
End Class
