Namespace Alrevo
Partial Public Class frmWeb

    ''' <summary>
    ''' Sync target stored in frmWeb.SyncType; the Loaded handler branches on it to build the
    ''' matching client.
    ''' </summary>
    Public Enum eSyncType
        OneDrive
        Dropbox
        GDrive
        iCloud
        OwnCloud
        Obtavans
        Diveboard
        Uemis
        MySQL
        DAN
        Deepblu
    End Enum

    ''' <summary>
    ''' Set by whichever button was clicked, before a transfer starts.
    ''' </summary>
    Public Enum eSycnDirection
        Upload
        Download
    End Enum

End Class
End Namespace
