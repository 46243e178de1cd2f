Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class OSTCRes

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Alrevo.OSTCRes", GetType(OSTCRes).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property DE() As String
            Get
                Return ResourceManager.GetString("DE", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF0() As String
            Get
                Return ResourceManager.GetString("DECF0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF1() As String
            Get
                Return ResourceManager.GetString("DECF1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF10() As String
            Get
                Return ResourceManager.GetString("DECF10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF11() As String
            Get
                Return ResourceManager.GetString("DECF11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF12() As String
            Get
                Return ResourceManager.GetString("DECF12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF13() As String
            Get
                Return ResourceManager.GetString("DECF13", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF14() As String
            Get
                Return ResourceManager.GetString("DECF14", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF15() As String
            Get
                Return ResourceManager.GetString("DECF15", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF15Mk2() As String
            Get
                Return ResourceManager.GetString("DECF15Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF16() As String
            Get
                Return ResourceManager.GetString("DECF16", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF17() As String
            Get
                Return ResourceManager.GetString("DECF17", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF18() As String
            Get
                Return ResourceManager.GetString("DECF18", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF19() As String
            Get
                Return ResourceManager.GetString("DECF19", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF2() As String
            Get
                Return ResourceManager.GetString("DECF2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF20() As String
            Get
                Return ResourceManager.GetString("DECF20", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF21() As String
            Get
                Return ResourceManager.GetString("DECF21", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF22() As String
            Get
                Return ResourceManager.GetString("DECF22", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF23() As String
            Get
                Return ResourceManager.GetString("DECF23", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF24() As String
            Get
                Return ResourceManager.GetString("DECF24", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF25() As String
            Get
                Return ResourceManager.GetString("DECF25", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF26() As String
            Get
                Return ResourceManager.GetString("DECF26", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF27() As String
            Get
                Return ResourceManager.GetString("DECF27", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF28() As String
            Get
                Return ResourceManager.GetString("DECF28", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF29() As String
            Get
                Return ResourceManager.GetString("DECF29", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF3() As String
            Get
                Return ResourceManager.GetString("DECF3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF30() As String
            Get
                Return ResourceManager.GetString("DECF30", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF31() As String
            Get
                Return ResourceManager.GetString("DECF31", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF32() As String
            Get
                Return ResourceManager.GetString("DECF32", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF33() As String
            Get
                Return ResourceManager.GetString("DECF33", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF34() As String
            Get
                Return ResourceManager.GetString("DECF34", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF34Mk2() As String
            Get
                Return ResourceManager.GetString("DECF34Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF35() As String
            Get
                Return ResourceManager.GetString("DECF35", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF35Mk2() As String
            Get
                Return ResourceManager.GetString("DECF35Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF36() As String
            Get
                Return ResourceManager.GetString("DECF36", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF36Mk2() As String
            Get
                Return ResourceManager.GetString("DECF36Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF37() As String
            Get
                Return ResourceManager.GetString("DECF37", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF37Mk2() As String
            Get
                Return ResourceManager.GetString("DECF37Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF38() As String
            Get
                Return ResourceManager.GetString("DECF38", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF39() As String
            Get
                Return ResourceManager.GetString("DECF39", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF39Mk2() As String
            Get
                Return ResourceManager.GetString("DECF39Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF4() As String
            Get
                Return ResourceManager.GetString("DECF4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF40() As String
            Get
                Return ResourceManager.GetString("DECF40", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF40Mk2() As String
            Get
                Return ResourceManager.GetString("DECF40Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF41() As String
            Get
                Return ResourceManager.GetString("DECF41", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF41Mk2() As String
            Get
                Return ResourceManager.GetString("DECF41Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF42() As String
            Get
                Return ResourceManager.GetString("DECF42", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF43Mk2() As String
            Get
                Return ResourceManager.GetString("DECF43Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF44Mk2() As String
            Get
                Return ResourceManager.GetString("DECF44Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF45Mk2() As String
            Get
                Return ResourceManager.GetString("DECF45Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF46Mk2() As String
            Get
                Return ResourceManager.GetString("DECF46Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF47Mk2() As String
            Get
                Return ResourceManager.GetString("DECF47Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF48() As String
            Get
                Return ResourceManager.GetString("DECF48", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF48Mk2() As String
            Get
                Return ResourceManager.GetString("DECF48Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF49Mk2() As String
            Get
                Return ResourceManager.GetString("DECF49Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF5() As String
            Get
                Return ResourceManager.GetString("DECF5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF50Mk2() As String
            Get
                Return ResourceManager.GetString("DECF50Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF51Mk2() As String
            Get
                Return ResourceManager.GetString("DECF51Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF52Mk2() As String
            Get
                Return ResourceManager.GetString("DECF52Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF53Mk2() As String
            Get
                Return ResourceManager.GetString("DECF53Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF54Mk2() As String
            Get
                Return ResourceManager.GetString("DECF54Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF55Mk2() As String
            Get
                Return ResourceManager.GetString("DECF55Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF56Mk2() As String
            Get
                Return ResourceManager.GetString("DECF56Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF57Mk2() As String
            Get
                Return ResourceManager.GetString("DECF57Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF58Mk2() As String
            Get
                Return ResourceManager.GetString("DECF58Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF6() As String
            Get
                Return ResourceManager.GetString("DECF6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF7() As String
            Get
                Return ResourceManager.GetString("DECF7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF8() As String
            Get
                Return ResourceManager.GetString("DECF8", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DECF9() As String
            Get
                Return ResourceManager.GetString("DECF9", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EN() As String
            Get
                Return ResourceManager.GetString("EN", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF0() As String
            Get
                Return ResourceManager.GetString("ENCF0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF1() As String
            Get
                Return ResourceManager.GetString("ENCF1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF10() As String
            Get
                Return ResourceManager.GetString("ENCF10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF11() As String
            Get
                Return ResourceManager.GetString("ENCF11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF12() As String
            Get
                Return ResourceManager.GetString("ENCF12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF13() As String
            Get
                Return ResourceManager.GetString("ENCF13", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF14() As String
            Get
                Return ResourceManager.GetString("ENCF14", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF15() As String
            Get
                Return ResourceManager.GetString("ENCF15", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF15Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF15Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF16() As String
            Get
                Return ResourceManager.GetString("ENCF16", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF17() As String
            Get
                Return ResourceManager.GetString("ENCF17", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF18() As String
            Get
                Return ResourceManager.GetString("ENCF18", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF19() As String
            Get
                Return ResourceManager.GetString("ENCF19", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF2() As String
            Get
                Return ResourceManager.GetString("ENCF2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF20() As String
            Get
                Return ResourceManager.GetString("ENCF20", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF21() As String
            Get
                Return ResourceManager.GetString("ENCF21", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF22() As String
            Get
                Return ResourceManager.GetString("ENCF22", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF23() As String
            Get
                Return ResourceManager.GetString("ENCF23", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF24() As String
            Get
                Return ResourceManager.GetString("ENCF24", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF25() As String
            Get
                Return ResourceManager.GetString("ENCF25", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF26() As String
            Get
                Return ResourceManager.GetString("ENCF26", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF27() As String
            Get
                Return ResourceManager.GetString("ENCF27", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF28() As String
            Get
                Return ResourceManager.GetString("ENCF28", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF29() As String
            Get
                Return ResourceManager.GetString("ENCF29", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF3() As String
            Get
                Return ResourceManager.GetString("ENCF3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF30() As String
            Get
                Return ResourceManager.GetString("ENCF30", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF31() As String
            Get
                Return ResourceManager.GetString("ENCF31", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF32() As String
            Get
                Return ResourceManager.GetString("ENCF32", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF33() As String
            Get
                Return ResourceManager.GetString("ENCF33", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF34() As String
            Get
                Return ResourceManager.GetString("ENCF34", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF34Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF34Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF35() As String
            Get
                Return ResourceManager.GetString("ENCF35", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF35Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF35Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF36() As String
            Get
                Return ResourceManager.GetString("ENCF36", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF36Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF36Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF37() As String
            Get
                Return ResourceManager.GetString("ENCF37", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF37Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF37Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF38() As String
            Get
                Return ResourceManager.GetString("ENCF38", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF39() As String
            Get
                Return ResourceManager.GetString("ENCF39", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF39Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF39Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF4() As String
            Get
                Return ResourceManager.GetString("ENCF4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF40() As String
            Get
                Return ResourceManager.GetString("ENCF40", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF40Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF40Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF41() As String
            Get
                Return ResourceManager.GetString("ENCF41", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF41Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF41Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF42() As String
            Get
                Return ResourceManager.GetString("ENCF42", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF43Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF43Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF44Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF44Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF45Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF45Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF46Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF46Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF47Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF47Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF48() As String
            Get
                Return ResourceManager.GetString("ENCF48", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF48Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF48Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF49Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF49Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF5() As String
            Get
                Return ResourceManager.GetString("ENCF5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF50Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF50Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF51Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF51Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF52Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF52Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF53Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF53Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF54Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF54Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF55Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF55Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF56Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF56Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF57Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF57Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF58Mk2() As String
            Get
                Return ResourceManager.GetString("ENCF58Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF6() As String
            Get
                Return ResourceManager.GetString("ENCF6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF7() As String
            Get
                Return ResourceManager.GetString("ENCF7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF8() As String
            Get
                Return ResourceManager.GetString("ENCF8", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ENCF9() As String
            Get
                Return ResourceManager.GetString("ENCF9", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ES() As String
            Get
                Return ResourceManager.GetString("ES", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF0() As String
            Get
                Return ResourceManager.GetString("ESCF0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF1() As String
            Get
                Return ResourceManager.GetString("ESCF1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF10() As String
            Get
                Return ResourceManager.GetString("ESCF10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF11() As String
            Get
                Return ResourceManager.GetString("ESCF11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF12() As String
            Get
                Return ResourceManager.GetString("ESCF12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF13() As String
            Get
                Return ResourceManager.GetString("ESCF13", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF14() As String
            Get
                Return ResourceManager.GetString("ESCF14", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF15() As String
            Get
                Return ResourceManager.GetString("ESCF15", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF15Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF15Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF16() As String
            Get
                Return ResourceManager.GetString("ESCF16", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF17() As String
            Get
                Return ResourceManager.GetString("ESCF17", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF18() As String
            Get
                Return ResourceManager.GetString("ESCF18", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF19() As String
            Get
                Return ResourceManager.GetString("ESCF19", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF2() As String
            Get
                Return ResourceManager.GetString("ESCF2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF20() As String
            Get
                Return ResourceManager.GetString("ESCF20", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF21() As String
            Get
                Return ResourceManager.GetString("ESCF21", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF22() As String
            Get
                Return ResourceManager.GetString("ESCF22", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF23() As String
            Get
                Return ResourceManager.GetString("ESCF23", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF24() As String
            Get
                Return ResourceManager.GetString("ESCF24", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF25() As String
            Get
                Return ResourceManager.GetString("ESCF25", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF26() As String
            Get
                Return ResourceManager.GetString("ESCF26", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF27() As String
            Get
                Return ResourceManager.GetString("ESCF27", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF28() As String
            Get
                Return ResourceManager.GetString("ESCF28", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF29() As String
            Get
                Return ResourceManager.GetString("ESCF29", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF3() As String
            Get
                Return ResourceManager.GetString("ESCF3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF30() As String
            Get
                Return ResourceManager.GetString("ESCF30", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF31() As String
            Get
                Return ResourceManager.GetString("ESCF31", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF32() As String
            Get
                Return ResourceManager.GetString("ESCF32", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF33() As String
            Get
                Return ResourceManager.GetString("ESCF33", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF34() As String
            Get
                Return ResourceManager.GetString("ESCF34", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF34Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF34Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF35() As String
            Get
                Return ResourceManager.GetString("ESCF35", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF35Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF35Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF36() As String
            Get
                Return ResourceManager.GetString("ESCF36", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF36Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF36Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF37() As String
            Get
                Return ResourceManager.GetString("ESCF37", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF37Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF37Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF38() As String
            Get
                Return ResourceManager.GetString("ESCF38", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF39() As String
            Get
                Return ResourceManager.GetString("ESCF39", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF39Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF39Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF4() As String
            Get
                Return ResourceManager.GetString("ESCF4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF40() As String
            Get
                Return ResourceManager.GetString("ESCF40", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF40Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF40Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF41() As String
            Get
                Return ResourceManager.GetString("ESCF41", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF41Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF41Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF42() As String
            Get
                Return ResourceManager.GetString("ESCF42", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF43Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF43Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF44Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF44Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF45Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF45Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF46Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF46Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF47Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF47Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF48() As String
            Get
                Return ResourceManager.GetString("ESCF48", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF48Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF48Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF49Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF49Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF5() As String
            Get
                Return ResourceManager.GetString("ESCF5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF50Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF50Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF51Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF51Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF52Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF52Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF53Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF53Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF54Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF54Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF55Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF55Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF56Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF56Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF57Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF57Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF58Mk2() As String
            Get
                Return ResourceManager.GetString("ESCF58Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF6() As String
            Get
                Return ResourceManager.GetString("ESCF6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF7() As String
            Get
                Return ResourceManager.GetString("ESCF7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF8() As String
            Get
                Return ResourceManager.GetString("ESCF8", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ESCF9() As String
            Get
                Return ResourceManager.GetString("ESCF9", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FR() As String
            Get
                Return ResourceManager.GetString("FR", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF0() As String
            Get
                Return ResourceManager.GetString("FRCF0", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF1() As String
            Get
                Return ResourceManager.GetString("FRCF1", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF10() As String
            Get
                Return ResourceManager.GetString("FRCF10", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF11() As String
            Get
                Return ResourceManager.GetString("FRCF11", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF12() As String
            Get
                Return ResourceManager.GetString("FRCF12", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF13() As String
            Get
                Return ResourceManager.GetString("FRCF13", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF14() As String
            Get
                Return ResourceManager.GetString("FRCF14", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF15() As String
            Get
                Return ResourceManager.GetString("FRCF15", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF15Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF15Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF16() As String
            Get
                Return ResourceManager.GetString("FRCF16", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF17() As String
            Get
                Return ResourceManager.GetString("FRCF17", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF18() As String
            Get
                Return ResourceManager.GetString("FRCF18", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF19() As String
            Get
                Return ResourceManager.GetString("FRCF19", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF2() As String
            Get
                Return ResourceManager.GetString("FRCF2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF20() As String
            Get
                Return ResourceManager.GetString("FRCF20", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF21() As String
            Get
                Return ResourceManager.GetString("FRCF21", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF22() As String
            Get
                Return ResourceManager.GetString("FRCF22", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF23() As String
            Get
                Return ResourceManager.GetString("FRCF23", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF24() As String
            Get
                Return ResourceManager.GetString("FRCF24", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF25() As String
            Get
                Return ResourceManager.GetString("FRCF25", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF26() As String
            Get
                Return ResourceManager.GetString("FRCF26", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF27() As String
            Get
                Return ResourceManager.GetString("FRCF27", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF28() As String
            Get
                Return ResourceManager.GetString("FRCF28", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF29() As String
            Get
                Return ResourceManager.GetString("FRCF29", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF3() As String
            Get
                Return ResourceManager.GetString("FRCF3", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF30() As String
            Get
                Return ResourceManager.GetString("FRCF30", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF31() As String
            Get
                Return ResourceManager.GetString("FRCF31", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF32() As String
            Get
                Return ResourceManager.GetString("FRCF32", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF33() As String
            Get
                Return ResourceManager.GetString("FRCF33", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF34() As String
            Get
                Return ResourceManager.GetString("FRCF34", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF34Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF34Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF35() As String
            Get
                Return ResourceManager.GetString("FRCF35", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF35Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF35Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF36() As String
            Get
                Return ResourceManager.GetString("FRCF36", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF36Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF36Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF37() As String
            Get
                Return ResourceManager.GetString("FRCF37", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF37Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF37Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF38() As String
            Get
                Return ResourceManager.GetString("FRCF38", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF39() As String
            Get
                Return ResourceManager.GetString("FRCF39", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF39Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF39Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF4() As String
            Get
                Return ResourceManager.GetString("FRCF4", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF40() As String
            Get
                Return ResourceManager.GetString("FRCF40", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF40Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF40Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF41() As String
            Get
                Return ResourceManager.GetString("FRCF41", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF41Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF41Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF42() As String
            Get
                Return ResourceManager.GetString("FRCF42", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF43Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF43Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF44Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF44Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF45Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF45Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF46Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF46Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF47Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF47Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF48() As String
            Get
                Return ResourceManager.GetString("FRCF48", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF48Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF48Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF49Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF49Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF5() As String
            Get
                Return ResourceManager.GetString("FRCF5", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF50Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF50Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF51Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF51Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF52Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF52Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF53Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF53Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF54Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF54Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF55Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF55Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF56Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF56Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF57Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF57Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF58Mk2() As String
            Get
                Return ResourceManager.GetString("FRCF58Mk2", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF6() As String
            Get
                Return ResourceManager.GetString("FRCF6", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF7() As String
            Get
                Return ResourceManager.GetString("FRCF7", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF8() As String
            Get
                Return ResourceManager.GetString("FRCF8", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FRCF9() As String
            Get
                Return ResourceManager.GetString("FRCF9", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
