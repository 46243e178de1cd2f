Imports Alrevo.Sync

' Job: sync the logbook through a cloud folder (Sync.Dropbox and its kin). The export and import
' themselves (Export.SQLite, Import.SQLite) need WPF and an Access logbook, which Mono lacks: what
' runs here is finding the sync client's folder and setting up the program's folder in it.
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

End Class
