Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFCeConsultaCSC
    
    ''' <summary>
    ''' This is the only handler in this namespace; it serves the admCscNFCe operation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub admCscNFCeCompletedEventHandler(ByVal sender As Object, ByVal e As admCscNFCeCompletedEventArgs)
    
End Namespace
