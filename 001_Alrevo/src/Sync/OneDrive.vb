Namespace Alrevo.Sync
	Public Class OneDrive
		Inherits Dropbox

		Public Sub New()
			Me.New(GetOneDriveFolder())
		End Sub

		Public Sub New(OneDriveFolder As String)
			MyBase.New(OneDriveFolder)
			m_Website = "https://www.onedrive.com"
			m_RegisterUrl = "https://go.microsoft.com/fwlink/p/?LinkID=2116067"
			m_ProfileUrl = "https://www.onedrive.com"
			m_WebsiteName = "OneDrive"
		End Sub


		''' <summary>
		''' Order: saved setting, then "SkyDrive" and "OneDrive" beside the Documents folder, then
		''' the registry. Any exception gives "", so callers must treat "" as not found.
		''' </summary>
		Public Shared Function GetOneDriveFolder() As String
			Try
				Dim Folder As String

				'1. Try to get the cloud folder from the settings
				Folder = Settings.GetString("Sync", "FolderOneDrive", "")
				If IO.Directory.Exists(Folder) Then
					Return Folder
				End If

				'2. Look for the default directory
				Folder = IO.Directory.GetParent(Tools.File.GetSpecialFolder(Environment.SpecialFolder.MyDocuments)).ToString + "\SkyDrive"
				' SkyDrive is checked first, so it wins when both folders exist.
				If IO.Directory.Exists(Folder) = False Then Folder = IO.Directory.GetParent(Tools.File.GetSpecialFolder(Environment.SpecialFolder.MyDocuments)).ToString + "\OneDrive"
				If IO.Directory.Exists(Folder) = False Then Folder = ""

				'3. Ask OneDrive about its root directory
				If Folder = "" Then
					Dim Val As Object
					' The SkyDrive key is tried before the OneDrive key. GetValue gives Nothing
					' when the key is missing and "" when only the value is missing, so both cases
					' are checked.
					Val = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\SkyDrive", "UserFolder", "")
					If Val IsNot Nothing AndAlso IO.Directory.Exists(Val.ToString) Then Return Val.ToString
					Val = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\OneDrive", "UserFolder", "")
					If Val IsNot Nothing AndAlso IO.Directory.Exists(Val.ToString) Then Return Val.ToString
					Return Folder
				Else
					Return Folder
				End If
			Catch ex As Exception
				Return ""
			End Try
		End Function

		Public Overrides Function GetAccountName() As String
			Return ""
		End Function

		''' <summary>
		'''     Check if all files in the ObtavanFolder are set to offline.
		''' </summary>
		Public Function FolderIsOffline() As Boolean
			' Attributes are only checked on Windows 8.1. On any other system the result is always
			' True.
			If Tools.SystemTools.RunsOnWin81() Then
				Dim OneDriveFiles As String()
				' A missing or unset ObtavanFolder counts as offline.
				If ObtavanFolder IsNot Nothing AndAlso IO.Directory.Exists(ObtavanFolder) Then
					OneDriveFiles = IO.Directory.GetFiles(ObtavanFolder)
				Else
					Return True
				End If

				For Each File As String In OneDriveFiles
					' One file carrying the Offline attribute is enough to report the folder as
					' not offline.
					If (IO.File.GetAttributes(File) And IO.FileAttributes.Offline) = IO.FileAttributes.Offline Then
						Return False
					End If
				Next
				Return True
			Else
				Return True
			End If
		End Function

		''' <summary>
		'''     Sets all files in the ObtavanFolder to offline.
		'''     Does NOT change the folder's offline state.
		''' </summary>
		Public Sub SetFilesOffline()
			Dim attributes As IO.FileAttributes
			' Only top-level files are changed. GetFiles throws if ObtavanFolder is missing or
			' Nothing.
			For Each fil As String In IO.Directory.GetFiles(ObtavanFolder)
				attributes = IO.File.GetAttributes(fil)
				attributes = MakeOffline(attributes)
				IO.File.SetAttributes(fil, attributes)
			Next
			' The folder's own Offline flag is cleared after its files are changed.
			attributes = IO.File.GetAttributes(ObtavanFolder)
			attributes = attributes And Not IO.FileAttributes.Offline
			IO.File.SetAttributes(ObtavanFolder, attributes)
		End Sub

		''' <summary>
		'''     Sets all files in the ObtavanFolder to online.
		'''     Does NOT change the folder's offline state.
		''' </summary>
		Public Sub SetFilesOnline()
			Dim attributes As IO.FileAttributes
			For Each fil As String In IO.Directory.GetFiles(ObtavanFolder)
				attributes = IO.File.GetAttributes(fil)
				attributes = MakeOnline(attributes)
				IO.File.SetAttributes(fil, attributes)
			Next
			' The folder's own Offline flag is set after its files are changed.
			attributes = IO.File.GetAttributes(ObtavanFolder)
			attributes = attributes Or IO.FileAttributes.Offline
			IO.File.SetAttributes(ObtavanFolder, attributes)
		End Sub

		''' <summary>
		'''     Adds the attributes for available offline
		''' </summary>
		Private Function MakeOffline(ByVal attributes As IO.FileAttributes) As IO.FileAttributes
			' Clears exactly the five flags that MakeOnline sets, so the two functions undo each
			' other on these bits.
			attributes = attributes And Not IO.FileAttributes.Hidden
			attributes = attributes And Not IO.FileAttributes.System
			attributes = attributes And Not IO.FileAttributes.SparseFile
			attributes = attributes And Not IO.FileAttributes.ReparsePoint
			attributes = attributes And Not IO.FileAttributes.Offline
			Return attributes
		End Function

		''' <summary>
		'''     Removes the attributes for available offline
		''' </summary>
		Private Function MakeOnline(ByVal attributes As IO.FileAttributes) As IO.FileAttributes
			attributes = attributes Or IO.FileAttributes.Hidden
			attributes = attributes Or IO.FileAttributes.System
			attributes = attributes Or IO.FileAttributes.SparseFile
			attributes = attributes Or IO.FileAttributes.ReparsePoint
			attributes = attributes Or IO.FileAttributes.Offline
			Return attributes
		End Function

	End Class
End Namespace
