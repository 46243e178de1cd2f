' Lists files and folders on a device connected through RAPI, and wraps each native find record in
' a sortable managed object. WMFileSystem.Connect starts a RAPI session and has to succeed before
' FindAllFiles is useful. FindAllFiles stores the search pattern and runs the native listing on a
' BackgroundWorker thread. The worker builds WMFileInfo objects from the native CE_FIND_DATA array
' into a fresh list, sorts them by name, and hands the option back so FilesListed can report which
' listing finished. WMBrowser holds the rapi.dll declarations and record layouts that the other
' two classes share.
Imports System.IO
Imports System.ComponentModel
Imports System.Threading

Imports System.Runtime.InteropServices

Namespace Alrevo.Sync.WindowsMobileBrowser

    Public Class WMFileSystem
        Implements IDisposable

        Public Event FilesListed(ByVal opt As WMFindAllOption)

        Private WithEvents BWorker As New BackgroundWorker
        Private m_Path As String
        Private m_Filter As String
        Private m_bConnected As Boolean = False
        ''' <summary>
        ''' Replaced by a new list at the start of each background listing, so a reference taken
        ''' earlier keeps the old entries; it stays Nothing until the first listing runs.
        ''' </summary>
        Private m_FileList As List(Of WMFileInfo)

        Private Declare Function WaitForSingleObject Lib "kernel32.dll" (ByVal hHandle As IntPtr, ByVal dwMilliseconds As UInt32) As Int32
        Private Declare Function CeFindClose Lib "rapi.dll" (ByVal hFindFile As Int32) As Int32

        ''' <summary>
        ''' Returns True only when the asynchronous RAPI start signals within 5 seconds and also
        ''' reports a zero result. The init structure lives in unmanaged memory because the native
        ''' call writes the event handle and the result back into it.
        ''' </summary>
        Public Function Connect() As Boolean
            Dim result As Int32 = 0
            Dim pInit As IntPtr
            Dim RInit As New WMBrowser.RAPIINIT

            pInit = Marshal.AllocHGlobal(Marshal.SizeOf(RInit))
            ' The size field must hold the marshalled size before the call, since the native side
            ' reads it from the buffer.
            RInit.cbsize = Marshal.SizeOf(RInit)
            RInit.heRapiInit = IntPtr.Zero
            RInit.hrRapiInit = 0

            Marshal.StructureToPtr(RInit, pInit, False)

            result = WMBrowser.CeRapiInitEx(pInit)

            If result = 0 Then
                ' RAPI initialization begins asynchronously

                RInit = Marshal.PtrToStructure(pInit, RInit.GetType())
                ' The structure is read back first because heRapiInit is only valid after
                ' CeRapiInitEx has written it; the wait is capped at 5000 ms.
                Dim dwResult As Integer = WaitForSingleObject(RInit.heRapiInit, 5000)

                ' hrRapiInit is taken after the wait, once the started initialisation has had time
                ' to report its outcome; the buffer is then released on this path just as on the
                ' failure branch.
                result = RInit.hrRapiInit
                Marshal.DestroyStructure(pInit, RInit.GetType())
                Marshal.FreeHGlobal(pInit)

                ' A nonzero wait result means a timeout or a failed wait, and a nonzero
                ' hrRapiInit a failed startup, so the pending initialisation is undone before
                ' returning.
                If dwResult <> 0 OrElse result <> 0 Then
                    ' No connection made
                    WMBrowser.CeRapiUninit()
                    Return False
                End If
            Else
                ' No connection made
                Marshal.DestroyStructure(pInit, RInit.GetType())
                Marshal.FreeHGlobal(pInit)
                Return False
            End If

            ' Connection made

            m_bConnected = True

            ' m_bConnected is set only here, so IsConnected and Dispose see True only after a
            ' fully successful start.
            Return True


        End Function

        ''' <summary>
        ''' Calls made while a listing is still running are dropped without notice. The pattern is
        ''' plain concatenation with no separator added: "\Temp\" and "*.*" give "\Temp\*.*", while
        ''' "\Temp" would give "\Temp*.*". The filter is kept separately so the worker can strip it
        ''' back off when probing subfolders.
        ''' </summary>
        Public Sub FindAllFiles(ByVal strPath As String, ByVal opt As WMFindAllOption, Optional ByVal strFilter As String = "*.*")
            If BWorker.IsBusy <> True Then
                m_Path = strPath & strFilter
                m_Filter = strFilter
                BWorker.RunWorkerAsync(opt)
            End If

        End Sub

        ''' <summary>
        ''' Ends the RAPI session whether or not Connect succeeded, and clears the flag that Dispose
        ''' checks.
        ''' </summary>
        Public Sub Disconnect()
            WMBrowser.CeRapiUninit()
            m_bConnected = False
        End Sub

#Region " Public properties "

        Public Property Path() As String
            Get
                Return m_Path
            End Get
            Set(ByVal Value As String)
                m_Path = Value
            End Set
        End Property

        Public Property Filter() As String
            Get
                Return m_Filter
            End Get
            Set(ByVal Value As String)
                m_Filter = Value
            End Set
        End Property

        ''' <summary>
        ''' Read this after FilesListed; while a listing runs, the worker thread may swap in a new
        ''' list.
        ''' </summary>
        Public ReadOnly Property FileList() As List(Of WMFileInfo)
            Get
                Return m_FileList
            End Get
        End Property

        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return m_bConnected
            End Get
        End Property

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Runs on the worker thread and reads m_Path and m_Filter, which FindAllFiles set just
        ''' before starting it.
        ''' </summary>
        Private Sub BWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BWorker.DoWork

            Dim findDataArr, findData As IntPtr
            Dim cCount As UInteger
            Dim nOption As WMFindAllOption
            Dim nFiles As UInteger
            Dim result As Int32
            Dim CFindData As New WMBrowser.CE_FIND_DATA
            Dim str As String

            ' Ricezione parametri (necessaria per la sicurezza di thread)

            nOption = CType(e.Argument, WMFindAllOption)

            '*      0 to  63 corresponds to dwAttrMask of FindFirstFile
            '*     64 to 127 corresponds to dwAttrExclude of FindFirstFile
            '*    128 to 191 corresponds to dwAttrMustHave of FindFirstFile
            '*    256 to 319 corresponds to dwFlags of FindFirstFile

            cCount = nOption + 255
            nFiles = 0
            result = 0

            findDataArr = IntPtr.Zero

            ' On success CeFindAllFiles returns nonzero and hands back a count plus a native
            ' buffer of that many CE_FIND_DATA records, which is released with CeRapiFreeBuffer.
            result = WMBrowser.CeFindAllFiles(m_Path, cCount, nFiles, findDataArr)

            ' The list is created before the success check, so a failed call still leaves an
            ' empty, non-Nothing list for FilesListed handlers.
            m_FileList = New List(Of WMFileInfo)

            If result <> 0 Then

                Dim fileStruct As New WMBrowser.CE_FIND_DATA

                For i As Integer = 0 To CInt(nFiles) - 1
                    ' Next file

                    findData = CType(CInt(findDataArr) + (i * Marshal.SizeOf(fileStruct)), System.IntPtr)

                    ' Deserialize to a managed object (this does the dynamic mapping for us)
                    Dim fileInfo As New WMFileInfo(findData)

                    If nOption = WMFindAllOption.FoldersOnly Then
                        ' Resetting the record matters: if CeFindFirstFile fails, the attribute
                        ' check below sees zero and reports no subfolder, instead of reusing the
                        ' previous folder's result.
                        CFindData = New WMBrowser.CE_FIND_DATA()

                        ' Check if the folder contains sub directories

                        str = m_Path
                        ' Rebuilds the folder path from the search pattern. With m_Path
                        ' "\Windows\*.*" and filter "*.*", str becomes "\Windows\", and then
                        ' "\Windows\Sub\*" for an entry named Sub.
                        If str.EndsWith(m_Filter) AndAlso str.Length >= m_Filter.Length Then str = str.Substring(0, str.Length - m_Filter.Length)
                        If Not str.EndsWith("\") Then str += "\"
                        str = str & fileInfo.Name & "\" & "*"
                        ' Entries are read until one is a folder or none is left, so CFindData
                        ' ends on a folder only if the folder has one.
                        result = WMBrowser.CeFindFirstFile(str, CFindData)
                        ' CeFindFirstFile returns -1 when nothing can be opened; only a real
                        ' handle is walked and closed.
                        If result <> -1 Then
                            Do While (CFindData.dwFileAttributes And IO.FileAttributes.Directory) = 0 AndAlso WMBrowser.CeFindNextFile(result, CFindData) <> 0
                            Loop
                            CeFindClose(result)
                        End If

                        ' A nonzero directory bit converts to True here, so any folder entry found
                        ' sets the flag.
                        If (CFindData.dwFileAttributes And IO.FileAttributes.Directory) Then
                            fileInfo.ContainsSubFolder = True
                        Else
                            fileInfo.ContainsSubFolder = False
                        End If

                    End If

                    m_FileList.Add(fileInfo)

                Next

                ' Freed only after every entry has been copied into a WMFileInfo, since those
                ' objects hold their own managed copies.
                WMBrowser.CeRapiFreeBuffer(findDataArr)

            End If

            ' Sorting relies on WMFileInfo.CompareTo, so entries end up ordered by file name using
            ' culture-sensitive string comparison.
            m_FileList.Sort()

            ' Sta la comunicazione maniera passando un argomento nella struttura e-->result
            e.Result = e.Argument

        End Sub

        Private Sub BWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BWorker.RunWorkerCompleted
            ' BackgroundWorker raises this on the thread that started the run when that thread has
            ' a synchronisation context. If DoWork threw, reading e.Result rethrows the error
            ' here.
            RaiseEvent FilesListed(CType(e.Result, WMFindAllOption))
        End Sub

        ''' <summary>
        ''' Ends the RAPI session only when a connection was recorded; the flag argument does not
        ''' change what happens.
        ''' </summary>
        Protected Sub Dispose(ByVal bDisposing As Boolean)
            If m_bConnected = True Then Disconnect()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class


    ''' <summary>
    ''' Thin declarations of rapi.dll entry points and the native record layouts they exchange;
    ''' strings are marshalled as Unicode on the calls that declare it.
    ''' </summary>
    Public Class WMBrowser
        <DllImport("rapi.dll")> _
        Public Shared Function CeRapiInit() As Integer
        End Function
        <DllImport("rapi.dll")> _
        Public Shared Function CeRapiInitEx(ByVal pInit As IntPtr) As Integer
        End Function
        <DllImport("rapi.dll")> _
        Public Shared Function CeRapiUninit() As Integer
        End Function
        <DllImport("rapi.dll")> _
        Public Shared Function CeRapiFreeBuffer(ByVal pBuffer As IntPtr) As Integer
        End Function
        <DllImport("rapi.dll", CharSet:=CharSet.Unicode)> _
        Public Shared Function CeFindAllFiles(ByVal strPath As String, ByVal dwFlags As UInteger, <Out()> ByRef dwCount As UInteger, <Out()> ByRef ppFindDataArray As IntPtr) As Integer
        End Function
        <DllImport("rapi.dll", CharSet:=CharSet.Unicode, SetLastError:=True)> _
        Public Shared Function CeFindFirstFile(ByVal s As String, ByRef results As CE_FIND_DATA) As Int32
        End Function
        <DllImport("rapi.dll", CharSet:=CharSet.Unicode)> _
        Public Shared Function CeFindNextFile(ByVal hFindFile As Int32, ByRef results As CE_FIND_DATA) As Int32
        End Function

        ''' <summary>
        ''' Explicit offsets pin each field to its native position. The 8-byte times start at 4, 12
        ''' and 20 with no padding, which sequential layout would insert, and the 260-character name
        ''' is stored inline from offset 40.
        ''' </summary>
        <StructLayout(LayoutKind.Explicit, CharSet:=CharSet.Unicode)> _
        Public Structure CE_FIND_DATA
            <FieldOffset(0)> _
            Public dwFileAttributes As UInteger
            '// CeTime
            <FieldOffset(4)> _
            Public ftCreationTime As Long
            '// CeTime
            <FieldOffset(12)> _
            Public ftLastAccessTime As Long
            '// CeTime
            <FieldOffset(20)> _
            Public ftLastWriteTime As Long
            <FieldOffset(28)> _
            Public nFileSizeHigh As UInteger
            <FieldOffset(32)> _
            Public nFileSizeLow As UInteger
            <FieldOffset(36)> _
            Public dwOID As UInteger
            <FieldOffset(40), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> _
            Public cFileName As String
        End Structure

        Public Structure FILETIME
            Public DateTimeLow As UInteger
            Public DateTimeHigh As UInteger
        End Structure

        ''' <summary>
        ''' Passed through unmanaged memory by Connect; cbsize must hold the marshalled size, and
        ''' the other two fields are outputs.
        ''' </summary>
        Public Structure RAPIINIT
            Public cbsize As Integer
            Public heRapiInit As IntPtr
            Public hrRapiInit As Integer
        End Structure

    End Class

    ''' <summary>
    ''' Holds a managed copy of one native find record, so it stays valid after the native buffer is
    ''' freed. It also carries a subfolder flag that only the FoldersOnly listing fills in.
    ''' </summary>
    Public Class WMFileInfo
        Implements IComparable
        Private m_fileInfo As New WMBrowser.CE_FIND_DATA
        Private m_ContainsSubFolder As Boolean

        Public Sub New(ByVal pFindData As IntPtr)
            m_fileInfo = CType(Marshal.PtrToStructure(pFindData, m_fileInfo.GetType), WMBrowser.CE_FIND_DATA)
            m_ContainsSubFolder = False
        End Sub
        Public ReadOnly Property Name() As String
            Get
                Return m_fileInfo.cFileName
            End Get
        End Property
        Public ReadOnly Property Size() As Long
            Get
                ' Joins the two 32-bit halves as high * 2^32 + low; for example, high 1 and low 5
                ' give 4294967301.
                Return (Fix(m_fileInfo.nFileSizeHigh) << 32) + Fix(m_fileInfo.nFileSizeLow)
            End Get
        End Property
        Public ReadOnly Property CreationTime() As DateTime
            Get
                ' FromFileTime treats the stored value as FILETIME ticks and converts them to
                ' local time.
                Return DateTime.FromFileTime(m_fileInfo.ftCreationTime)
            End Get
        End Property
        Public ReadOnly Property LastAccessTime() As DateTime
            Get
                Return DateTime.FromFileTime(m_fileInfo.ftLastAccessTime)
            End Get
        End Property
        Public ReadOnly Property LastWriteTime() As DateTime
            Get
                Return DateTime.FromFileTime(m_fileInfo.ftLastWriteTime)
            End Get
        End Property
        Public ReadOnly Property Attributes() As System.IO.FileAttributes
            Get
                ' Only the bit matching FileAttributes.Directory is kept, so a raw value of &H11
                ' comes back as Directory alone and every other attribute reads as absent.
                Dim attr As Long = m_fileInfo.dwFileAttributes And &H10
                Return CType(attr, System.IO.FileAttributes)
            End Get
        End Property

        Public Property ContainsSubFolder() As Boolean
            Get
                Return m_ContainsSubFolder
            End Get
            Set(ByVal value As Boolean)
                m_ContainsSubFolder = value
            End Set
        End Property

        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            If TypeOf obj Is WMFileInfo Then
                Dim objInfo As WMFileInfo = DirectCast(obj, WMFileInfo)
                ' Names are compared with String.CompareTo. Passing Nothing, or any other type,
                ' ends in the ArgumentException, because TypeOf is False for Nothing.
                Return m_fileInfo.cFileName.CompareTo(objInfo.m_fileInfo.cFileName)
            Else
                Throw New ArgumentException("Object is not a WMFileInfo")
            End If
        End Function
    End Class


End Namespace
