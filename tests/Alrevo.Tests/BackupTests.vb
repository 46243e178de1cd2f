Imports Alrevo.Tools

' Job: backup of the logbook (Tools.Backup: zipped copies with a history, the quick .bak copy).
Public Class BackupTests

    <Fact>
    Public Sub BackupZipsTheLogbookKeepsTheHistoryAndNotesTheDate()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "AlrevoBackup" & Guid.NewGuid.ToString("N"))
        Dim BackupFolder As String = IO.Path.Combine(Folder, "Backups")
        IO.Directory.CreateDirectory(BackupFolder)
        Dim SavedLogFile As String = Common.LogFile
        Dim SavedDB As DBConn = Common.LogDB
        Dim Saved = {"Location", "History", "Zip"}.Select(Function(Name) Settings.GetString("Backup", Name, "")).ToArray
        Try
            Common.LogFile = IO.Path.Combine(Folder, "Log.mdb")
            IO.File.WriteAllText(Common.LogFile, "logbook")
            For Each Old In {"Log20200101000000.zip", "Log20200102000000.mdb", "Log20200103000000.zip", "Log notes.txt"}
                IO.File.WriteAllText(IO.Path.Combine(BackupFolder, Old), "old")
            Next
            ' The backup notes its date in the open logbook (an SQLite one here).
            Common.LogDB = New DBConn(DBConn.DBTypes.SQLiteDB) With {.DBFile = IO.Path.Combine(Folder, "Log.db")}
            Common.LogDB.NewDB()
            Assert.True(Common.LogDB.OpenDB())
            Common.LogDB.SQLQuery("CREATE TABLE DBInfo (ID INTEGER PRIMARY KEY, LastBackup TEXT, Updated TEXT)")
            Common.LogDB.SQLQuery("INSERT INTO DBInfo (LastBackup) VALUES (NULL)")

            Settings.SaveString("Backup", "Location", BackupFolder)
            Settings.SaveString("Backup", "History", "2")
            Settings.SaveString("Backup", "Zip", "1")
            Assert.True(Backup.PerformBackup())

            Dim Kept = IO.Directory.GetFiles(BackupFolder).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f).ToList
            Assert.Equal(3, Kept.Count)
            Assert.Equal("Log notes.txt", Kept(0))
            Assert.Equal("Log20200103000000.zip", Kept(1))
            Using Zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(IO.Path.Combine(BackupFolder, Kept(2)))
                Assert.Equal("Log.mdb", Zip.Entries.Single.FileName)
            End Using
            Assert.NotEqual(DBNull.Value, Common.LogDB.SQLScalar("SELECT LastBackup FROM DBInfo"))

            Settings.SaveString("Backup", "Location", IO.Path.Combine(Folder, "missing"))
            Assert.False(Backup.PerformBackup())

            Backup.QuickBackup()
            Assert.Equal("logbook", IO.File.ReadAllText(IO.Path.Combine(Folder, "Log.bak")))
        Finally
            Common.LogDB.CloseDB()
            Common.LogDB = SavedDB
            Common.LogFile = SavedLogFile
            Settings.SaveString("Backup", "Location", Saved(0))
            Settings.SaveString("Backup", "History", Saved(1))
            Settings.SaveString("Backup", "Zip", Saved(2))
            IO.Directory.Delete(Folder, True)
        End Try
    End Sub
End Class
