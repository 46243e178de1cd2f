Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports Alrevo.Common
Imports Alrevo.Converter


Namespace Alrevo
Public Class Settings
	Public Shared ReadOnly RootFolder = "Alrevo60"
	Public Shared ReadOnly RegistryRoot As String = "HKEY_CURRENT_USER\Software\Alrevo\Alrevo60\"
	Public Shared ReadOnly SerializationRoot As String = AppDataPath

#Region "Registry"

	''' <summary>
	''' Returns a String stored in the registry
	''' </summary>
	''' <param name="Category">The name of the registry subkey</param>
	''' <param name="ValueName">The name of the value</param>
	Public Shared Function GetString(Category As String, ValueName As String) As String

		Dim Result As Object
		' GetValue returns Nothing when the subkey does not exist and "" when only the value is
		' missing, so both cases give an empty string.
		Result = Registry.GetValue(RegistryRoot + Category, ValueName, "")

		If IsNothing(Result) Then
			Return ""
		End If

		Return Result.ToString

	End Function

	''' <summary>
	''' Returns a String stored in the registry
	''' </summary>
	''' <param name="Category">The registry subkey</param>
	''' <param name="ValueName">The value name</param>
	''' <param name="DefaultValue">A default value to be returned if the setting does not yet exist</param>
	Public Shared Function GetString(Category As String, ValueName As String, DefaultValue As String) As String
		Dim Result As Object
		' A missing subkey gives Nothing rather than the default, hence the second check.
		Result = Registry.GetValue(RegistryRoot + Category, ValueName, DefaultValue)

		If IsNothing(Result) Then
			Return DefaultValue
		End If

		Return Result.ToString
	End Function

	''' <summary>
	''' Returns all string values in one registry subkey
	''' </summary>
	Public Shared Function GetAllStrings(Category As String) As String()
		Using Base As RegistryKey = GetRootKey()
			Dim Root = Base.OpenSubKey(Category)
			' Creates a missing category, so the caller gets an empty array instead of Nothing.
			If Root Is Nothing Then Root = Base.CreateSubKey(Category)
			Using Root
				Return Root.GetValueNames
			End Using
		End Using
	End Function


	''' <summary>
	''' Saves a new value in the registry
	''' </summary>
	''' <param name="Category">The name of the registry subkey</param>
	''' <param name="ValueName">The name of the value</param>
	''' <param name="Value">The value itself</param>
	Public Shared Sub SaveString(Category As String, ValueName As String, Value As String)
		Registry.SetValue(RegistryRoot + Category, ValueName, ToNormalString(Value))
	End Sub

	''' <summary>
	''' Deletes a complete registry subkey
	''' </summary>
	Public Shared Sub DeleteAll(Category As String)
		Using Root As RegistryKey = GetRootKey()
			Try
				' DeleteSubKeyTree throws when the subkey is absent; that case is ignored.
				Root.DeleteSubKeyTree(Category)
			Catch ex As Exception
			End Try
		End Using
	End Sub

	Public Shared Sub DeleteSetting(Category As String, ValueName As String)
		Dim Base As RegistryKey = GetRootKey()
		' Opened writable because DeleteValue needs write access.
		Dim Root As RegistryKey = Base.OpenSubKey(Category, True)
		Base.Close()
		If Not Root Is Nothing Then
			Try
				Root.DeleteValue(ValueName)
			Catch ex As Exception

			End Try
			Root.Close()
		End If
	End Sub

#End Region


#Region "XML"

	Public Shared Sub LoadConfigFile(ByRef Obj As Object, ObjType As Type, ConfigFilename As String)
		Dim s As IO.Stream = Nothing
		Dim LoadedObject As Object = Nothing
		ConfigFilename = SerializationRoot + ConfigFilename

		Try
			If IO.File.Exists(ConfigFilename) Then
				Dim Ser As New XmlSerializer(ObjType)
				s = IO.File.Open(ConfigFilename, IO.FileMode.Open, IO.FileAccess.Read)

				LoadedObject = Ser.Deserialize(s)

				If LoadedObject IsNot Nothing Then
					' Obj is only replaced when deserialization yields an object.
					Obj = LoadedObject
				End If
				s.Close()
			End If
		Catch ex As Exception
			If Not IsNothing(s) Then s.Close()
			' An unreadable file is deleted, so later loads skip it and Obj keeps the caller's
			' defaults.
			If IO.File.Exists(ConfigFilename) Then IO.File.Delete(ConfigFilename)
		End Try

	End Sub

	Public Shared Sub SaveConfigFile(Obj As Object, ObjType As Type, ConfigFilename As String)
		Dim s As IO.Stream = Nothing
		Dim Failed As Boolean = False
		ConfigFilename = SerializationRoot + ConfigFilename

		Try
			Dim Ser As New XmlSerializer(ObjType)

			' FileMode.Create truncates an existing file, so a failed Serialize leaves a partial
			' file; the block below deletes it.
			s = IO.File.Open(ConfigFilename, IO.FileMode.Create, IO.FileAccess.Write)
			Ser.Serialize(s, Obj)
			s.Close()
		Catch ex As Exception
			If Not IsNothing(s) Then s.Close()
			Failed = True
		End Try

		If Failed Then
			'delete broken file
			Try
				If IO.File.Exists(ConfigFilename) Then IO.File.Delete(ConfigFilename)
			Catch ex As Exception

			End Try
		End If
	End Sub

#End Region


	Private Shared Function GetRootKey() As RegistryKey

		Dim Path As String
		' Strips the hive name from RegistryRoot so the rest ("Software\Alrevo\Alrevo60\")
		' can be opened relative to HKEY_CURRENT_USER.
		Path = RegistryRoot.Substring(RegistryRoot.IndexOf("\") + 1)

		Dim key As RegistryKey
		key = Registry.CurrentUser.OpenSubKey(Path, True)
		If IsNothing(key) Then key = Registry.CurrentUser.CreateSubKey(Path)

		Return key
	End Function

	Public Shared Sub CopySettings50()
		Dim CopiedSetting As Boolean
		Dim Source, Dest As RegistryKey

		' The flag is saved only after the copy, so a copy that throws is retried on the next
		' start.
		CopiedSetting = ToBoolean(Settings.GetString("Start", "Settings50Copied", "0"))
		Source = Registry.CurrentUser.OpenSubKey("Software\Alrevo\Alrevo50")
		Dest = Registry.CurrentUser.OpenSubKey("Software\Alrevo\Alrevo60", True)
		If Not Source Is Nothing AndAlso Not CopiedSetting Then
			Dim ObtaVanRoot As RegistryKey
			ObtaVanRoot = Registry.CurrentUser.OpenSubKey("Software\Alrevo")
			If Dest IsNot Nothing Then Dest.Close()
			Dest = Registry.CurrentUser.CreateSubKey("Software\Alrevo")
			CopyKey(ObtaVanRoot, "Alrevo50", Dest, "Alrevo60")
			ObtaVanRoot.Close()

			SaveString("Start", "Settings50Copied", "1")
			SaveString("Logbook", "LayoutFile", "") 'Copying own layout file made no sense
		End If
		If Source IsNot Nothing Then Source.Close()
		If Dest IsNot Nothing Then Dest.Close()
	End Sub
	Public Shared Function RenameSubKey(ParentKey As RegistryKey, SubKeyName As String, NewSubKeyName As String) As Boolean

		CopyKey(ParentKey, SubKeyName, ParentKey, NewSubKeyName)
		' The source is deleted only after CopyKey returns without throwing.
		ParentKey.DeleteSubKeyTree(SubKeyName)

		Return True
	End Function
	Public Shared Function CopyKey(SourceParent As RegistryKey, SourceKeyName As String, DestParent As RegistryKey, DestKeyName As String) As Boolean
		' CreateSubKey also opens an existing key, so copied values overwrite same-named ones and
		' other destination values stay.
		Using DestKey As RegistryKey = DestParent.CreateSubKey(DestKeyName)
			Using SourceKey As RegistryKey = SourceParent.OpenSubKey(SourceKeyName)

				RecurseCopyKey(SourceKey, DestKey)

			End Using
		End Using

		Return True
	End Function

	Private Shared Sub RecurseCopyKey(ByVal sourceKey As RegistryKey, ByVal destinationKey As RegistryKey)

		' copy values
		For Each name As String In sourceKey.GetValueNames()
			Dim objValue As Object = sourceKey.GetValue(name)
			' Keeping the value kind stops numeric and binary values becoming strings.
			Dim valKind As RegistryValueKind = sourceKey.GetValueKind(name)
			destinationKey.SetValue(name, objValue, valKind)
		Next

		' copy sub keys
		For Each keyName As String In sourceKey.GetSubKeyNames()
			Using sourceSubkey As RegistryKey = sourceKey.OpenSubKey(keyName)
				Using destSubkey As RegistryKey = destinationKey.CreateSubKey(keyName)
					RecurseCopyKey(sourceSubkey, destSubkey)
				End Using
			End Using
		Next

	End Sub

End Class
End Namespace
