Imports Alrevo.Sync

' Job: sync the logbook through a cloud folder (Sync.Dropbox and its kin). The export and import
' themselves (Export.SQLite, Import.SQLite) need WPF and an Access logbook, which Mono lacks: what
' runs here is finding the sync client's folder, setting up the program's folder in it and choosing
' the file that a download imports.
<Collection("Common")>
Public Class SyncCloudFolderTests

    <Fact>
    Public Sub TheFolderSetInTheSettingsHoldsTheSyncFolder()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "AlrevoCloud" & Guid.NewGuid.ToString("N"))
        Dim Saved As String = Settings.GetString("Sync", "FolderDropbox", "")
        IO.Directory.CreateDirectory(Folder)
        Try
            Settings.SaveString("Sync", "FolderDropbox", Folder)
            Assert.Equal(Folder, Dropbox.GetDropboxFolder())

            Dim Cloud As New Dropbox()
            Assert.True(Cloud.SyncClientInstalled())
            Assert.True(IO.Directory.Exists(Cloud.ObtavanFolder))
            Assert.False(Cloud.SyncInfo.Available)
            ' The sync object watches its folder: the watcher stops before the folder goes.
            CType(GetType(Dropbox).GetField("_FileW", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Cloud), IO.FileSystemWatcher).Dispose()

            ' A setting that names no folder is passed over.
            Settings.SaveString("Sync", "FolderDropbox", IO.Path.Combine(Folder, "missing"))
            Assert.NotEqual(IO.Path.Combine(Folder, "missing"), Dropbox.GetDropboxFolder())
        Finally
            Settings.SaveString("Sync", "FolderDropbox", Saved)
            IO.Directory.Delete(Folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub DownloadImportsTheFileTheIndexNames()
        Using Log As New TestLogbook
            Dim UUID As String = Guid.NewGuid.ToString("D").ToUpper()
            Common.LogDB.SQLQuery("ALTER TABLE DBInfo ADD COLUMN UUID TEXT")
            Common.LogDB.SQLQuery("UPDATE DBInfo SET UUID=?", UUID)
            Dim Folder As String = IO.Path.Combine(Log.Folder, "Obtavan")
            IO.Directory.CreateDirectory(Folder)
            ' The sync folder holds a stale copy named after the local logbook and the one the index names.
            IO.File.WriteAllText(IO.Path.Combine(Folder, "Log.sql"), "")
            IO.File.WriteAllText(IO.Path.Combine(Folder, "Other.sql"), "")
            IO.File.WriteAllText(IO.Path.Combine(Folder, "ObtavanSync.xml"), "<Sync Version=""1.0""><File UUID=""" & UUID & """><AccessFilename>Other.mdb</AccessFilename><SqliteFilename>Other.sql</SqliteFilename><MD5 /><DeviceName>PC</DeviceName><Updated>2020-01-01T10:00:00</Updated><FileSize>0</FileSize><WPPushURL /></File></Sync>")

            Dim Cloud As New Dropbox(Log.Folder)
            Assert.True(Cloud.SyncInfo.Available)
            Dim Done As New Threading.ManualResetEventSlim
            AddHandler Cloud.TransferComplete, Sub() Done.Set()
            AddHandler Cloud.ErrorOccurred, Sub(Message) Done.Set()
            Cloud.ImportFromCloud()
            Assert.True(Done.Wait(20000))
            Dim Importer = CType(GetType(Dropbox).GetField("_clsSQLiteImp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Cloud), Alrevo.Import.SQLite)
            Assert.Equal("Other.sql", IO.Path.GetFileName(Importer.ImportFile))
            CType(GetType(Dropbox).GetField("_FileW", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Cloud), IO.FileSystemWatcher).Dispose()
        End Using
    End Sub

End Class
