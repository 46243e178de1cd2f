' Holds the form's state: user and profile text and images, a local table, a refresh flag, and a
' Dilogs object whose events the form can handle.
Namespace Alrevo
Partial Public Class frmDilogs

#Region "Members"

    ''' <summary>
    ''' The progress dialog for syncing
    ''' </summary>
    Private frmProgress As frmExportProgress

    ''' <summary>
    ''' WithEvents lets this class's methods handle the object's events through Handles clauses.
    ''' </summary>
    Public WithEvents clsDilogs As New Sync.Dilogs.Dilogs

    Private strContent As String

    Private strUserInfo1 As String = ""
    Private strUserInfo2 As String = ""
    Private strProfile As String = ""
    Private ProfileImage As Image
    Private UserImage As Image

    Private LocalDiveTable As DataTable

    Private RefreshProfileTask As Boolean = False

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
End Namespace
