' A WPF control that shows eight dive readings (depth, temperature, dive time, maximum depth, deco
' time, tank, gas and TTS) as strings, each in its own TextBlock. Each reading is a string
' dependency property that defaults to an empty string, so every block starts blank. The
' constructor binds each TextBlock's Text to the matching property, with the control itself as the
' source. Callers then only set the properties, and the binding system updates the display.
' InitializeComponent must run before the bindings are made, because it creates the TextBlocks
' that the bindings target.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Data

Namespace Alrevo
Public Class DiveComputer

    ''' <summary>
    ''' Each name passed to Register must match the PropertyPath string used in the constructor. If
    ''' one is renamed without the other, the binding fails silently in WPF and the block stays
    ''' blank.
    ''' </summary>
    Public Shared ReadOnly DepthProperty As DependencyProperty = DependencyProperty.Register("Depth", GetType(String), GetType(DiveComputer), New PropertyMetadata("")) _
 , TempProperty As DependencyProperty = DependencyProperty.Register("Temp", GetType(String), GetType(DiveComputer), New PropertyMetadata("")) _
 , DivetimeProperty As DependencyProperty = DependencyProperty.Register("Divetime", GetType(String), GetType(DiveComputer), New PropertyMetadata("")) _
 , MaxDepthProperty As DependencyProperty = DependencyProperty.Register("MaxDepth", GetType(String), GetType(DiveComputer), New PropertyMetadata("")) _
 , DecoTimeProperty As DependencyProperty = DependencyProperty.Register("DecoTime", GetType(String), GetType(DiveComputer), New PropertyMetadata("")) _
 , TankProperty As DependencyProperty = DependencyProperty.Register("Tank", GetType(String), GetType(DiveComputer), New PropertyMetadata("")) _
 , GasProperty As DependencyProperty = DependencyProperty.Register("Gas", GetType(String), GetType(DiveComputer), New PropertyMetadata("")) _
    , TTSProperty As DependencyProperty = DependencyProperty.Register("TTS", GetType(String), GetType(DiveComputer), new PropertyMetadata(""))

    ''' <summary>
    ''' The wrappers only forward to GetValue and SetValue. Bindings and XAML read and write the
    ''' dependency property directly, so any logic added here would not run for updates that come
    ''' through them.
    ''' </summary>
    Public Property Depth() As String
        Get
            Return Me.GetValue(DiveComputer.DepthProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(DiveComputer.DepthProperty, value)
        End Set
    End Property

    Public Property Temp() As String
        Get
            Return Me.GetValue(DiveComputer.TempProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(DiveComputer.TempProperty, value)
        End Set
    End Property

    Public Property Divetime() As String
        Get
            Return Me.GetValue(DiveComputer.DivetimeProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(DiveComputer.DivetimeProperty, value)
        End Set
    End Property

    Public Property MaxDepth() As String
        Get
            Return Me.GetValue(DiveComputer.MaxDepthProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(DiveComputer.MaxDepthProperty, value)
        End Set
    End Property

    Public Property DecoTime() As String
        Get
            Return Me.GetValue(DiveComputer.DecoTimeProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(DiveComputer.DecoTimeProperty, value)
        End Set
    End Property

    Public Property Tank() As String
        Get
            Return Me.GetValue(DiveComputer.TankProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(DiveComputer.TankProperty, value)
        End Set
    End Property
    Public Property Gas() As String
        Get
            Return Me.GetValue(DiveComputer.GasProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(DiveComputer.GasProperty, value)
        End Set
    End Property

    Public Property TTS() As String
        Get
            Return Me.GetValue(DiveComputer.TTSProperty)
        End Get
        Set(ByVal value As String)
            Me.SetValue(DiveComputer.TTSProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The txt* TextBlocks exist only after InitializeComponent, so the bindings must be created
    ''' after that call.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim b As New Binding
        ' Using the control itself as the source keeps the bindings working whatever DataContext
        ' the host window gives this control.
        b.Source = Me
        b.Path = New PropertyPath("Depth")
        txtDepth.SetBinding(TextBlock.TextProperty, b)

        ' Each target gets a new Binding because WPF seals a Binding once it is in use, and
        ' changing it afterwards throws.
        b = New Binding
        b.Source = Me
        b.Path = New PropertyPath("Temp")
        txtTemp.SetBinding(TextBlock.TextProperty, b)

        b = New Binding
        b.Source = Me
        b.Path = New PropertyPath("Divetime")
        txtDivetime.SetBinding(TextBlock.TextProperty, b)

        b = New Binding
        b.Source = Me
        b.Path = New PropertyPath("MaxDepth")
        txtMaxDepth.SetBinding(TextBlock.TextProperty, b)

        b = New Binding
        b.Source = Me
        b.Path = New PropertyPath("DecoTime")
        txtDecoTime.SetBinding(TextBlock.TextProperty, b)

        b = New Binding
        b.Source = Me
        b.Path = New PropertyPath("Tank")
        txtTank.SetBinding(TextBlock.TextProperty, b)

        b = New Binding
        b.Source = Me
        b.Path = New PropertyPath("Gas")
        txtGas.SetBinding(TextBlock.TextProperty, b)

        b = New Binding
        b.Source = Me
        b.Path = New PropertyPath("TTS")
        ' TextBlock.Text binds one way by default, so the blocks only display values and never
        ' write back to the properties.
        txtTTS.SetBinding(TextBlock.TextProperty, b)
    End Sub
End Class
End Namespace
