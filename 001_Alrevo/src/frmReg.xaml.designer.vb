Namespace Alrevo
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>  _
Partial Public Class frmReg
    Inherits System.Windows.Window
    Implements Global.System.Windows.Markup.IComponentConnector
    
    '''<summary>
    '''tabCtrl-Steuerelement
    '''</summary>
    Friend WithEvents tabCtrl As Global.System.Windows.Controls.TabControl
    
    '''<summary>
    '''tabCode60-Steuerelement
    '''</summary>
    Friend WithEvents tabCode60 As Global.System.Windows.Controls.TabItem
    
    '''<summary>
    '''picIcon1-Steuerelement
    '''</summary>
    Friend WithEvents picIcon1 As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''lblMessage1-Steuerelement
    '''</summary>
    Friend WithEvents lblMessage1 As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''lblName1-Steuerelement
    '''</summary>
    Friend WithEvents lblName1 As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''lblCode1-Steuerelement
    '''</summary>
    Friend WithEvents lblCode1 As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtName1-Steuerelement
    '''</summary>
    Friend WithEvents txtName1 As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''txtCode1-Steuerelement
    '''</summary>
    Friend WithEvents txtCode1 As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''imgCode1-Steuerelement
    '''</summary>
    Friend WithEvents imgCode1 As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''lblStatus1-Steuerelement
    '''</summary>
    Friend WithEvents lblStatus1 As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''tabCode50-Steuerelement
    '''</summary>
    Friend WithEvents tabCode50 As Global.System.Windows.Controls.TabItem
    
    '''<summary>
    '''picIcon2-Steuerelement
    '''</summary>
    Friend WithEvents picIcon2 As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''lblMessage2-Steuerelement
    '''</summary>
    Friend WithEvents lblMessage2 As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''txtCode2-Steuerelement
    '''</summary>
    Friend WithEvents txtCode2 As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''imgCode2-Steuerelement
    '''</summary>
    Friend WithEvents imgCode2 As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''grdEmail-Steuerelement
    '''</summary>
    Friend WithEvents grdEmail As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''txtEmail-Steuerelement
    '''</summary>
    Friend WithEvents txtEmail As Global.System.Windows.Controls.TextBox
    
    '''<summary>
    '''cmbEmail-Steuerelement
    '''</summary>
    Friend WithEvents cmbEmail As Global.System.Windows.Controls.ComboBox
    
    '''<summary>
    '''btnUpdate-Steuerelement
    '''</summary>
    Friend WithEvents btnUpdate As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnPayPal-Steuerelement
    '''</summary>
    Friend WithEvents btnPayPal As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''btnShareIt-Steuerelement
    '''</summary>
    Friend WithEvents btnShareIt As Global.System.Windows.Controls.Image
    
    '''<summary>
    '''lblPrice-Steuerelement
    '''</summary>
    Friend WithEvents lblPrice As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''lblStatus2-Steuerelement
    '''</summary>
    Friend WithEvents lblStatus2 As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''lnkInfo-Steuerelement
    '''</summary>
    Friend WithEvents lnkInfo As Global.Alrevo.Controls.LinkLabel
    
    '''<summary>
    '''btnOK-Steuerelement
    '''</summary>
    Friend WithEvents btnOK As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnCancel-Steuerelement
    '''</summary>
    Friend WithEvents btnCancel As Global.System.Windows.Controls.Button
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Public Sub InitializeComponent() Implements Global.System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Dim resourceLocater As Global.System.Uri = New Global.System.Uri("/Obtavan;component/tools/frmreg.xaml", Global.System.UriKind.Relative)
        Global.System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")>  _
    Friend Function _CreateDelegate(ByVal delegateType As Global.System.Type, ByVal handler As String) As Global.System.Delegate
        Return Global.System.Delegate.CreateDelegate(delegateType, Me, handler)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1033:InterfaceMethodsShouldBeCallableByChildTypes"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Maintainability", "CA1502:AvoidExcessiveComplexity"),  _
     Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1800:DoNotCastUnnecessarily")>  _
    Public Sub System_Windows_Markup_IComponentConnector_Connect(ByVal connectionId As Integer, ByVal target As Object) Implements Global.System.Windows.Markup.IComponentConnector.Connect
        If (connectionId = 1) Then
            Me.tabCtrl = CType(target,Global.System.Windows.Controls.TabControl)
            Return
        End If
        If (connectionId = 2) Then
            Me.tabCode60 = CType(target,Global.System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 3) Then
            Me.picIcon1 = CType(target,Global.System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 4) Then
            Me.lblMessage1 = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 5) Then
            Me.lblName1 = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 6) Then
            Me.lblCode1 = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 7) Then
            Me.txtName1 = CType(target,Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 8) Then
            Me.txtCode1 = CType(target,Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 9) Then
            Me.imgCode1 = CType(target,Global.System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 10) Then
            Me.lblStatus1 = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 11) Then
            Me.tabCode50 = CType(target,Global.System.Windows.Controls.TabItem)
            Return
        End If
        If (connectionId = 12) Then
            Me.picIcon2 = CType(target,Global.System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 13) Then
            Me.lblMessage2 = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 14) Then
            Me.txtCode2 = CType(target,Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 15) Then
            Me.imgCode2 = CType(target,Global.System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 16) Then
            Me.grdEmail = CType(target,Global.System.Windows.Controls.Grid)
            Return
        End If
        If (connectionId = 17) Then
            Me.txtEmail = CType(target,Global.System.Windows.Controls.TextBox)
            Return
        End If
        If (connectionId = 18) Then
            Me.cmbEmail = CType(target,Global.System.Windows.Controls.ComboBox)
            Return
        End If
        If (connectionId = 19) Then
            Me.btnUpdate = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 20) Then
            Me.btnPayPal = CType(target,Global.System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 21) Then
            Me.btnShareIt = CType(target,Global.System.Windows.Controls.Image)
            Return
        End If
        If (connectionId = 22) Then
            Me.lblPrice = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 23) Then
            Me.lblStatus2 = CType(target,Global.System.Windows.Controls.TextBlock)
            Return
        End If
        If (connectionId = 24) Then
            Me.lnkInfo = CType(target,Global.Alrevo.Controls.LinkLabel)
            Return
        End If
        If (connectionId = 25) Then
            Me.btnOK = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        If (connectionId = 26) Then
            Me.btnCancel = CType(target,Global.System.Windows.Controls.Button)
            Return
        End If
        Me._contentLoaded = true
    End Sub
End Class
End Namespace
