Namespace Alrevo
Partial Class frmMain
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''frmMain Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents frmMain As Global.Alrevo.frmMain
    
    '''<summary>
    '''grdMain Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents grdMain As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''brdBackground Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents brdBackground As Global.System.Windows.Controls.Border
    
    '''<summary>
    '''cmnuSidebarShow Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents cmnuSidebarShow As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''cmnuSidebarMin Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents cmnuSidebarMin As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''cmnuSidebarHide Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents cmnuSidebarHide As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''cmnuWidgets Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents cmnuWidgets As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuStatFish Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuStatFish As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuTools Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuTools As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuCalcUnits Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuCalcUnits As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuCalcTools Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuCalcTools As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuOSTCSettings Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuOSTCSettings As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuOSTCSimulator Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuOSTCSimulator As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''SepAdmin Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents SepAdmin As Global.System.Windows.Controls.Separator
    
    '''<summary>
    '''mnuFixLogbookLinks Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuFixLogbookLinks As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuFixLogbookBuddyLinks Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuFixLogbookBuddyLinks As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuExternalTools Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuExternalTools As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuWindow Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuWindow As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuSidebarShow Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuSidebarShow As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuSidebarMin Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuSidebarMin As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuSidebarHide Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuSidebarHide As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuWidgets Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuWidgets As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuBackground Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuBackground As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuWindowReset Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuWindowReset As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuWindowClose Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuWindowClose As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuHelp Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuHelp As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuWelcomecenter Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuWelcomecenter As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuTOC Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuTOC As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuReportManual Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuReportManual As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuWebsite Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuWebsite As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuForum Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuForum As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuSupport Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuSupport As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuBlog Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuBlog As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuPrivacy Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuPrivacy As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''SepHelp1 Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents SepHelp1 As Global.System.Windows.Controls.Separator
    
    '''<summary>
    '''mnuFacebook Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuFacebook As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuTwitter Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuTwitter As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''SepHelp2 Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents SepHelp2 As Global.System.Windows.Controls.Separator
    
    '''<summary>
    '''mnuOrder Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuOrder As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuRegister Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuRegister As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuUpdate Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuUpdate As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''mnuInfo Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents mnuInfo As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''brdSidebar2 Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents brdSidebar2 As Global.System.Windows.Controls.Border
    
    '''<summary>
    '''tbbOpen Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbOpen As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''tbbPrint Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbPrint As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''tbbSync Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbSync As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''tbbWeb Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbWeb As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''tbbDetails Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbDetails As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''tbbUser Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbUser As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''tbbEquipment Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbEquipment As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''tbbLogbook Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbLogbook As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''tbbTable Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbTable As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''tbbMap Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbMap As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''tbbStatistics Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbStatistics As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''tbbTree Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbTree As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''tbbCalcUnits Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbCalcUnits As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''tbbCalcTools Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents tbbCalcTools As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''brdSidebar1 Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents brdSidebar1 As Global.System.Windows.Controls.Border
    
    '''<summary>
    '''cmnuSidebarShow2 Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents cmnuSidebarShow2 As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''cmnuSidebarMin2 Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents cmnuSidebarMin2 As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''cmnuSidebarHide2 Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents cmnuSidebarHide2 As Global.System.Windows.Controls.MenuItem
    
    '''<summary>
    '''panHome Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents panHome As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''scrHome Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents scrHome As Global.System.Windows.Controls.ScrollViewer
    
    '''<summary>
    '''stkSidebar1 Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents stkSidebar1 As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''lblImport Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents lblImport As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''btnDownload Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents btnDownload As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''stkMyImports Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents stkMyImports As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''lnkMyImports Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents lnkMyImports As Global.Alrevo.Controls.LinkLabel
    
    '''<summary>
    '''lblExport Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents lblExport As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''stkMyExports Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents stkMyExports As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''lnkMyExports Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents lnkMyExports As Global.Alrevo.Controls.LinkLabel
    
    '''<summary>
    '''stkLogInfo Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents stkLogInfo As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''lblInfoLogFile Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents lblInfoLogFile As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''lblInfoDives Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents lblInfoDives As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''lblInfoSize Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents lblInfoSize As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''lblInfoChanged Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents lblInfoChanged As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''lblInfoBackup Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents lblInfoBackup As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''scrImport Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents scrImport As Global.System.Windows.Controls.ScrollViewer
    
    '''<summary>
    '''stkImport Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents stkImport As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''scrExport Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents scrExport As Global.System.Windows.Controls.ScrollViewer
    
    '''<summary>
    '''stkExport Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents stkExport As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''stkSidebar2 Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents stkSidebar2 As Global.System.Windows.Controls.StackPanel
    
    '''<summary>
    '''btnHome Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents btnHome As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''btnImport Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents btnImport As Global.Alrevo.Controls.ToolbarButton
    
    '''<summary>
    '''btnExport Name Field
    '''</summary>
    '''<remarks></remarks>
    Friend WithEvents btnExport As Global.Alrevo.Controls.ToolbarButton
    
    ''' <summary>
    ''' Starts False, as any Boolean field does until assigned, and Connect writes it only in its
    ''' last statement, which runs when connectionId matches none of the ids 1 to 144. A call with
    ''' id 5 therefore leaves it unchanged, while a call with id 0 or 145 sets it True.
    ''' </summary>
    Private _contentLoaded As Boolean

    ''' <summary>
    ''' Connect implements IComponentConnector. As WPF's XAML loader builds the window's element
    ''' tree, it passes each element that has a connection id to this method along with that id. The
    ''' method stores the object in the matching field, so code in the class can reach the element
    ''' by name. DebuggerNonUserCode makes the debugger step over the method. EditorBrowsable Never
    ''' keeps it out of IntelliSense lists, which marks it as an entry point for the loader rather
    ''' than for hand-written calls.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public Sub Connect(ByVal connectionId As Integer, ByVal target As Object) Implements System.Windows.Markup.IComponentConnector.Connect
        ' The tests run in ascending id order and every matching branch ends in Return, so each
        ' call writes at most one field. The cost grows with the id: id 1 matches on the first
        ' comparison and id 144 only on the 144th. An unknown id runs all 144 comparisons before
        ' it reaches the flag at the end.
        If (connectionId = 1) Then
            ' Every branch converts with CType, which for these reference types is a checked cast.
            ' A target of an unrelated runtime type throws InvalidCastException before the
            ' assignment, so the field keeps its old value. Nothing passes through the cast and
            ' stores Nothing. Because the fields are declared WithEvents, the assignment also
            ' detaches any Handles-clause handlers from the previous object and attaches them to
            ' the new one.
            Me.frmMain = CType(target,Global.Alrevo.frmMain)
            Return
        End If
        ' Id 2 must deliver a Grid or a subclass of Grid. A StackPanel sent with this id fails the
        ' cast, even though Grid and StackPanel both derive from Panel.
        If (connectionId = 2) Then
            Me.grdMain = CType(target,Global.System.Windows.Controls.Grid)
            Return
        End If
        ' Id 3 is the first of three Border branches; the others are id 102 and id 117. All three
        ' share one type, so if two of these ids were swapped, each Border name would silently
        ' refer to the other object with no cast error to reveal it.
        If (connectionId = 3) Then
            Me.brdBackground = CType(target,Global.System.Windows.Controls.Border)
            Return
        End If
        ' Ids 4 to 8 are five consecutive MenuItem fields whose names start with cmnu. The sidebar
        ' show, min and hide names appear again without the prefix at ids 78 to 80 and with a
        ' trailing 2 at ids 118 to 120. Those are nine distinct fields, and each is written only
        ' by its own id.
        If (connectionId = 4) Then
            Me.cmnuSidebarShow = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 5) Then
            Me.cmnuSidebarMin = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 6) Then
            Me.cmnuSidebarHide = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Each id is handled on its own with no memory of earlier calls, so the order in which the
        ' loader sends ids does not change the final field values. Id 7 gives the same result
        ' whether it arrives before or after id 6.
        If (connectionId = 7) Then
            Me.cmnuWidgets = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 8) Then
            Me.cmnuBackground = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Id 9 is the only branch that casts to WrapPanel. Every other id, from 1 to 8 and from 10
        ' to 144, casts to a different type, so this is the one id that accepts a WrapPanel
        ' target.
        If (connectionId = 9) Then
            Me.panWidgets = CType(target,Global.System.Windows.Controls.WrapPanel)
            Return
        End If
        ' Ids 10 to 72 form an unbroken run of MenuItem branches: 72 − 10 + 1 = 63 of them. For
        ' any of these ids, a target that is not a MenuItem, or a type derived from it, throws on
        ' the cast.
        If (connectionId = 10) Then
            Me.mnuFile = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 11) Then
            Me.mnuLogbookNew = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 12) Then
            Me.mnuLogbookOpen = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 13) Then
            Me.mnuLogbookSave = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 14) Then
            Me.mnuLogbookFolder = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 15) Then
            Me.mnuLogbookShare = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 16) Then
            Me.mnuPrint = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' The field's declared type and the CType target in its branch must both agree with the
        ' object the loader delivers for that id. If the element type for id 17 or 18 changes,
        ' both the declaration and this branch have to change with it.
        If (connectionId = 17) Then
            Me.mnuUser = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 18) Then
            Me.mnuEquipment = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 19) Then
            Me.mnuDownload = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 20) Then
            Me.mnuImport = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 21) Then
            Me.mnuExport = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 22) Then
            Me.mnuSync = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 23) Then
            Me.mnuSyncAndroid = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 24) Then
            Me.mnuSynciPhone = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 25) Then
            Me.mnuSyncTouch = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Ids 26 to 33 fill mnuWeb and then seven fields whose names extend it, one id each. Like
        ' the rest of the MenuItem run, every field here is set independently of its neighbours.
        If (connectionId = 26) Then
            Me.mnuWeb = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 27) Then
            Me.mnuWebOneDrive = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 28) Then
            Me.mnuWebDropbox = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 29) Then
            Me.mnuWebGDrive = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 30) Then
            Me.mnuWebiCloud = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 31) Then
            Me.mnuWebOwnCloud = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 32) Then
            Me.mnuWebObtavans = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 33) Then
            Me.mnuWebDiveboard = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Ids 34 to 38 cover mnuSettings and four more MenuItems. If the same id is delivered
        ' twice, the second call overwrites the field with the new target, so only the last object
        ' sent for an id is kept.
        If (connectionId = 34) Then
            Me.mnuSettings = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 35) Then
            Me.mnuMaintenance = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 36) Then
            Me.mnuBackup = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 37) Then
            Me.mnuSort = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 38) Then
            Me.mnuCompress = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 39) Then
            Me.mnuHistory = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Ids 40 to 44 map to mnuHistoryLog1 through mnuHistoryLog5 in step, so the number in the
        ' field name is the id minus 39. For example, id 42 gives 42 − 39 = 3 and lands in
        ' mnuHistoryLog3. The mapping comes from these five fixed branches, not from a
        ' calculation, so changing one id does not move the others.
        If (connectionId = 40) Then
            Me.mnuHistoryLog1 = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 41) Then
            Me.mnuHistoryLog2 = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 42) Then
            Me.mnuHistoryLog3 = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 43) Then
            Me.mnuHistoryLog4 = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 44) Then
            Me.mnuHistoryLog5 = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 45) Then
            Me.mnuClose = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Ids 46 to 58 are thirteen more MenuItems, starting with mnuLogbook. Each branch repeats
        ' the full target type in its CType call rather than sharing it, so every cast can be
        ' changed on its own.
        If (connectionId = 46) Then
            Me.mnuLogbook = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 47) Then
            Me.mnuViewLogbook = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 48) Then
            Me.mnuLogCountry = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 49) Then
            Me.mnuLogCity = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 50) Then
            Me.mnuLogPlace = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 51) Then
            Me.mnuLogBuddy = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 52) Then
            Me.mnuLogShop = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 53) Then
            Me.mnuLogTrip = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 54) Then
            Me.mnuLogFish = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 55) Then
            Me.mnuLogbookTable = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 56) Then
            Me.mnuMap = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 57) Then
            Me.mnuTemplates = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 58) Then
            Me.mnuPhotoManager = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 59) Then
            Me.mnuStatistics = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Ids 59 to 67 are mnuStatistics followed by eight fields named mnuStat plus a suffix (60
        ' to 67 is 67 − 60 + 1 = 8). Id 67 ends this group and id 68 begins mnuTools.
        If (connectionId = 60) Then
            Me.mnuStatGeneral = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 61) Then
            Me.mnuStatLocations = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 62) Then
            Me.mnuStatBuddies = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 63) Then
            Me.mnuStatDivetype = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 64) Then
            Me.mnuStatDate = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 65) Then
            Me.mnuStatEquipment = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 66) Then
            Me.mnuStatTrips = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 67) Then
            Me.mnuStatFish = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 68) Then
            Me.mnuTools = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Ids 68 to 72 are the last five branches of the unbroken MenuItem run that started at id
        ' 10.
        If (connectionId = 69) Then
            Me.mnuCalcUnits = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 70) Then
            Me.mnuCalcTools = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 71) Then
            Me.mnuOSTCSettings = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 72) Then
            Me.mnuOSTCSimulator = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Id 73 breaks the MenuItem pattern with a Separator. Separator does not derive from
        ' MenuItem, so the cast type here differs from the branches around it. A Separator sent
        ' with id 72 or 74 would throw instead of being stored.
        If (connectionId = 73) Then
            Me.SepAdmin = CType(target,Global.System.Windows.Controls.Separator)
            Return
        End If
        ' Ids 74 to 76 return to MenuItem. From here up to id 101, only ids 94 and 97 differ, and
        ' both are Separators again, so the three Separator fields are ids 73, 94 and 97.
        If (connectionId = 74) Then
            Me.mnuFixLogbookLinks = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 75) Then
            Me.mnuFixLogbookBuddyLinks = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 76) Then
            Me.mnuExternalTools = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Ids 77 to 84 start with mnuWindow. Ids 78 to 80 hold the unprefixed sidebar show, min
        ' and hide items that match the cmnu ones at ids 4 to 6. Because the names differ,
        ' assigning one set never touches the other.
        If (connectionId = 77) Then
            Me.mnuWindow = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 78) Then
            Me.mnuSidebarShow = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 79) Then
            Me.mnuSidebarMin = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 80) Then
            Me.mnuSidebarHide = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 81) Then
            Me.mnuWidgets = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 82) Then
            Me.mnuBackground = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 83) Then
            Me.mnuWindowReset = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 84) Then
            Me.mnuWindowClose = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Ids 85 to 101 run from mnuHelp to mnuInfo. That is seventeen ids: fifteen MenuItems plus
        ' the two Separators at 94 and 97.
        If (connectionId = 85) Then
            Me.mnuHelp = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 86) Then
            Me.mnuWelcomecenter = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 87) Then
            Me.mnuTOC = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 88) Then
            Me.mnuReportManual = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 89) Then
            Me.mnuWebsite = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 90) Then
            Me.mnuForum = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 91) Then
            Me.mnuSupport = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 92) Then
            Me.mnuBlog = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 93) Then
            Me.mnuPrivacy = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Ids 94 and 97 feed SepHelp1 and SepHelp2 in that order. They are three ids apart, with
        ' the MenuItems at 95 and 96 between them.
        If (connectionId = 94) Then
            Me.SepHelp1 = CType(target,Global.System.Windows.Controls.Separator)
            Return
        End If
        If (connectionId = 95) Then
            Me.mnuFacebook = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 96) Then
            Me.mnuTwitter = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 97) Then
            Me.SepHelp2 = CType(target,Global.System.Windows.Controls.Separator)
            Return
        End If
        If (connectionId = 98) Then
            Me.mnuOrder = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 99) Then
            Me.mnuRegister = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 100) Then
            Me.mnuUpdate = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 101) Then
            Me.mnuInfo = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Id 102 is the second of the three Border branches (3, 102 and 117). The next fourteen
        ' ids are toolbar buttons rather than MenuItems.
        If (connectionId = 102) Then
            Me.brdSidebar2 = CType(target,Global.System.Windows.Controls.Border)
            Return
        End If
        ' Ids 103 to 116 are fourteen consecutive fields whose names start with tbb, and each
        ' casts to Alrevo.Controls.ToolbarButton. Any object sent with one of these ids that is
        ' not a ToolbarButton, or a type derived from it, throws InvalidCastException.
        If (connectionId = 103) Then
            Me.tbbOpen = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 104) Then
            Me.tbbPrint = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 105) Then
            Me.tbbSync = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 106) Then
            Me.tbbWeb = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 107) Then
            Me.tbbDetails = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 108) Then
            Me.tbbUser = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 109) Then
            Me.tbbEquipment = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 110) Then
            Me.tbbLogbook = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 111) Then
            Me.tbbTable = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 112) Then
            Me.tbbMap = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 113) Then
            Me.tbbStatistics = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 114) Then
            Me.tbbTree = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 115) Then
            Me.tbbCalcUnits = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 116) Then
            Me.tbbCalcTools = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        ' Id 117 is the third Border and goes to brdSidebar1, while brdSidebar2 came earlier at id
        ' 102. The digits in the two names run in the opposite order to their ids.
        If (connectionId = 117) Then
            Me.brdSidebar1 = CType(target,Global.System.Windows.Controls.Border)
            Return
        End If
        ' Ids 118 to 120 are the third set of sidebar show, min and hide MenuItems, marked by a
        ' trailing 2. Together with ids 4 to 6 and 78 to 80, that makes nine MenuItem fields
        ' sharing these three base names.
        If (connectionId = 118) Then
            Me.cmnuSidebarShow2 = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 119) Then
            Me.cmnuSidebarMin2 = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        If (connectionId = 120) Then
            Me.cmnuSidebarHide2 = CType(target,Global.System.Windows.Controls.MenuItem)
            Return
        End If
        ' Id 121 is the second Grid, after grdMain at id 2. Id 122 is the first of three
        ' ScrollViewers; the other two, scrImport and scrExport, come at ids 137 and 139.
        If (connectionId = 121) Then
            Me.panHome = CType(target,Global.System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 122) Then
            Me.scrHome = CType(target,Global.System.Windows.Controls.ScrollViewer)
            Return
        End If
        ' Ids 123 to 141 mix StackPanel, TextBlock, ToolbarButton and LinkLabel targets with no
        ' repeating pattern, so each branch's cast has to be matched to its own field. Seven of
        ' these ids go to StackPanels: 123, 126, 129, 131, 138, 140 and 141.
        If (connectionId = 123) Then
            Me.stkSidebar1 = CType(target,Global.System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 124) Then
            Me.lblImport = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        ' Id 125 is one of four ToolbarButton branches outside the tbb run; the other three are
        ' ids 142 to 144. That brings the ToolbarButton total across Connect to 14 + 4 = 18.
        If (connectionId = 125) Then
            Me.btnDownload = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 126) Then
            Me.stkMyImports = CType(target,Global.System.Windows.Controls.StackPanel)
            Return
        End If
        ' Ids 127 and 130 are the only two branches that cast to Alrevo.Controls.LinkLabel. Each
        ' comes right after a StackPanel id, 126 and 129.
        If (connectionId = 127) Then
            Me.lnkMyImports = CType(target,Global.Alrevo.Controls.LinkLabel)
            Return
        End If
        If (connectionId = 128) Then
            Me.lblExport = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 129) Then
            Me.stkMyExports = CType(target,Global.System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 130) Then
            Me.lnkMyExports = CType(target,Global.Alrevo.Controls.LinkLabel)
            Return
        End If
        If (connectionId = 131) Then
            Me.stkLogInfo = CType(target,Global.System.Windows.Controls.StackPanel)
            Return
        End If
        ' Ids 132 to 136 are five TextBlocks in a row named lblInfo. With lblImport at 124 and
        ' lblExport at 128, they make up all seven TextBlock branches.
        If (connectionId = 132) Then
            Me.lblInfoLogFile = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 133) Then
            Me.lblInfoDives = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 134) Then
            Me.lblInfoSize = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 135) Then
            Me.lblInfoChanged = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 136) Then
            Me.lblInfoBackup = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        ' Ids 137 to 140 alternate between ScrollViewer and StackPanel: scrImport then stkImport,
        ' and scrExport then stkExport, so each pair uses two adjacent ids.
        If (connectionId = 137) Then
            Me.scrImport = CType(target,Global.System.Windows.Controls.ScrollViewer)
            Return
        End If
        If (connectionId = 138) Then
            Me.stkImport = CType(target,Global.System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 139) Then
            Me.scrExport = CType(target,Global.System.Windows.Controls.ScrollViewer)
            Return
        End If
        If (connectionId = 140) Then
            Me.stkExport = CType(target,Global.System.Windows.Controls.StackPanel)
            Return
        End If
        If (connectionId = 141) Then
            Me.stkSidebar2 = CType(target,Global.System.Windows.Controls.StackPanel)
            Return
        End If
        ' Ids 142 to 144 are the last three branches. Id 144 is the highest id this method
        ' recognises, and any larger value passes all of them.
        If (connectionId = 142) Then
            Me.btnHome = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 143) Then
            Me.btnImport = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        If (connectionId = 144) Then
            Me.btnExport = CType(target,Global.Alrevo.Controls.ToolbarButton)
            Return
        End If
        ' This line runs only when connectionId matched none of the 144 branches, because every
        ' match returns first. In that case no field is written and the target object is not kept
        ' anywhere; only the flag changes. For example, id 145 is compared against 1 through 144,
        ' finds no match and ends here.
        Me._contentLoaded = true
    End Sub
End Class
End Namespace
