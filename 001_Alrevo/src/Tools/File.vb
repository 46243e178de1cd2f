' Static helpers for working with files and folders. They split and check paths, format sizes,
' look up the Windows, system and known folders, launch files, folders and the viewer through the
' shell, delete directory trees, gzip-compress and decompress files, and build relative paths. The
' Windows and system folder lookups share one pattern: a kernel32 ANSI call fills a space-padded
' String buffer, StripTerminator cuts the result at the first NUL, and RemoveBackSlash trims any
' trailing separator. Launch helpers swallow start failures, and the compression helpers report
' failure as False instead of throwing.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Security.Permissions
Imports System.Windows

Namespace Alrevo.Tools
Public Class File

	''' <summary>
	''' These ANSI kernel32 calls write into the String passed in, so callers pre-pad a buffer with
	''' spaces and afterwards cut the text at the first NUL character.
	''' </summary>
	Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (
		ByVal lpBuffer As String,
		ByVal nSize As Integer) As Integer
	Private Declare Function GetLongPathName Lib "kernel32" Alias "GetLongPathNameA" (
		ByVal lpszShortPath As String,
		ByVal lpszLongPath As String,
		ByVal cchBuffer As Integer) As Integer
	Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (
		ByVal lpBuffer As String,
		ByVal nSize As Integer) As Integer

	''' <summary>
	''' The path comes back as a COM-allocated pointer that the caller owns and must free;
	''' GetKnownFolderPath does this in its Finally block.
	''' </summary>
	<DllImport("shell32.dll")> _
	Private Shared Function SHGetKnownFolderPath(
		<MarshalAsAttribute(UnmanagedType.LPStruct)> ByVal rfid As _
		Guid, ByVal dwFlags As UInteger, ByVal hToken As IntPtr, _
		ByRef pszPath As IntPtr) As Integer
	End Function

	Public Shared Function FileOnly(strPath As String) As String
		Return FileOnly(strPath, False)
	End Function

	Public Shared Function FileOnly(strPath As String, WithoutExtension As Boolean) As String
		If WithoutExtension Then
			Return System.IO.Path.GetFileNameWithoutExtension(strPath)
		End If
		Return System.IO.Path.GetFileName(strPath)
	End Function
	Public Shared Function PathOnly(strPath As String) As String
		Return System.IO.Path.GetDirectoryName(strPath)
	End Function

	''' <summary>
	''' Divides by 1024 until the value is below 1024 and counts the steps to pick the suffix. For
	''' example, 1536 takes one step to 1.5 and gives "1.50 KB". Values below 1024, including
	''' negatives, stay in "B".
	''' </summary>
	Public Shared Function FormatFileSize(Filesize As Double) As String
		Dim postSuffixes = New String() {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
		Dim postCounter = 0
		While (Filesize >= 1024)
			Filesize /= 1024
			postCounter += 1
		End While
		Return Math.Round(Filesize, 2).ToString("0.00") & " " & postSuffixes(postCounter)
	End Function

	''' <summary>
	''' Returns 0 both for a missing file and for an empty one, so callers cannot tell the two
	''' apart.
	''' </summary>
	Public Shared Function GetFileSize(Filename As String) As Long
		If System.IO.File.Exists(Filename) Then
			Dim fi As System.IO.FileInfo
			fi = New System.IO.FileInfo(Filename)
			Return fi.Length
		End If
		Return 0
	End Function

	''' <summary>
	''' Checks against file-name characters, which include the directory separators, so a full path
	''' such as "C:\a.txt" returns False.
	''' </summary>
	Public Shared Function IsValid(Filename As String) As Boolean
		Return Filename.IndexOfAny(Path.GetInvalidFileNameChars) < 0
	End Function

	Public Shared Function ExecutablePath() As String
		Return Assembly.GetExecutingAssembly.Location
	End Function

	Public Shared Function GetSpecialFolder(mFolder As Environment.SpecialFolder) As String
		Dim strPath As String
		strPath = Environment.GetFolderPath(mFolder)
		Return strPath
	End Function

	Public Shared Function GetWindowsFolder(Optional LongPath As Boolean = False) As String
		Dim sWinPath As String

		' The buffer is 200 characters long. StripTerminator removes the NUL the API writes and
		' all of the padding after it.
		sWinPath = New String(" ", 200)
		GetWindowsDirectory(sWinPath, 200)
		' GetLongPath expands short 8.3 components to their long names before the trailing
		' backslash is removed.
		If LongPath Then Return RemoveBackSlash(GetLongPath(StripTerminator(sWinPath)))
		Return RemoveBackSlash(StripTerminator(sWinPath))
	End Function
	Public Shared Function GetSystemFolder(Optional LongPath As Boolean = False) As String
		Dim sSysPath As String = New String(" ", 200)

		GetSystemDirectory(sSysPath, 200)
		If LongPath Then Return RemoveBackSlash(GetLongPath(StripTerminator(sSysPath)))
		Return RemoveBackSlash(StripTerminator(sSysPath))
	End Function

	Private Shared Function RemoveBackSlash(mPath As String) As String
		If mPath.EndsWith("\") Then
			Return mPath.Remove(mPath.Length - 1, 1)
		End If
		Return mPath
	End Function

	''' <summary>
	''' Drops the first NUL and everything after it. For example, "C:\Windows" &amp; Chr(0) &amp; "
	''' " becomes "C:\Windows". A string without a NUL comes back unchanged.
	''' </summary>
	Private Shared Function StripTerminator(mString As String) As String
		Dim intZeroPos As Integer

		intZeroPos = mString.IndexOf(Chr(0))
		If intZeroPos > -1 Then
			Return mString.Remove(intZeroPos, mString.Length - intZeroPos)
		End If
		Return mString
	End Function
	''' <summary>
	''' Uses a 1024-character output buffer. The result is cut at the NUL the API writes after the
	''' path.
	''' </summary>
	Private Shared Function GetLongPath(sShortFilename As String) As String
		Dim sLongFilename As String = New String(" ", 1024)
		GetLongPathName(sShortFilename, sLongFilename, sLongFilename.Length)
		Return StripTerminator(sLongFilename)
	End Function

	Public Shared Function AddBackSlash(mPath As String) As String
		If mPath.EndsWith("\") Then Return mPath
		Return mPath & "\"
	End Function

	''' <summary>
	''' Builds a regex character class from the escaped invalid file-name characters and deletes
	''' every match. For example, "a:b?.txt" becomes "ab.txt". The regex is rebuilt on every call.
	''' </summary>
	Shared Function RemoveIllegalChars(FileName As String) As String
		Dim objFilePattern As Regex

		' Characters that are not allowed in a file name.
		objFilePattern = New Regex(
			 String.Format(
				  "[{0}]",
				  Regex.Escape(
						New String(
							 Path.GetInvalidFileNameChars()
					  )
				  )
			 ),
			 RegexOptions.Compiled
		)

		RemoveIllegalChars = objFilePattern.Replace(FileName, "")
	End Function

	''' <summary>
	''' Tries suffixes from 2 upward until no file exists. For example, if "C:\x\a.txt" and
	''' "C:\x\a-2.txt" both exist, it returns "C:\x\a-3.txt". Each candidate is built from the
	''' original mPath, so suffixes never pile up.
	''' </summary>
	Public Shared Function GetUniqueFilename(mPath As String) As String

		Dim sTMP As String
		Dim iTMP As Integer

		sTMP = mPath
		iTMP = 2
		While System.IO.File.Exists(sTMP)
			sTMP = System.IO.Path.GetDirectoryName(mPath) + "\" + System.IO.Path.GetFileNameWithoutExtension(mPath) + "-" + iTMP.ToString + System.IO.Path.GetExtension(mPath)
			iTMP += 1
		End While
		Return sTMP

	End Function

	''' <summary>
	''' A non-negative HRESULT counts as success. The Finally block frees the COM string both after
	''' the copy and when the error exception is thrown.
	''' </summary>
	Public Shared Function GetKnownFolderPath(KnownFolderID As Guid) As String
		Dim ppszPath As IntPtr = IntPtr.Zero
		Try
			Dim hr As Integer = SHGetKnownFolderPath(KnownFolderID, 0, IntPtr.Zero, ppszPath)
			If hr >= 0 Then
				Return Marshal.PtrToStringAuto(ppszPath)
			Else
				Throw Marshal.GetExceptionForHR(hr)
			End If
		Finally
			If ppszPath <> IntPtr.Zero Then Marshal.FreeCoTaskMem(ppszPath)
		End Try
	End Function

	''' <summary>
	''' Does nothing for an empty name or a missing file. Any failure to start the associated
	''' program is ignored.
	''' </summary>
	Public Shared Sub OpenFile(FileName As String)
		Dim objInfo As System.Diagnostics.ProcessStartInfo
		If String.IsNullOrEmpty(FileName) Then Return
		objInfo = New System.Diagnostics.ProcessStartInfo
		If System.IO.File.Exists(FileName) Then
			Try
				objInfo.UseShellExecute = True
				objInfo.FileName = FileName
				System.Diagnostics.Process.Start(objInfo)
			Catch ex As Exception
			End Try
		End If
	End Sub
	Public Shared Sub OpenFolder(PathName As String)
		Dim objInfo As System.Diagnostics.ProcessStartInfo
		If String.IsNullOrEmpty(PathName) Then Return
		objInfo = New System.Diagnostics.ProcessStartInfo
		' GetDirectoryName is applied to every input. A file path opens its containing folder,
		' "C:\a\b" opens "C:\a", and "C:\a\b\" opens "C:\a\b".
		PathName = PathOnly(PathName)
		If System.IO.Directory.Exists(PathName) Then
			Try
				objInfo.UseShellExecute = True
				objInfo.Arguments = PathName
				objInfo.FileName = "Explorer.exe"
				System.Diagnostics.Process.Start(objInfo)
			Catch ex As Exception
			End Try
		End If
	End Sub

	''' <summary>
	''' Deletes files first, clearing their attributes so read-only files can be removed. It then
	''' recurses into subfolders and finally deletes the now-empty folder. Errors propagate to the
	''' caller, so the result is True whenever the method returns.
	''' </summary>
	Public Shared Function DeleteDirectory(ByVal TargetDir As String) As Boolean
		Dim blnResult As Boolean = False
		Dim files() As String = IO.Directory.GetFiles(TargetDir)
		Dim dirs() As String = IO.Directory.GetDirectories(TargetDir)
		For Each strFile As String In files
			IO.File.SetAttributes(strFile, IO.FileAttributes.Normal)
			IO.File.Delete(strFile)
		Next
		For Each dir As String In dirs
			File.DeleteDirectory(dir)
		Next
		IO.Directory.Delete(TargetDir, False)
		blnResult = True
		Return blnResult
	End Function

	''' <summary>
	''' These overloads pass -1 for every argument not given, and the full overload leaves out any
	''' argument equal to -1.
	''' </summary>
	Public Shared Sub OpenAlrevoViewer()
		OpenAlrevoViewer(-1, -1, -1)
	End Sub
	Public Shared Sub OpenAlrevoViewer(Section As Integer)
		OpenAlrevoViewer(Section, -1, -1)
	End Sub
	Public Shared Sub OpenAlrevoViewer(Section As Integer, DiveID As Integer)
		OpenAlrevoViewer(Section, DiveID, -1)
	End Sub
	''' <summary>
	''' The arguments are concatenated from the filled slots, and unset slots add nothing. For
	''' example, Section 2 and DiveID 15 give "2 15". With Section -1 and DiveID 15 the viewer
	''' receives " 15".
	''' </summary>
	Public Shared Sub OpenAlrevoViewer(Section As Integer, DiveID As Integer, PhotoID As Integer)
		Dim strExe As String
		Dim strCmd(9) As String
		Dim strTMP As String
		Dim objCmd As New System.Diagnostics.Process

		' Looks for the viewer next to the application first, then falls back to the path stored
		' under the "WPFViewer" settings key.
		strExe = Common.AppPath & "AlrevoViewer.exe"
		If Not System.IO.File.Exists(strExe) Then
			strExe = Settings.GetString("WPFViewer", "ExePath", "")
		End If
		If System.IO.File.Exists(strExe) Then
			If Section <> -1 Then strCmd(0) = Section.ToString
			If DiveID <> -1 Then strCmd(1) = " " & DiveID.ToString
			If PhotoID <> -1 Then strCmd(2) = " " & PhotoID.ToString

			strTMP = ""
			For intLoop As Integer = 0 To UBound(strCmd)
				strTMP = strTMP & strCmd(intLoop)
			Next
			objCmd.StartInfo.FileName = strExe
			objCmd.StartInfo.Arguments = strTMP
			objCmd.StartInfo.WindowStyle = ProcessWindowStyle.Normal
			Try
				objCmd.Start()
			Catch ex As Exception
			End Try
		Else
			' The prompt appears only when neither location holds the executable. Answering Yes
			' opens the redirect link in the default handler.
			If MessageBox.Show("Diving Log Viewer could not be found." & vbNewLine & vbNewLine &
							   "If you have downloaded it already, please start it one time manually" & vbNewLine &
							   "from the Explorer." & vbNewLine & vbNewLine &
							   "Do you want to open the download website?", "Diving Log Viewer", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes) = MessageBoxResult.Yes Then
				Process.Start(Web.GetRedirectURL(122))
			End If
		End If
	End Sub

	''' <summary>
	''' The GZipStream is created with leaveOpen True, so the source stream is closed separately in
	''' Finally, after the decompressor and the destination. If an error occurs mid-way, the
	''' destination file that was created or truncated can remain partly written.
	''' </summary>
	Public Shared Function Decompress(srcFile As String, dstFile As String) As Boolean
		Dim SourceFile As FileStream = Nothing
		Dim DestFile As FileStream = Nothing
		Dim Decompressor As GZipStream = Nothing
		Dim buffer(4095) As Byte
		Dim Count As Integer = 0
		Dim blnOk As Boolean = False

		Try
			SourceFile = New FileStream(srcFile, FileMode.Open, FileAccess.Read, FileShare.Read)
			DestFile = New FileStream(dstFile, FileMode.Create, FileAccess.Write, FileShare.None)
			Decompressor = New GZipStream(SourceFile, CompressionMode.Decompress, True)
			Do
				Count = Decompressor.Read(buffer, 0, 4096)
				' Read returns 0 at the end of the stream, which ends the loop. The integer Count
				' is treated as True whenever it is nonzero.
				If Count Then DestFile.Write(buffer, 0, Count)
			Loop While Count > 0
			blnOk = True
		Catch ex As Exception
			blnOk = False
		Finally

			If Not (Decompressor Is Nothing) Then
				Decompressor.Close()
				Decompressor = Nothing
			End If

			If Not (DestFile Is Nothing) Then
				DestFile.Close()
				DestFile = Nothing
			End If

			If Not (SourceFile Is Nothing) Then
				SourceFile.Close()
				SourceFile = Nothing
			End If
		End Try
		Return blnOk
	End Function

	''' <summary>
	''' Reads the whole source into memory in one call. Sizes beyond the Int32 range make CInt
	''' throw, and the Catch turns that into False. The Finally block closes the streams on both
	''' paths.
	''' </summary>
	Public Shared Function Compress(srcFile As String, dstFile As String) As Boolean
		Dim SourceFile As FileStream = Nothing
		Dim DestFile As FileStream = Nothing
		Try
			SourceFile = New FileStream(srcFile, FileMode.Open, FileAccess.Read, FileShare.Read)
			DestFile = New FileStream(dstFile, FileMode.Create, FileAccess.Write, FileShare.None)
			Dim reader As New BinaryReader(SourceFile, Encoding.Default)
			Dim Compressor As New GZipStream(DestFile, CompressionMode.Compress)

			Compressor.Write(reader.ReadBytes(CInt(SourceFile.Length)), 0, CInt(SourceFile.Length))
			Compressor.Close()
			SourceFile.Close()
			DestFile.Close()
			Return True
		Catch ex As Exception
			Return False
		Finally
			If Not (SourceFile Is Nothing) Then SourceFile.Close()
			If Not (DestFile Is Nothing) Then DestFile.Close()
		End Try
	End Function

	''' <summary>
	''' Both paths go through Uri, so relative inputs throw UriFormatException. Different schemes
	''' return ToPath unchanged. For example, from "C:\a\b\" to "C:\a\c\d.txt" gives "../c/d.txt",
	''' which becomes "..\c\d.txt". Without the trailing slash, "C:\a\b" acts as a file, and the
	''' result is "c\d.txt".
	''' </summary>
	Public Shared Function MakeRelativePath(FromPath As String, ToPath As String) As String
		If String.IsNullOrEmpty(FromPath) Then Throw New ArgumentNullException(NameOf(FromPath))
		If String.IsNullOrEmpty(ToPath) Then Throw New ArgumentNullException(NameOf(ToPath))

		Dim FromURI As Uri = New Uri(FromPath)
		Dim ToURI As Uri = New Uri(ToPath)

		If FromURI.Scheme <> ToURI.Scheme Then Return ToPath

		Dim RelativeURI As String = Uri.UnescapeDataString(FromURI.MakeRelativeUri(ToURI).ToString())

		If ToURI.Scheme.Equals("file", StringComparison.InvariantCultureIgnoreCase) Then
			RelativeURI = RelativeURI.Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar)
		End If

		Return RelativeURI
	End Function
	''' <summary>
	''' Only Nothing throws. An empty string counts as partially qualified, so the result is False.
	''' </summary>
	Public Shared Function IsPathFullyQualified(path As String) As Boolean
		If path Is Nothing Then Throw New ArgumentNullException(NameOf(path))

		Return Not IsPartiallyQualified(path)
	End Function

	''' <summary>
	''' Worked cases: "\\server\share" is fully qualified, while "\foo" and "C:x" are partial.
	''' "C:\x" is fully qualified, but "1:\" is partial because the drive character must be a
	''' letter.
	''' </summary>
	Private Shared Function IsPartiallyQualified(strPath As String) As Boolean
		If strPath.Length < 2 Then

			' It isn't fixed, it must be relative.  There is no way to specify a fixed
			' path with one character (or less).
			Return True
		End If

		If IsDirectorySeparator(strPath(0)) Then

			' There is no valid way to specify a relative path with two initial slashes or
			' \? as ? isn't valid for drive relative paths and \??\ is equivalent to \\?\
			Return strPath(1) <> "?"c AndAlso Not IsDirectorySeparator(strPath(1))
		End If

		' The only way to specify a fixed path that doesn't begin with two slashes
		' is the drive, colon, slash format- i.e. C:\
		' To match old behavior we'll check the drive character for validity as the path is technically
		' not qualified if you don't have a valid drive. "=:\" is the "=" file's default data stream.
		Return Not (strPath.Length >= 3 AndAlso
					strPath(1) = Path.VolumeSeparatorChar AndAlso
					IsDirectorySeparator(strPath(2)) AndAlso
					IsValidDriveChar(strPath(0)))

	End Function

	Private Shared Function IsDirectorySeparator(c As Char) As Boolean
		Return c = Path.DirectorySeparatorChar OrElse c = Path.AltDirectorySeparatorChar
	End Function


	Private Shared Function IsValidDriveChar(value As Char) As Boolean
		Return (value >= "A"c AndAlso value <= "Z"c) OrElse
						(value >= "a"c AndAlso value <= "z"c)

	End Function

End Class
End Namespace
