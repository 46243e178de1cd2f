' Copies the logbook database to a backup folder or shares it. PerformBackup reads the location,
' history count and zip flag from Settings and writes a timestamped copy, either zipped or as
' .mdb. It then records the backup time in the DBInfo table and deletes the oldest timestamped
' files beyond the history count. QuickBackup keeps a single .bak copy beside the logbook, and
' ShareLogbook passes the logbook, optionally zipped into the app-data folder, to the Share UI.
Imports System.IO
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Input
Imports Ionic.Zip
Imports Alrevo

Namespace Alrevo.Tools
Public Class Backup

    Public Shared Function PerformBackup() As Boolean
        Dim BackupPath As String = Alrevo.Settings.GetString("Backup", "Location", "")
        ' CInt throws if the History setting does not hold a number.
        Dim NoOfBackups As Integer = CInt(Alrevo.Settings.GetString("Backup", "History", "5"))
        Dim Zip As Boolean = Converter.Format.ToBoolean(Alrevo.Settings.GetString("Backup", "Zip", "0"))
        Dim FileList As List(Of String)

        'Make sure the path exists
        If Not Directory.Exists(BackupPath) Then
            Return False
        End If

        'Add a trailing backslash if missing
        BackupPath = File.AddBackSlash(BackupPath)
        Dim LogFile = Common.LogFile
        Dim FileBaseName As String = File.FileOnly(LogFile, True)
        ' The yyyyMMddHHmmss stamp is always 14 digits, so names sort chronologically as text and
        ' the pruning step can recognise them by length.
        Dim DestFile As String = BackupPath & FileBaseName & DateAndTime.Now.ToString("yyyyMMddHHmmss")

        'Save differently depending on zipped or not
        If Zip Then
            DestFile = DestFile & ".zip"
            ' Two backups within the same second map to one name; the second is skipped rather
            ' than overwriting the first.
            If Not IO.File.Exists(DestFile) Then
                'Save to a zip file
                Dim oZip As New ZipFile(DestFile)
                oZip.AddFile(LogFile, "")
                oZip.Save()
            End If
        Else
            'Copy the logbook file
            DestFile = DestFile & ".mdb"
            If Not IO.File.Exists(DestFile) Then
                IO.File.Copy(LogFile, DestFile)
            End If
        End If

        'Update database with information about the last backup
        Dim sSQL As String = String.Format("UPDATE DBInfo SET LastBackup='{0}', Updated='{1}'", DateAndTime.Now, DateTime.UtcNow)
        Common.LogDB.SQLQuery(sSQL)

        ' The pattern is the base name, 14 single-character wildcards and a three-character
        ' extension, so .zip and .mdb backups count toward the same history limit.
        FileList = New List(Of String)(Directory.GetFiles(BackupPath, FileBaseName & "??????????????.???"))
        ' All names share one prefix, so an ordinal sort puts the oldest stamp first.
        FileList.Sort()
        'Delete old files
        Do While FileList.Count > NoOfBackups
            'Make sure no rogue logs are deleted.
            Try
                ' A '?' in a search pattern can also match nothing, so only names exactly 14
                ' characters longer than the base are deleted; for example, base "Log" needs a
                ' 17-character name. The entry is removed from the list even when it is skipped or
                ' the delete fails, so the loop always ends.
                If File.FileOnly(FileList.Item(0), True).Length = FileBaseName.Length + 14 Then
                    IO.File.Delete(FileList.Item(0))
                End If
            Catch ex As Exception
            End Try
            FileList.RemoveAt(0)
        Loop
        Return True
    End Function

    Public Shared Sub QuickBackup()
        Try
            ' Overwrite is True, so only the latest quick copy is kept; any failure is swallowed.
            IO.File.Copy(Common.LogFile, IO.Path.ChangeExtension(Common.LogFile, ".bak"), True)
        Catch ex As Exception
            'Ignore any errors
        End Try
    End Sub

    Public Shared Sub ShareLogbook(ByVal Parent As Window, ByVal ZipFiles As Boolean)
        Dim sFile As String
        Dim shrObj As Share

        If Share.IsSupported() Then
            shrObj = New Share((New WindowInteropHelper(Parent)).Handle, File.FileOnly(Common.LogFile))

            If (ZipFiles = True) Then
                Parent.Cursor = Cursors.Wait
                ' An older zip with the same name is deleted first, so the shared archive holds
                ' only the current logbook.
                sFile = Common.AppDataPath & File.FileOnly(Common.LogFile, True) & ".zip"
                If (IO.File.Exists(sFile) = True) Then IO.File.Delete(sFile)
                Dim oZip As New ZipFile(sFile)
                oZip.AddFile(Common.LogFile, "")
                oZip.Save()
                Parent.Cursor = Nothing
            Else
                sFile = Common.LogFile
            End If
            shrObj.Description = File.PathOnly(Common.LogFile)
            shrObj.SharedFilePath = sFile
            shrObj.ShowShareUI()
        Else
            MessageBox.Show("Sharing is only supported on Windows 8 or higher.", "Share", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub
End Class
End Namespace
