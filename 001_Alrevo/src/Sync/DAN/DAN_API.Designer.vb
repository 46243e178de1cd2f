Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Alrevo.Sync.DAN
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.18020"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ApiControllerBinding", [Namespace]:="urn:ApiControllerwsdl"),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(Profile)),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(GasSwitch))>  _
    Public Class ApiControllerService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private uploadDiveOperationCompleted As System.Threading.SendOrPostCallback
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.Url = "https://diversafetyguardian.org/api/divecomputers?ws=1"
        End Sub
        
        '''<remarks/>
        Public Event uploadDiveCompleted As uploadDiveCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:ApiControllerwsdl#uploadDive", RequestNamespace:="urn:ApiControllerwsdl", ResponseNamespace:="urn:ApiControllerwsdl")>  _
        Public Function uploadDive(ByVal user As DanUser, ByVal token As String, ByVal dive As Dive, ByVal test As Integer) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("uploadDive", New Object() {user, token, dive, test})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginuploadDive(ByVal user As DanUser, ByVal token As String, ByVal dive As Dive, ByVal test As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("uploadDive", New Object() {user, token, dive, test}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EnduploadDive(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub uploadDiveAsync(ByVal user As DanUser, ByVal token As String, ByVal dive As Dive, ByVal test As Integer)
            Me.uploadDiveAsync(user, token, dive, test, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub uploadDiveAsync(ByVal user As DanUser, ByVal token As String, ByVal dive As Dive, ByVal test As Integer, ByVal userState As Object)
            If (Me.uploadDiveOperationCompleted Is Nothing) Then
                Me.uploadDiveOperationCompleted = AddressOf Me.OnuploadDiveOperationCompleted
            End If
            Me.InvokeAsync("uploadDive", New Object() {user, token, dive, test}, Me.uploadDiveOperationCompleted, userState)
        End Sub
        
        Private Sub OnuploadDiveOperationCompleted(ByVal arg As Object)
            If (Not (Me.uploadDiveCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent uploadDiveCompleted(Me, New uploadDiveCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.18020"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:ApiControllerwsdl"),  _
     System.Serializable()>  _
    Public Class DanUser
        
        Private dan_idField As String
        
        Private dan_passwordField As String
        
        '''<remarks/>
        Public Property dan_id() As String
            Get
                Return Me.dan_idField
            End Get
            Set
                Me.dan_idField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property dan_password() As String
            Get
                Return Me.dan_passwordField
            End Get
            Set
                Me.dan_passwordField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.18020"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:ApiControllerwsdl"),  _
     System.Serializable()>  _
    Public Class Profile
        
        Private timeField As Integer
        
        Private depthField As Single
        
        Private temperatureField As Single
        
        Private gasswitch_idField As Integer
        
        Private tank_pressureField As Integer
        
        Private ppo2Field As Single
        
        Private ppheField As Single
        
        '''<remarks/>
        Public Property time() As Integer
            Get
                Return Me.timeField
            End Get
            Set
                Me.timeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property depth() As Single
            Get
                Return Me.depthField
            End Get
            Set
                Me.depthField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property temperature() As Single
            Get
                Return Me.temperatureField
            End Get
            Set
                Me.temperatureField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property gasswitch_id() As Integer
            Get
                Return Me.gasswitch_idField
            End Get
            Set
                Me.gasswitch_idField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property tank_pressure() As Integer
            Get
                Return Me.tank_pressureField
            End Get
            Set
                Me.tank_pressureField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ppo2() As Single
            Get
                Return Me.ppo2Field
            End Get
            Set
                Me.ppo2Field = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property pphe() As Single
            Get
                Return Me.ppheField
            End Get
            Set
                Me.ppheField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.18020"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:ApiControllerwsdl"),  _
     System.Serializable()>  _
    Public Class GasSwitch
        
        Private idField As Integer
        
        Private o2Field As Integer
        
        Private heField As Integer
        
        Private volumeField As Integer
        
        '''<remarks/>
        Public Property id() As Integer
            Get
                Return Me.idField
            End Get
            Set
                Me.idField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property o2() As Integer
            Get
                Return Me.o2Field
            End Get
            Set
                Me.o2Field = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property he() As Integer
            Get
                Return Me.heField
            End Get
            Set
                Me.heField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property volume() As Integer
            Get
                Return Me.volumeField
            End Get
            Set
                Me.volumeField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.18020"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="urn:ApiControllerwsdl"),  _
     System.Serializable()>  _
    Public Class Dive
        
        Private computercodeField As String
        
        Private softwarecodeField As String
        
        Private startimeField As String
        
        Private divetypeField As Integer
        
        Private apneaField As Integer
        
        Private gasswitchesField() As GasSwitch
        
        Private profileField() As Profile
        
        '''<remarks/>
        Public Property computercode() As String
            Get
                Return Me.computercodeField
            End Get
            Set
                Me.computercodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property softwarecode() As String
            Get
                Return Me.softwarecodeField
            End Get
            Set
                Me.softwarecodeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property startime() As String
            Get
                Return Me.startimeField
            End Get
            Set
                Me.startimeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property divetype() As Integer
            Get
                Return Me.divetypeField
            End Get
            Set
                Me.divetypeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property apnea() As Integer
            Get
                Return Me.apneaField
            End Get
            Set
                Me.apneaField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property gasswitches() As GasSwitch()
            Get
                Return Me.gasswitchesField
            End Get
            Set
                Me.gasswitchesField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property profile() As Profile()
            Get
                Return Me.profileField
            End Get
            Set
                Me.profileField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.18020"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class uploadDiveCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.18020")>  _
    Public Delegate Sub uploadDiveCompletedEventHandler(ByVal sender As Object, ByVal e As uploadDiveCompletedEventArgs)
    
End Namespace
