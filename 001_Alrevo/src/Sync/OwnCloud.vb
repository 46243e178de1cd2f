Namespace Alrevo.Sync
	Public Class OwnCloud
		Inherits Dropbox

		Public Sub New()
			Me.New(GetLocalFolder())
		End Sub

		Public Sub New(LocalFolder As String)
			MyBase.New(LocalFolder)
			m_Website = "https://owncloud.org"
			m_RegisterUrl = "https://owncloud.org"
			m_ProfileUrl = "https://owncloud.org"
			m_WebsiteName = "ownCloud"
		End Sub

		''' <summary>
		''' Order: saved setting first, then an "ownCloud" folder beside the Documents folder, then
		''' the ownCloud client config. Returns "" when none exists. Directory.Exists is false for
		''' "", so an empty setting falls through.
		''' </summary>
		Public Shared Function GetLocalFolder() As String
			Dim DefaultFolder As String
			Dim Folder As String

			'1. Try to get the cloud folder from the settings
			Folder = Settings.GetString("Sync", "FolderOwnCloud", "")
			If IO.Directory.Exists(Folder) Then
				Return Folder
			End If

			'2. Look for a default directory
			DefaultFolder = IO.Directory.GetParent(Tools.File.GetSpecialFolder(Environment.SpecialFolder.MyDocuments)).ToString() + "\ownCloud"
			If IO.Directory.Exists(DefaultFolder) = False Then DefaultFolder = ""

			'3. Check if ownCloud set a different local sync folder in the settings, 
			'	although this ist not where ownCloud actually stores the synched data
			If DefaultFolder = "" Then
				Folder = Tools.File.GetSpecialFolder(Environment.SpecialFolder.LocalApplicationData) + "\ownCloud\folders\ownCloud"
				If IO.File.Exists(Folder) Then
					Dim ConfigText As String() = IO.File.ReadAllLines(Folder)
					Folder = ""
					' The loop reuses Folder as its variable, so Folder holds a config line from
					' here on.
					For Each Folder In ConfigText
						If Folder.StartsWith("localPath=") Then
							' Keeps the text after the first "=", e.g. "localPath=D:\Cloud" gives
							' "D:\Cloud".
							Folder = Folder.Substring(Folder.IndexOf("=") + 1)
							Exit For
						End If
					Next
				Else
					Folder = ""
				End If
				If IO.Directory.Exists(Folder) Then Return Folder
				Return DefaultFolder
			End If

			Return DefaultFolder
		End Function


		Public Overrides Function GetAccountName() As String
			Return ""
		End Function

	End Class
End Namespace
