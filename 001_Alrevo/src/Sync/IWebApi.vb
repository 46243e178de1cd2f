' Contract for a dive website client. Credentials and proxy settings configure the connection, and
' DiveTable, DiveResult and DiveList carry dive data. Read-only members expose the download count,
' the selected dive, the profile image with its size and URL, the registration URL, the site names
' and an error log.
Imports Alrevo.Logbook

Namespace Alrevo.Sync

    Public Interface IWebApi

        Property Username As String
        Property Password As String
        ReadOnly Property Website As String

        Property DiveTable As DataTable
        Property DiveResult As Logbook.Dive
        Property DiveList As List(Of Logbook.Dive)

        Property ProxySetting As WebAPI.eProxySetting
        Property ProxyHost As String
        Property ProxyPort As Integer
        Property ProxyUsername As String
        Property ProxyPassword As String

        ReadOnly Property DivesDownloaded As Integer

        ReadOnly Property SelectedDive As Logbook.Dive
        ReadOnly Property ProfileImage As System.Drawing.Image
        ''' <summary>
        ''' This is the WPF Size type, which holds doubles, not a System.Drawing size, even though
        ''' ProfileImage is a System.Drawing.Image.
        ''' </summary>
        ReadOnly Property ProfileImageSize As System.Windows.Size
        ReadOnly Property ProfileUrl As String
        ReadOnly Property RegisterUrl As String
        ReadOnly Property WebsiteName As String
        ReadOnly Property ErrorLog As String

    End Interface

End Namespace
