' Finds the local sync folder for OneDrive (formerly SkyDrive) and switches file attributes on the
' top-level files of ObtavanFolder. The parameterless constructor passes the folder found by
' GetSkydriveFolder to the Dropbox base constructor, then overwrites the base class's website
' strings. The folder lookup first tries two folder names next to the Documents folder, then two
' registry UserFolder values, and returns an empty string when none of them exists. The attribute
' methods read and write ObtavanFolder, which the base class holds, and change only its direct
' files and the folder itself, never its subfolders.
Imports System.IO
Imports Microsoft.Win32

Namespace Alrevo.Sync
    Public Class Skydrive : Inherits Dropbox
        Public Sub New()
            ' The folder is resolved once, at construction, and an empty result is passed to the
            ' base constructor unchanged.
            Me.New(Skydrive.GetSkydriveFolder)
        End Sub
        Public Sub New(ByVal SkydriveFolder As String)
            MyBase.New(SkydriveFolder)
            ' These are assigned after MyBase.New, so they replace whatever the base constructor
            ' put in the same fields.
            m_Website = "http://www.onedrive.com"
            m_RegisterUrl = "http://go.microsoft.com/fwlink/?LinkId=215135"
            m_ProfileUrl = "https://onedrive.live.com/"
            m_WebsiteName = "OneDrive"
        End Sub
        Public Shared Function GetSkydriveFolder() As String
            'Get Skydrive folder
            Dim m_SkydriveFolder As String = System.IO.Directory.GetParent(Tools.File.GetSpecialFolder(Environment.SpecialFolder.MyDocuments)).ToString + "\SkyDrive"
            If Not Directory.Exists(m_SkydriveFolder) Then
                m_SkydriveFolder = System.IO.Directory.GetParent(Tools.File.GetSpecialFolder(Environment.SpecialFolder.MyDocuments)).ToString + "\OneDrive"
            End If
            If Not Directory.Exists(m_SkydriveFolder) Then
                ' Clearing the path here leaves the registry branch below as the only remaining
                ' source.
                m_SkydriveFolder = ""
            End If
            If m_SkydriveFolder = "" Then
                ' The "" default makes GetValue return an empty string when the value is missing,
                ' but it returns Nothing when the key is absent, hence the null check.
                ' Directory.Exists("") is False, so an empty value falls through to the next key.
                Dim v As Object = Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\SkyDrive", "UserFolder", "")
                If v IsNot Nothing Then
                    If Directory.Exists(v.ToString()) Then
                        Return v.ToString
                    End If
                End If
                v = Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\OneDrive", "UserFolder", "")
                If v IsNot Nothing Then
                    If Directory.Exists(v.ToString()) Then
                        Return v.ToString
                    End If
                End If
                ' Getting here means every candidate failed, so the result is the empty string.
                Return m_SkydriveFolder
            Else
                Return m_SkydriveFolder
            End If
        End Function
        Public Overrides Function GetAccountName() As String
            ' No account name is looked up for this service, so callers always get an empty
            ' string.
            Return ""
        End Function
        ''' <summary>
        ''' Returns False as soon as one top-level file carries the Offline flag. Returns True when
        ''' ObtavanFolder is Nothing or missing, or when not on Windows 8.1.
        ''' </summary>
        Public Function FolderIsOffline() As Boolean
            If Tools.SystemTools.RunsOnWin81 Then
                'Check files in folder
                Dim attributes As FileAttributes
                Dim Files As String()
                ' Only direct files are listed, so subfolders are never checked. An existing but
                ' empty folder yields True.
                If ObtavanFolder IsNot Nothing AndAlso Directory.Exists(ObtavanFolder) Then
                    Files = Directory.GetFiles(ObtavanFolder)
                Else
                    Return True
                End If
                Dim filePath As String
                For Each filePath In Files
                    attributes = File.GetAttributes(filePath)
                    If (attributes And System.IO.FileAttributes.Offline) = System.IO.FileAttributes.Offline Then
                        Return False
                    End If
                Next
                Return True
            Else
                Return True
            End If
        End Function
        Public Sub SetFilesOffline()
            Dim attributes As FileAttributes
            ' Directory.GetFiles throws if ObtavanFolder is Nothing or missing; FolderIsOffline
            ' guards both cases, but this method does not.
            Dim Files As String() = Directory.GetFiles(ObtavanFolder)
            Dim filePath As String
            For Each filePath In Files
                attributes = File.GetAttributes(filePath)
                attributes = Me.MakeOffline(attributes)
                File.SetAttributes(filePath, attributes)
            Next
            'Set folder offline
            attributes = File.GetAttributes(ObtavanFolder)
            ' The folder's own Offline bit is cleared here and set in SetFilesOnline, while its
            ' files get the bits from MakeOffline and MakeOnline respectively.
            attributes = attributes And Not System.IO.FileAttributes.Offline
            File.SetAttributes(ObtavanFolder, attributes)
        End Sub
        Public Sub SetFilesOnline()
            Dim attributes As FileAttributes
            Dim Files As String() = Directory.GetFiles(ObtavanFolder)
            Dim filePath As String
            For Each filePath In Files
                attributes = File.GetAttributes(filePath)
                attributes = Me.MakeOnline(attributes)
                File.SetAttributes(filePath, attributes)
            Next
            'Set folder online
            attributes = File.GetAttributes(ObtavanFolder)
            attributes = attributes Or System.IO.FileAttributes.Offline
            File.SetAttributes(ObtavanFolder, attributes)

        End Sub
        ''' <summary>
        ''' All other bits are kept, e.g. ReadOnly|Hidden|Offline becomes ReadOnly.
        ''' </summary>
        Private Function MakeOffline(ByVal attributes As FileAttributes) As FileAttributes
            attributes = attributes And Not FileAttributes.Hidden
            attributes = attributes And Not FileAttributes.System
            attributes = attributes And Not System.IO.FileAttributes.SparseFile
            attributes = attributes And Not System.IO.FileAttributes.ReparsePoint
            attributes = attributes And Not FileAttributes.Offline
            Return attributes
        End Function
        ''' <summary>
        ''' This is the mirror of MakeOffline and ORs in the same five flags, e.g. Archive becomes
        ''' Archive|Hidden|System|SparseFile|ReparsePoint|Offline before SetFilesOnline writes it.
        ''' </summary>
        Private Function MakeOnline(ByVal attributes As FileAttributes) As FileAttributes
            attributes = attributes Or FileAttributes.Hidden
            attributes = attributes Or FileAttributes.System
            attributes = attributes Or System.IO.FileAttributes.SparseFile
            attributes = attributes Or System.IO.FileAttributes.ReparsePoint
            attributes = attributes Or FileAttributes.Offline
            Return attributes
        End Function
    End Class
End Namespace
