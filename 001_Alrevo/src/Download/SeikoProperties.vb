' Holds the device and downloader details gathered during a download, exposed through
' IDiveComputer and marked up for display in a property grid. The Seiko class fills Vendor, Model
' and Version from the imported output file, and fills the downloader fields from lines the child
' process prints.
Imports System.ComponentModel
Imports Alrevo

Namespace Alrevo.Download

    Public Class SeikoProperties
        Implements IDiveComputer

        Private m_Vendor As String
        Private m_Model As String
        Private m_Version As String
        Private m_DownloaderCopyright As String
        Private m_DownloaderVersion As String
        Private m_DownloaderBuild As DateTime

        ''' <summary>
        ''' Leaves every field unset, so the strings start as Nothing and DownloaderBuild starts as
        ''' the default Date until a download fills them.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' ReadOnly(True) only stops editing in a property grid. Code can still set the value,
        ''' which is how the downloader fills it.
        ''' </summary>
        <[ReadOnly](True), Category("Computer Information")> _
        Public Property Vendor() As String Implements IDiveComputer.Vendor
            Get
                Return m_Vendor
            End Get
            Set(ByVal value As String)
                m_Vendor = value
            End Set
        End Property

        <Category("Computer Information"), [ReadOnly](True)> _
        Public Property Model() As String Implements IDiveComputer.Model
            Get
                Return m_Model
            End Get
            Set(ByVal value As String)
                m_Model = value
            End Set
        End Property

        <[ReadOnly](True), Category("Computer Information")> _
        Public Property Version() As String Implements IDiveComputer.Version
            Get
                Return m_Version
            End Get
            Set(ByVal value As String)
                m_Version = value
            End Set
        End Property

        ''' <summary>
        ''' Hidden from property grids, unlike the other downloader fields, but still available
        ''' through IDiveComputer.
        ''' </summary>
        <Browsable(False)> _
        Public Property DownloaderCopyright() As String Implements IDiveComputer.DownloaderCopyright
            Get
                Return m_DownloaderCopyright
            End Get
            Set(ByVal value As String)
                m_DownloaderCopyright = value
            End Set
        End Property

        <Category("Computer Information"), [ReadOnly](True)> _
        Public Property DownloaderVersion() As String Implements IDiveComputer.DownloaderVersion
            Get
                Return m_DownloaderVersion
            End Get
            Set(ByVal value As String)
                m_DownloaderVersion = value
            End Set
        End Property

        ''' <summary>
        ''' Stays at the default Date unless the process prints a Build: line.
        ''' </summary>
        <[ReadOnly](True), Category("Computer Information")> _
        Public Property DownloaderBuild() As Date Implements IDiveComputer.DownloaderBuild
            Get
                Return m_DownloaderBuild
            End Get
            Set(ByVal value As Date)
                m_DownloaderBuild = value
            End Set
        End Property
    End Class

End Namespace
