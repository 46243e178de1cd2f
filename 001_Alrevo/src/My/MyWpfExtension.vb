' Exposes application-wide shortcuts under My whenever the _MyType compilation constant is not
' "Empty". These are the running WPF Application cast to its Application type, plus lazily created
' Computer, User, Log and MyWindows objects held in ThreadSafeObjectProvider instances. MyWindows
' keeps one field per window type and sends every property getter through Create__Instance__,
' which builds the window on first read and returns the stored one afterwards. Its setters accept
' only Nothing and clear the field through Dispose__Instance__, so the next read builds a new
' window. A per-thread table of types under construction makes a window that reads its own
' property from its constructor fail instead of recursing.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF specific elements.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' Each provider creates its object on the first GetInstance call and returns that same
        ''' object on later calls from the same thread context, so Computer, User, Log and Windows
        ''' need no locks here; code on a different thread gets its own instance.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' Because Windows comes from a per-thread provider, the window fields inside MyWindows
        ''' belong to the thread that reads them: frmMain read on a worker thread is a separate
        ''' instance from frmMain read on the UI thread.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Returns the application object for the running application.
        ''' </summary>
        Friend ReadOnly Property Application() As Application
            Get
                ' Application.Current is Nothing until an Application object exists, and then
                ' CType yields Nothing too; if Current is an object of some other Application
                ' type, the cast throws InvalidCastException instead of returning Nothing.
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property
        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' The first read on a thread constructs the object through its provider; later
                ' reads on that thread return the same object, so state changed on it stays
                ' visible to later callers there.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current user.
        ''' </summary>
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns application log.
        ''' </summary>
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to WPF windows defined in this application.
        ''' </summary>
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' DebuggerHidden on this getter and on the window getters means stepping through
                ' My.Windows.frmMain does not stop inside them; put breakpoints in a window
                ' constructor to debug its creation.
                Return s_Windows.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Contains the definitions for available windows of this application.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        <Global.Microsoft.VisualBasic.MyGroupCollection("System.Windows.Window", "Create__Instance__", "Dispose__Instance__", "My.MyWpfExtenstionModule.Windows")> _
        Friend NotInheritable Class MyWindows
            ''' <summary>
            ''' MyWindows holds one cached window per type in the public m_ fields below, and this
            ''' table marks the window types whose constructor is currently running on this thread.
            ''' Only the keys matter; every stored value is Nothing. ThreadStatic gives each thread
            ''' its own table, starting as Nothing, so constructions on two threads cannot see each
            ''' other's marks and no lock is needed.
            ''' </summary>
            <[ThreadStatic]()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            ''' <summary>
            ''' Returns instance unchanged when it is already set; otherwise it builds a new T with
            ''' the parameterless constructor that the New constraint demands of every window type
            ''' listed below. Callers assign the result back to their own field, so a field becomes
            ''' non-Nothing only after the constructor has finished.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    ' A type already in the table means this call is nested inside T's own
                    ' constructor. The field is still Nothing then, because the outer call has not
                    ' returned, so without this check the getter would start another New T() and
                    ' recurse without end. Example: frmMain's constructor reading
                    ' My.Windows.frmMain finds frmMain marked and throws.
                    If s_WindowBeingCreated IsNot Nothing AndAlso s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                        Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                    End If
                    ' The table is created on a thread's first construction and then kept; between
                    ' constructions it is empty rather than Nothing.
                    If s_WindowBeingCreated Is Nothing Then
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' Add cannot meet a duplicate key here, because the ContainsKey test above has
                    ' already thrown for that case. Different types can be marked together: if
                    ' frmMain's constructor reads My.Windows.frmLogin, the table holds both
                    ' frmMain and frmLogin until frmLogin's constructor returns.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        ' The Finally removes the mark even when the constructor throws, so a
                        ' failed construction leaves the type free to be tried again. The
                        ' exception reaches the caller, whose field assignment never runs, so its
                        ' field stays Nothing.
                        Return New T()
                    Finally
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    ' An existing window is returned as is, whether it has been shown, hidden or
                    ' closed; this method never inspects window state.
                    Return instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            ''' <summary>
            ''' The public parameterless constructor lets the provider behind s_Windows create the
            ''' object with New; it sets nothing, because each window field starts as Nothing.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New
            End Sub

            ''' <summary>
            ''' Equals, GetHashCode and ToString only forward to Object's versions; with
            ''' EditorBrowsable Never they drop out of IntelliSense listings of My.Windows, leaving
            ''' the window properties as the visible members.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function

            ''' <summary>
            ''' Overloads shadows Object.GetType for callers that can see this Friend member and
            ''' returns GetType(MyWindows) directly; since the class is NotInheritable, that is also
            ''' the runtime type.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            ''' <summary>
            ''' Trace of the pattern that every window property shares: on the first read
            ''' m_frmBackup is Nothing, so Create__Instance__ builds a frmBackup and the getter
            ''' stores it; on the second read the stored window goes in and the same reference comes
            ''' back, so two reads compare equal with Is.
            ''' </summary>
            Public Property frmBackup() As frmBackup
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    ' Assigning the result back before returning is what caches the window;
                    ' returning Create__Instance__'s result directly would build a new window on
                    ' every read.
                    Me.m_frmBackup = Create__Instance__(Of frmBackup)(Me.m_frmBackup)
                    Return Me.m_frmBackup
                End Get
                Set(ByVal value As frmBackup)
                    ' Assigning the window already held, or Nothing while the field is already
                    ' Nothing, does nothing, because IsNot finds the same reference.
                    If value IsNot Me.m_frmBackup Then
                        ' Any other non-Nothing value throws ArgumentException and the field keeps
                        ' its old window, so a separately constructed frmBackup cannot be swapped
                        ' in through the property.
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        ' Clearing goes through Dispose__Instance__ ByRef, so m_frmBackup itself
                        ' becomes Nothing and the next read of frmBackup constructs a fresh
                        ' window.
                        Me.Dispose__Instance__(Me.m_frmBackup)
                    End If
                End Set
            End Property
            ''' <summary>
            ''' The field is Public but hidden from IntelliSense; writing to it directly skips the
            ''' setter's Nothing-only check, and the getter then returns whatever object was written
            ''' there.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmBackup As frmBackup

            ''' <summary>
            ''' Reading frmBookmark from inside frmBookmark's own constructor throws
            ''' InvalidOperationException, because the type is still marked in the creating table
            ''' and m_frmBookmark is still Nothing at that point.
            ''' </summary>
            Public Property frmBookmark() As frmBookmark
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmBookmark = Create__Instance__(Of frmBookmark)(Me.m_frmBookmark)
                    Return Me.m_frmBookmark
                End Get
                Set(ByVal value As frmBookmark)
                    If value IsNot Me.m_frmBookmark Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmBookmark)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmBookmark As frmBookmark

            ''' <summary>
            ''' If the frmBrowser constructor throws, the exception reaches the code reading this
            ''' property, m_frmBrowser stays Nothing, and the next read attempts construction again
            ''' from scratch.
            ''' </summary>
            Public Property frmBrowser() As frmBrowser
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmBrowser = Create__Instance__(Of frmBrowser)(Me.m_frmBrowser)
                    Return Me.m_frmBrowser
                End Get
                Set(ByVal value As frmBrowser)
                    If value IsNot Me.m_frmBrowser Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmBrowser)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmBrowser As frmBrowser

            ''' <summary>
            ''' Assigning Nothing only drops the cached reference and does not close an open
            ''' frmCalculator, so close the window first when it should disappear from the screen as
            ''' well.
            ''' </summary>
            Public Property frmCalculator() As frmCalculator
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmCalculator = Create__Instance__(Of frmCalculator)(Me.m_frmCalculator)
                    Return Me.m_frmCalculator
                End Get
                Set(ByVal value As frmCalculator)
                    If value IsNot Me.m_frmCalculator Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmCalculator)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmCalculator As frmCalculator

            ''' <summary>
            ''' Assigning a different frmCalculator-like instance of frmComputerList throws
            ''' ArgumentException; the setter accepts only Nothing or the instance already stored.
            ''' </summary>
            Public Property frmComputerList() As frmComputerList
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmComputerList = Create__Instance__(Of frmComputerList)(Me.m_frmComputerList)
                    Return Me.m_frmComputerList
                End Get
                Set(ByVal value As frmComputerList)
                    If value IsNot Me.m_frmComputerList Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmComputerList)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmComputerList As frmComputerList

            ''' <summary>
            ''' A frmConnect that has been closed is still returned here until the property is set
            ''' to Nothing, since the getter tests the field only for Nothing; clear it before
            ''' reading when a new window is needed.
            ''' </summary>
            Public Property frmConnect() As frmConnect
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmConnect = Create__Instance__(Of frmConnect)(Me.m_frmConnect)
                    Return Me.m_frmConnect
                End Get
                Set(ByVal value As frmConnect)
                    If value IsNot Me.m_frmConnect Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmConnect)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmConnect As frmConnect

            ''' <summary>
            ''' The frmDeco constructor may read other window properties, because the creating table
            ''' blocks only the type under construction; it may not read frmDeco itself.
            ''' </summary>
            Public Property frmDeco() As frmDeco
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmDeco = Create__Instance__(Of frmDeco)(Me.m_frmDeco)
                    Return Me.m_frmDeco
                End Get
                Set(ByVal value As frmDeco)
                    If value IsNot Me.m_frmDeco Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmDeco)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmDeco As frmDeco

            ''' <summary>
            ''' Each thread that reads frmDetails gets its own m_frmDetails, because the MyWindows
            ''' object comes from a per-thread provider; a read on a background thread constructs a
            ''' second window there.
            ''' </summary>
            Public Property frmDetails() As frmDetails
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmDetails = Create__Instance__(Of frmDetails)(Me.m_frmDetails)
                    Return Me.m_frmDetails
                End Get
                Set(ByVal value As frmDetails)
                    If value IsNot Me.m_frmDetails Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmDetails)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmDetails As frmDetails

            ''' <summary>
            ''' frmDetailsDelete must keep a public parameterless constructor, because
            ''' Create__Instance__ requires New; without it this property does not compile.
            ''' </summary>
            Public Property frmDetailsDelete() As frmDetailsDelete
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmDetailsDelete = Create__Instance__(Of frmDetailsDelete)(Me.m_frmDetailsDelete)
                    Return Me.m_frmDetailsDelete
                End Get
                Set(ByVal value As frmDetailsDelete)
                    If value IsNot Me.m_frmDetailsDelete Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmDetailsDelete)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmDetailsDelete As frmDetailsDelete

            ''' <summary>
            ''' Two reads in a row, such as one calling Show and then one calling Hide, act on one
            ''' window; if Nothing is assigned between them, the second read acts on a newly built
            ''' window instead.
            ''' </summary>
            Public Property frmDisclaimer() As frmDisclaimer
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmDisclaimer = Create__Instance__(Of frmDisclaimer)(Me.m_frmDisclaimer)
                    Return Me.m_frmDisclaimer
                End Get
                Set(ByVal value As frmDisclaimer)
                    If value IsNot Me.m_frmDisclaimer Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmDisclaimer)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmDisclaimer As frmDisclaimer

            ''' <summary>
            ''' The getter writes m_frmDownload on every read, but after the first read it stores
            ''' the same reference that Create__Instance__ handed back, so the write has no visible
            ''' effect.
            ''' </summary>
            Public Property frmDownload() As frmDownload
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmDownload = Create__Instance__(Of frmDownload)(Me.m_frmDownload)
                    Return Me.m_frmDownload
                End Get
                Set(ByVal value As frmDownload)
                    If value IsNot Me.m_frmDownload Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmDownload)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmDownload As frmDownload

            ''' <summary>
            ''' Setter walk-through: Nothing with a stored window passes the IsNot test, skips the
            ''' throw and clears the field; Nothing with the field already Nothing fails the IsNot
            ''' test and does nothing.
            ''' </summary>
            Public Property frmDownloadSettings() As frmDownloadSettings
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmDownloadSettings = Create__Instance__(Of frmDownloadSettings)(Me.m_frmDownloadSettings)
                    Return Me.m_frmDownloadSettings
                End Get
                Set(ByVal value As frmDownloadSettings)
                    If value IsNot Me.m_frmDownloadSettings Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmDownloadSettings)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmDownloadSettings As frmDownloadSettings

            ''' <summary>
            ''' A frmExport created elsewhere with New is unrelated to this property; the getter
            ''' returns it only if it is written straight into m_frmExport, which the setter would
            ''' refuse.
            ''' </summary>
            Public Property frmExport() As frmExport
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmExport = Create__Instance__(Of frmExport)(Me.m_frmExport)
                    Return Me.m_frmExport
                End Get
                Set(ByVal value As frmExport)
                    If value IsNot Me.m_frmExport Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmExport)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmExport As frmExport

            ''' <summary>
            ''' No lock guards m_frmExternalTools; each MyWindows object is reached from one thread
            ''' at a time through the per-thread provider behind My.Windows.
            ''' </summary>
            Public Property frmExternalTools() As frmExternalTools
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmExternalTools = Create__Instance__(Of frmExternalTools)(Me.m_frmExternalTools)
                    Return Me.m_frmExternalTools
                End Get
                Set(ByVal value As frmExternalTools)
                    If value IsNot Me.m_frmExternalTools Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmExternalTools)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmExternalTools As frmExternalTools

            ''' <summary>
            ''' While frmFilter is being constructed, the creating table holds the frmFilter type;
            ''' the Finally block removes it whether the constructor returns or throws.
            ''' </summary>
            Public Property frmFilter() As frmFilter
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmFilter = Create__Instance__(Of frmFilter)(Me.m_frmFilter)
                    Return Me.m_frmFilter
                End Get
                Set(ByVal value As frmFilter)
                    If value IsNot Me.m_frmFilter Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmFilter)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmFilter As frmFilter

            ''' <summary>
            ''' The first read has a side effect: it runs the frmFilterEdit constructor, including
            ''' any work that constructor does, before the window is returned.
            ''' </summary>
            Public Property frmFilterEdit() As frmFilterEdit
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmFilterEdit = Create__Instance__(Of frmFilterEdit)(Me.m_frmFilterEdit)
                    Return Me.m_frmFilterEdit
                End Get
                Set(ByVal value As frmFilterEdit)
                    If value IsNot Me.m_frmFilterEdit Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmFilterEdit)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmFilterEdit As frmFilterEdit

            ''' <summary>
            ''' Setting frmGasSwitch to Nothing and reading it again gives a different reference
            ''' from the earlier read, so code that kept the old reference keeps working with the
            ''' old window.
            ''' </summary>
            Public Property frmGasSwitch() As frmGasSwitch
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmGasSwitch = Create__Instance__(Of frmGasSwitch)(Me.m_frmGasSwitch)
                    Return Me.m_frmGasSwitch
                End Get
                Set(ByVal value As frmGasSwitch)
                    If value IsNot Me.m_frmGasSwitch Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmGasSwitch)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmGasSwitch As frmGasSwitch

            ''' <summary>
            ''' The ArgumentException thrown for a non-Nothing value leaves m_frmImageViewer
            ''' untouched, so a rejected assignment does not lose the cached window.
            ''' </summary>
            Public Property frmImageViewer() As frmImageViewer
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmImageViewer = Create__Instance__(Of frmImageViewer)(Me.m_frmImageViewer)
                    Return Me.m_frmImageViewer
                End Get
                Set(ByVal value As frmImageViewer)
                    If value IsNot Me.m_frmImageViewer Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmImageViewer)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmImageViewer As frmImageViewer

            ''' <summary>
            ''' DebuggerHidden sits on the getter only; stepping into an assignment to frmImport
            ''' still enters the setter and its check.
            ''' </summary>
            Public Property frmImport() As frmImport
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmImport = Create__Instance__(Of frmImport)(Me.m_frmImport)
                    Return Me.m_frmImport
                End Get
                Set(ByVal value As frmImport)
                    If value IsNot Me.m_frmImport Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmImport)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmImport As frmImport

            ''' <summary>
            ''' Nested reads work only across types that are not already under construction: if this
            ''' window's constructor reads frmImport and frmImport's constructor reads this
            ''' property, that last read throws because this type is still marked.
            ''' </summary>
            Public Property frmImportAlrevo() As frmImportAlrevo
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmImportAlrevo = Create__Instance__(Of frmImportAlrevo)(Me.m_frmImportAlrevo)
                    Return Me.m_frmImportAlrevo
                End Get
                Set(ByVal value As frmImportAlrevo)
                    If value IsNot Me.m_frmImportAlrevo Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmImportAlrevo)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmImportAlrevo As frmImportAlrevo

            ''' <summary>
            ''' The value returned is the field after assignment, so the reader gets exactly the
            ''' object that later reads will also get until the field is cleared.
            ''' </summary>
            Public Property frmImportEOL() As frmImportEOL
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmImportEOL = Create__Instance__(Of frmImportEOL)(Me.m_frmImportEOL)
                    Return Me.m_frmImportEOL
                End Get
                Set(ByVal value As frmImportEOL)
                    If value IsNot Me.m_frmImportEOL Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmImportEOL)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmImportEOL As frmImportEOL

            ''' <summary>
            ''' Create__Instance__ receives m_frmInfo by value, so only the getter's assignment
            ''' updates the field; on the setter path, Dispose__Instance__ takes the field ByRef
            ''' instead.
            ''' </summary>
            Public Property frmInfo() As frmInfo
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmInfo = Create__Instance__(Of frmInfo)(Me.m_frmInfo)
                    Return Me.m_frmInfo
                End Get
                Set(ByVal value As frmInfo)
                    If value IsNot Me.m_frmInfo Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmInfo)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmInfo As frmInfo

            ''' <summary>
            ''' The setter compares with IsNot, which tests reference identity; no Equals override
            ''' on the window affects whether a value counts as different from the stored one.
            ''' </summary>
            Public Property frmIPSelection() As frmIPSelection
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmIPSelection = Create__Instance__(Of frmIPSelection)(Me.m_frmIPSelection)
                    Return Me.m_frmIPSelection
                End Get
                Set(ByVal value As frmIPSelection)
                    If value IsNot Me.m_frmIPSelection Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmIPSelection)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmIPSelection As frmIPSelection

            ''' <summary>
            ''' Clearing this property is required before a fresh frmListDialog can be shown after
            ''' the previous one closed: WPF does not allow Show on a closed window, and the getter
            ''' keeps returning it.
            ''' </summary>
            Public Property frmListDialog() As frmListDialog
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmListDialog = Create__Instance__(Of frmListDialog)(Me.m_frmListDialog)
                    Return Me.m_frmListDialog
                End Get
                Set(ByVal value As frmListDialog)
                    If value IsNot Me.m_frmListDialog Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmListDialog)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmListDialog As frmListDialog

            ''' <summary>
            ''' The getter never returns Nothing: either the stored window comes back or a new one
            ''' is constructed, and a failing constructor surfaces as an exception instead.
            ''' </summary>
            Public Property frmLogbook() As frmLogbook
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmLogbook = Create__Instance__(Of frmLogbook)(Me.m_frmLogbook)
                    Return Me.m_frmLogbook
                End Get
                Set(ByVal value As frmLogbook)
                    If value IsNot Me.m_frmLogbook Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmLogbook)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmLogbook As frmLogbook

            ''' <summary>
            ''' A read from frmLogin's own constructor throws the InvalidOperationException raised
            ''' in Create__Instance__; a read from another window's constructor is allowed and
            ''' builds frmLogin nested inside that construction.
            ''' </summary>
            Public Property frmLogin() As frmLogin
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmLogin = Create__Instance__(Of frmLogin)(Me.m_frmLogin)
                    Return Me.m_frmLogin
                End Get
                Set(ByVal value As frmLogin)
                    If value IsNot Me.m_frmLogin Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmLogin)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmLogin As frmLogin

            ''' <summary>
            ''' A frmMain constructed anywhere else with New is a separate object from the one
            ''' returned here; this property only knows the instance it built itself or one written
            ''' into m_frmMain.
            ''' </summary>
            Public Property frmMain() As frmMain
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmMain = Create__Instance__(Of frmMain)(Me.m_frmMain)
                    Return Me.m_frmMain
                End Get
                Set(ByVal value As frmMain)
                    If value IsNot Me.m_frmMain Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmMain)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmMain As frmMain

            ''' <summary>
            ''' A frmMap is constructed only when some code reads this property; declaring the
            ''' property and field builds nothing by itself.
            ''' </summary>
            Public Property frmMap() As frmMap
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmMap = Create__Instance__(Of frmMap)(Me.m_frmMap)
                    Return Me.m_frmMap
                End Get
                Set(ByVal value As frmMap)
                    If value IsNot Me.m_frmMap Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmMap)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmMap As frmMap

            ''' <summary>
            ''' An exception from the frmOstcFirmware constructor passes through the Try/Finally in
            ''' Create__Instance__ uncaught; the Finally only removes the type mark, so the caller
            ''' must handle the exception.
            ''' </summary>
            Public Property frmOstcFirmware() As frmOstcFirmware
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmOstcFirmware = Create__Instance__(Of frmOstcFirmware)(Me.m_frmOstcFirmware)
                    Return Me.m_frmOstcFirmware
                End Get
                Set(ByVal value As frmOstcFirmware)
                    If value IsNot Me.m_frmOstcFirmware Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmOstcFirmware)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmOstcFirmware As frmOstcFirmware

            ''' <summary>
            ''' Assigning the stored instance to itself, My.Windows.frmOstcSettings =
            ''' My.Windows.frmOstcSettings, makes IsNot False, so neither the throw nor the clearing
            ''' runs.
            ''' </summary>
            Public Property frmOstcSettings() As frmOstcSettings
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmOstcSettings = Create__Instance__(Of frmOstcSettings)(Me.m_frmOstcSettings)
                    Return Me.m_frmOstcSettings
                End Get
                Set(ByVal value As frmOstcSettings)
                    If value IsNot Me.m_frmOstcSettings Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmOstcSettings)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmOstcSettings As frmOstcSettings

            ''' <summary>
            ''' Clearing the field drops only this class's reference; the old frmOstcSimulator stays
            ''' alive while other code or WPF's list of open windows still refers to it.
            ''' </summary>
            Public Property frmOstcSimulator() As frmOstcSimulator
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmOstcSimulator = Create__Instance__(Of frmOstcSimulator)(Me.m_frmOstcSimulator)
                    Return Me.m_frmOstcSimulator
                End Get
                Set(ByVal value As frmOstcSimulator)
                    If value IsNot Me.m_frmOstcSimulator Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmOstcSimulator)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmOstcSimulator As frmOstcSimulator

            ''' <summary>
            ''' The setter compares with the current field before it checks for Nothing, and that
            ''' order matters: with the checks reversed, re-assigning the stored instance would
            ''' throw.
            ''' </summary>
            Public Property frmPhotoManager() As frmPhotoManager
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmPhotoManager = Create__Instance__(Of frmPhotoManager)(Me.m_frmPhotoManager)
                    Return Me.m_frmPhotoManager
                End Get
                Set(ByVal value As frmPhotoManager)
                    If value IsNot Me.m_frmPhotoManager Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmPhotoManager)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmPhotoManager As frmPhotoManager

            ''' <summary>
            ''' The stored frmPrint lasts as long as this thread's MyWindows object, unless the
            ''' property is set to Nothing or the public field is overwritten.
            ''' </summary>
            Public Property frmPrint() As frmPrint
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmPrint = Create__Instance__(Of frmPrint)(Me.m_frmPrint)
                    Return Me.m_frmPrint
                End Get
                Set(ByVal value As frmPrint)
                    If value IsNot Me.m_frmPrint Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmPrint)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmPrint As frmPrint

            ''' <summary>
            ''' If frmProfileAdjust's constructor reads this property, the inner call throws before
            ''' it touches the table; whether or not the constructor catches that exception, the
            ''' outer call's Finally still removes the frmProfileAdjust mark.
            ''' </summary>
            Public Property frmProfileAdjust() As frmProfileAdjust
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmProfileAdjust = Create__Instance__(Of frmProfileAdjust)(Me.m_frmProfileAdjust)
                    Return Me.m_frmProfileAdjust
                End Get
                Set(ByVal value As frmProfileAdjust)
                    If value IsNot Me.m_frmProfileAdjust Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmProfileAdjust)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmProfileAdjust As frmProfileAdjust

            ''' <summary>
            ''' This property holds a single frmProfileCompare, so two windows of this type at once
            ''' are not available through it; any further instance has to be created with New
            ''' outside My.Windows.
            ''' </summary>
            Public Property frmProfileCompare() As frmProfileCompare
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmProfileCompare = Create__Instance__(Of frmProfileCompare)(Me.m_frmProfileCompare)
                    Return Me.m_frmProfileCompare
                End Get
                Set(ByVal value As frmProfileCompare)
                    If value IsNot Me.m_frmProfileCompare Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmProfileCompare)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmProfileCompare As frmProfileCompare

            ''' <summary>
            ''' After frmProfileEditor = Nothing, the field is Nothing and the type is not marked,
            ''' so the next read takes the same path as the very first one.
            ''' </summary>
            Public Property frmProfileEditor() As frmProfileEditor
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmProfileEditor = Create__Instance__(Of frmProfileEditor)(Me.m_frmProfileEditor)
                    Return Me.m_frmProfileEditor
                End Get
                Set(ByVal value As frmProfileEditor)
                    If value IsNot Me.m_frmProfileEditor Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmProfileEditor)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmProfileEditor As frmProfileEditor

            ''' <summary>
            ''' The getter returns m_frmProfileFormat itself rather than a saved copy, so a direct
            ''' write to the field changes what later reads return.
            ''' </summary>
            Public Property frmProfileFormat() As frmProfileFormat
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmProfileFormat = Create__Instance__(Of frmProfileFormat)(Me.m_frmProfileFormat)
                    Return Me.m_frmProfileFormat
                End Get
                Set(ByVal value As frmProfileFormat)
                    If value IsNot Me.m_frmProfileFormat Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmProfileFormat)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmProfileFormat As frmProfileFormat

            ''' <summary>
            ''' The generic argument fixes the created type to exactly frmProfileInsert; this getter
            ''' cannot produce a window of a derived type.
            ''' </summary>
            Public Property frmProfileInsert() As frmProfileInsert
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmProfileInsert = Create__Instance__(Of frmProfileInsert)(Me.m_frmProfileInsert)
                    Return Me.m_frmProfileInsert
                End Get
                Set(ByVal value As frmProfileInsert)
                    If value IsNot Me.m_frmProfileInsert Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmProfileInsert)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmProfileInsert As frmProfileInsert

            ''' <summary>
            ''' Setting this property to Nothing while frmProfilePaste's constructor is still
            ''' running further up the stack clears nothing, since the field is still Nothing then;
            ''' the outer getter stores the finished window afterwards anyway.
            ''' </summary>
            Public Property frmProfilePaste() As frmProfilePaste
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmProfilePaste = Create__Instance__(Of frmProfilePaste)(Me.m_frmProfilePaste)
                    Return Me.m_frmProfilePaste
                End Get
                Set(ByVal value As frmProfilePaste)
                    If value IsNot Me.m_frmProfilePaste Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmProfilePaste)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmProfilePaste As frmProfilePaste

            ''' <summary>
            ''' The ArgumentException here carries no parameter name; its message is the only sign
            ''' that the setter accepts Nothing alone.
            ''' </summary>
            Public Property frmProfileSelector() As frmProfileSelector
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmProfileSelector = Create__Instance__(Of frmProfileSelector)(Me.m_frmProfileSelector)
                    Return Me.m_frmProfileSelector
                End Get
                Set(ByVal value As frmProfileSelector)
                    If value IsNot Me.m_frmProfileSelector Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmProfileSelector)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmProfileSelector As frmProfileSelector

            ''' <summary>
            ''' After frmPropertyDialog is shown with ShowDialog and closed, reading the property
            ''' again returns that same object, because nothing in this class clears the field when
            ''' the dialog closes.
            ''' </summary>
            Public Property frmPropertyDialog() As frmPropertyDialog
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmPropertyDialog = Create__Instance__(Of frmPropertyDialog)(Me.m_frmPropertyDialog)
                    Return Me.m_frmPropertyDialog
                End Get
                Set(ByVal value As frmPropertyDialog)
                    If value IsNot Me.m_frmPropertyDialog Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmPropertyDialog)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmPropertyDialog As frmPropertyDialog

            ''' <summary>
            ''' frmReg and frmReg2 are separate types with separate fields, so each has its own
            ''' cached window and its own mark in the creating table, and either may construct the
            ''' other.
            ''' </summary>
            Public Property frmReg() As frmReg
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmReg = Create__Instance__(Of frmReg)(Me.m_frmReg)
                    Return Me.m_frmReg
                End Get
                Set(ByVal value As frmReg)
                    If value IsNot Me.m_frmReg Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmReg)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmReg As frmReg

            ''' <summary>
            ''' Clearing frmReg2 leaves m_frmReg untouched; each setter clears only its own field
            ''' through Dispose__Instance__.
            ''' </summary>
            Public Property frmReg2() As frmReg2
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmReg2 = Create__Instance__(Of frmReg2)(Me.m_frmReg2)
                    Return Me.m_frmReg2
                End Get
                Set(ByVal value As frmReg2)
                    If value IsNot Me.m_frmReg2 Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmReg2)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmReg2 As frmReg2

            ''' <summary>
            ''' Reading frmSettings only to check whether it exists constructs it; testing
            ''' m_frmSettings Is Nothing checks without constructing anything.
            ''' </summary>
            Public Property frmSettings() As frmSettings
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmSettings = Create__Instance__(Of frmSettings)(Me.m_frmSettings)
                    Return Me.m_frmSettings
                End Get
                Set(ByVal value As frmSettings)
                    If value IsNot Me.m_frmSettings Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmSettings)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmSettings As frmSettings

            ''' <summary>
            ''' Once construction succeeds, m_frmShareDive is set and the type is no longer marked,
            ''' so later reads, including reads from other windows' constructors, return the stored
            ''' window without touching the table.
            ''' </summary>
            Public Property frmShareDive() As frmShareDive
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmShareDive = Create__Instance__(Of frmShareDive)(Me.m_frmShareDive)
                    Return Me.m_frmShareDive
                End Get
                Set(ByVal value As frmShareDive)
                    If value IsNot Me.m_frmShareDive Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmShareDive)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmShareDive As frmShareDive

            ''' <summary>
            ''' A non-Nothing value that is the stored instance by reference is accepted silently;
            ''' any other instance raises ArgumentException before Dispose__Instance__ is reached.
            ''' </summary>
            Public Property frmSignature() As frmSignature
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmSignature = Create__Instance__(Of frmSignature)(Me.m_frmSignature)
                    Return Me.m_frmSignature
                End Get
                Set(ByVal value As frmSignature)
                    If value IsNot Me.m_frmSignature Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmSignature)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmSignature As frmSignature

            ''' <summary>
            ''' The window is constructed on whichever thread reads this property; WPF requires that
            ''' thread to be STA and the window to be used only from it afterwards.
            ''' </summary>
            Public Property frmSort() As frmSort
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmSort = Create__Instance__(Of frmSort)(Me.m_frmSort)
                    Return Me.m_frmSort
                End Get
                Set(ByVal value As frmSort)
                    If value IsNot Me.m_frmSort Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmSort)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmSort As frmSort

            ''' <summary>
            ''' Because the getter always stores what Create__Instance__ returns, a throwing
            ''' constructor is the only way a read can leave m_frmStatistics Nothing.
            ''' </summary>
            Public Property frmStatistics() As frmStatistics
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmStatistics = Create__Instance__(Of frmStatistics)(Me.m_frmStatistics)
                    Return Me.m_frmStatistics
                End Get
                Set(ByVal value As frmStatistics)
                    If value IsNot Me.m_frmStatistics Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmStatistics)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmStatistics As frmStatistics

            ''' <summary>
            ''' The creating table is keyed by GetType(frmSync), the closed generic argument, so the
            ''' mark is shared by every read of this property on the thread but by no other window
            ''' type.
            ''' </summary>
            Public Property frmSync() As frmSync
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmSync = Create__Instance__(Of frmSync)(Me.m_frmSync)
                    Return Me.m_frmSync
                End Get
                Set(ByVal value As frmSync)
                    If value IsNot Me.m_frmSync Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmSync)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmSync As frmSync

            ''' <summary>
            ''' frmTable and frmTableSearch may each read the other from their constructors,
            ''' provided the chain never loops back to a type that is still being constructed.
            ''' </summary>
            Public Property frmTable() As frmTable
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmTable = Create__Instance__(Of frmTable)(Me.m_frmTable)
                    Return Me.m_frmTable
                End Get
                Set(ByVal value As frmTable)
                    If value IsNot Me.m_frmTable Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmTable)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmTable As frmTable

            ''' <summary>
            ''' Loop example: frmTable's constructor reads frmTableSearch, and frmTableSearch's
            ''' constructor reads frmTable; frmTable is still marked, so the innermost read throws
            ''' InvalidOperationException, and unless it is caught both constructions fail, leaving
            ''' both fields Nothing.
            ''' </summary>
            Public Property frmTableSearch() As frmTableSearch
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmTableSearch = Create__Instance__(Of frmTableSearch)(Me.m_frmTableSearch)
                    Return Me.m_frmTableSearch
                End Get
                Set(ByVal value As frmTableSearch)
                    If value IsNot Me.m_frmTableSearch Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmTableSearch)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmTableSearch As frmTableSearch

            ''' <summary>
            ''' The setter rejects a non-Nothing value before looking at the window at all, so even
            ''' a hidden or closed frmTank cannot be stored through this property.
            ''' </summary>
            Public Property frmTank() As frmTank
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmTank = Create__Instance__(Of frmTank)(Me.m_frmTank)
                    Return Me.m_frmTank
                End Get
                Set(ByVal value As frmTank)
                    If value IsNot Me.m_frmTank Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmTank)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmTank As frmTank

            ''' <summary>
            ''' Each read returns the same frmTaskDialog, so values one caller sets on it, such as
            ''' Title or Owner, are still there for the next caller unless the property has been
            ''' cleared.
            ''' </summary>
            Public Property frmTaskDialog() As frmTaskDialog
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmTaskDialog = Create__Instance__(Of frmTaskDialog)(Me.m_frmTaskDialog)
                    Return Me.m_frmTaskDialog
                End Get
                Set(ByVal value As frmTaskDialog)
                    If value IsNot Me.m_frmTaskDialog Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmTaskDialog)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmTaskDialog As frmTaskDialog

            ''' <summary>
            ''' Reading this property from a Closing or Closed handler of frmTemplateManager returns
            ''' the window being closed, because this class does not clear the field when a window
            ''' closes.
            ''' </summary>
            Public Property frmTemplateManager() As frmTemplateManager
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmTemplateManager = Create__Instance__(Of frmTemplateManager)(Me.m_frmTemplateManager)
                    Return Me.m_frmTemplateManager
                End Get
                Set(ByVal value As frmTemplateManager)
                    If value IsNot Me.m_frmTemplateManager Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmTemplateManager)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmTemplateManager As frmTemplateManager

            ''' <summary>
            ''' The sequence read, clear, read yields two different frmTimezone objects, and the
            ''' first one can then no longer be reached through My.Windows.
            ''' </summary>
            Public Property frmTimezone() As frmTimezone
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmTimezone = Create__Instance__(Of frmTimezone)(Me.m_frmTimezone)
                    Return Me.m_frmTimezone
                End Get
                Set(ByVal value As frmTimezone)
                    If value IsNot Me.m_frmTimezone Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmTimezone)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmTimezone As frmTimezone

            ''' <summary>
            ''' m_frmTree starts as Nothing and is filled only by this getter or by a direct write,
            ''' so the order of fields within MyWindows makes no difference.
            ''' </summary>
            Public Property frmTree() As frmTree
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmTree = Create__Instance__(Of frmTree)(Me.m_frmTree)
                    Return Me.m_frmTree
                End Get
                Set(ByVal value As frmTree)
                    If value IsNot Me.m_frmTree Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmTree)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmTree As frmTree

            ''' <summary>
            ''' Exceptions from the frmUpdate constructor appear at the first read of this property,
            ''' not at startup, because this class constructs no window ahead of time.
            ''' </summary>
            Public Property frmUpdate() As frmUpdate
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmUpdate = Create__Instance__(Of frmUpdate)(Me.m_frmUpdate)
                    Return Me.m_frmUpdate
                End Get
                Set(ByVal value As frmUpdate)
                    If value IsNot Me.m_frmUpdate Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmUpdate)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmUpdate As frmUpdate

            ''' <summary>
            ''' frmUser is unrelated to the module's User property: that one returns the provider's
            ''' ApplicationServices.User object, while this one returns a window of type frmUser.
            ''' </summary>
            Public Property frmUser() As frmUser
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmUser = Create__Instance__(Of frmUser)(Me.m_frmUser)
                    Return Me.m_frmUser
                End Get
                Set(ByVal value As frmUser)
                    If value IsNot Me.m_frmUser Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmUser)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmUser As frmUser

            ''' <summary>
            ''' Setting frmWeb to Nothing twice in a row is harmless: the second assignment finds
            ''' the field already Nothing and returns without calling Dispose__Instance__.
            ''' </summary>
            Public Property frmWeb() As frmWeb
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmWeb = Create__Instance__(Of frmWeb)(Me.m_frmWeb)
                    Return Me.m_frmWeb
                End Get
                Set(ByVal value As frmWeb)
                    If value IsNot Me.m_frmWeb Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmWeb)
                    End If
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmWeb As frmWeb

            ''' <summary>
            ''' As with every window property here, the getter cannot be used from
            ''' frmWelcomecenter's own constructor and the setter can only clear, so code that needs
            ''' a separate instance should create and keep its own reference.
            ''' </summary>
            Public Property frmWelcomecenter() As frmWelcomecenter
                <Global.System.Diagnostics.DebuggerHidden()> _
                Get
                    Me.m_frmWelcomecenter = Create__Instance__(Of frmWelcomecenter)(Me.m_frmWelcomecenter)
                    Return Me.m_frmWelcomecenter
                End Get
                Set(ByVal value As frmWelcomecenter)
                    If value IsNot Me.m_frmWelcomecenter Then
                        If value IsNot Nothing Then
                            Throw New ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_frmWelcomecenter)
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Direct writes to this public field bypass both the Nothing-only rule and the
            ''' construction guard, and the getter returns any value written here unchanged.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public m_frmWelcomecenter As frmWelcomecenter

        End Class

    End Module

End Namespace

#End If
