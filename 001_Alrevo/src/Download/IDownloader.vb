' Read-only contract for a dive-computer download: the computer's name, the downloaded Dive list,
' the count and the SkipComputerInfo flag.
Imports Alrevo.Logbook

Namespace Alrevo.Download

    Public Interface IDownloader

        ReadOnly Property DiveComputerName As String
        ReadOnly Property DiveList As List(Of Dive)
        ReadOnly Property DivesDownloaded As Integer
        ReadOnly Property SkipComputerInfo As Boolean

    End Interface

End Namespace
