' Declares the handler signature for the upload-dive completion event: the sender plus an
' uploadDiveCompletedEventArgs.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Alrevo.Sync.DAN
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.18020")>  _
    Public Delegate Sub uploadDiveCompletedEventHandler(ByVal sender As Object, ByVal e As uploadDiveCompletedEventArgs)
    
End Namespace
