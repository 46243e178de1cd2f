' Displays a set of dive readings, each as text, in a panel of TextBlocks. Every reading is a
' String dependency property whose default is the empty string. The constructor binds each
' TextBlock to its matching property on this same control. Callers and XAML therefore only set the
' properties, and the display follows without further code. Clear sets each of the eight readings
' back to the empty default.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Alrevo.Converter

Namespace Alrevo.Controls
Public Class DiveComputer

#Region "Properties"

    ''' <summary>
    ''' The name given to Register has to match the CLR property and the PropertyPath used in the
    ''' constructor exactly. Otherwise the binding finds nothing to display. The same holds for each
    ''' registration below.
    ''' </summary>
    Public Shared ReadOnly DepthProperty As DependencyProperty = _
       DependencyProperty.Register("Depth", GetType(String), _
       GetType(DiveComputer), New PropertyMetadata(""))

    Public Shared ReadOnly TemperatureProperty As DependencyProperty = _
   DependencyProperty.Register("Temperature", GetType(String), _
   GetType(DiveComputer), New PropertyMetadata(""))

    Public Shared ReadOnly DivetimeProperty As DependencyProperty = _
   DependencyProperty.Register("Divetime", GetType(String), _
   GetType(DiveComputer), New PropertyMetadata(""))

    Public Shared ReadOnly MaxDepthProperty As DependencyProperty = _
   DependencyProperty.Register("MaxDepth", GetType(String), _
   GetType(DiveComputer), New PropertyMetadata(""))

    Public Shared ReadOnly DecoTimeProperty As DependencyProperty = _
   DependencyProperty.Register("DecoTime", GetType(String), _
   GetType(DiveComputer), New PropertyMetadata(""))

    Public Shared ReadOnly TankProperty As DependencyProperty = _
   DependencyProperty.Register("Tank", GetType(String), _
   GetType(DiveComputer), New PropertyMetadata(""))

    Public Shared ReadOnly GasProperty As DependencyProperty = _
   DependencyProperty.Register("Gas", GetType(String), _
   GetType(DiveComputer), New PropertyMetadata(""))

    Public Shared ReadOnly TTSProperty As DependencyProperty = _
   DependencyProperty.Register("TTS", GetType(String), _
   GetType(DiveComputer), New PropertyMetadata(""))

    ''' <summary>
    ''' WPF bindings and XAML call GetValue and SetValue directly and skip these wrappers. Logic
    ''' added to a getter or setter would therefore not run for those callers. GetValue returns
    ''' Object and is converted to String implicitly.
    ''' </summary>
    Public Property Depth() As String
        Get
            Return Me.GetValue(DepthProperty)
        End Get
        Set(value As String)
            Me.SetValue(DepthProperty, value)
        End Set
    End Property

    Public Property Temperature() As String
        Get
            Return Me.GetValue(TemperatureProperty)
        End Get
        Set(value As String)
            Me.SetValue(TemperatureProperty, value)
        End Set
    End Property

    Public Property Divetime() As String
        Get
            Return Me.GetValue(DivetimeProperty)
        End Get
        Set(value As String)
            Me.SetValue(DivetimeProperty, value)
        End Set
    End Property

    Public Property MaxDepth() As String
        Get
            Return Me.GetValue(MaxDepthProperty)
        End Get
        Set(value As String)
            Me.SetValue(MaxDepthProperty, value)
        End Set
    End Property

    Public Property DecoTime() As String
        Get
            Return Me.GetValue(DecoTimeProperty)
        End Get
        Set(value As String)
            Me.SetValue(DecoTimeProperty, value)
        End Set
    End Property

    Public Property Tank() As String
        Get
            Return Me.GetValue(TankProperty)
        End Get
        Set(value As String)
            Me.SetValue(TankProperty, value)
        End Set
    End Property

    Public Property Gas() As String
        Get
            Return Me.GetValue(GasProperty)
        End Get
        Set(value As String)
            Me.SetValue(GasProperty, value)
        End Set
    End Property

    Public Property TTS() As String
        Get
            Return Me.GetValue(TTSProperty)
        End Get
        Set(value As String)
            Me.SetValue(TTSProperty, value)
        End Set
    End Property

#End Region

#Region "Functions"

    ''' <summary>
    ''' InitializeComponent has to run first, because the named TextBlocks don't exist until it has
    ''' loaded the XAML.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Source is set to the control itself, so the binding doesn't depend on the DataContext
        ' that a host might assign.
        Dim myBinding As Binding = New Binding()
        myBinding.Source = Me
        myBinding.Path = New PropertyPath("Depth")
        Me.txtDepth.SetBinding(TextBlock.TextProperty, myBinding)
        ' A Binding object can't be changed once it has been used in SetBinding. Each TextBlock
        ' therefore gets a new instance rather than the previous one with a new Path.
        myBinding = New Binding()
        myBinding.Source = Me
        myBinding.Path = New PropertyPath("Temperature")
        Me.txtTemperature.SetBinding(TextBlock.TextProperty, myBinding)
        myBinding = New Binding()
        myBinding.Source = Me
        myBinding.Path = New PropertyPath("Divetime")
        Me.txtDivetime.SetBinding(TextBlock.TextProperty, myBinding)
        myBinding = New Binding()
        myBinding.Source = Me
        myBinding.Path = New PropertyPath("MaxDepth")
        Me.txtMaxDepth.SetBinding(TextBlock.TextProperty, myBinding)
        myBinding = New Binding()
        myBinding.Source = Me
        myBinding.Path = New PropertyPath("DecoTime")
        Me.txtDecoTime.SetBinding(TextBlock.TextProperty, myBinding)
        myBinding = New Binding()
        myBinding.Source = Me
        myBinding.Path = New PropertyPath("Tank")
        Me.txtTank.SetBinding(TextBlock.TextProperty, myBinding)
        myBinding = New Binding()
        myBinding.Source = Me
        myBinding.Path = New PropertyPath("Gas")
        Me.txtGas.SetBinding(TextBlock.TextProperty, myBinding)
        myBinding = New Binding()
        myBinding.Source = Me
        myBinding.Path = New PropertyPath("TTS")
        Me.txtTTS.SetBinding(TextBlock.TextProperty, myBinding)
    End Sub

    ''' <summary>
    ''' Every display goes blank at once through the bindings set up in the constructor, since empty
    ''' text is also each property's default.
    ''' </summary>
    Public Sub Clear()
        Me.Depth = ""
        Me.Temperature = ""
        Me.Divetime = ""
        Me.MaxDepth = ""
        Me.DecoTime = ""
        Me.Tank = ""
        Me.Gas = ""
        Me.TTS = ""
    End Sub

#End Region

End Class
End Namespace
