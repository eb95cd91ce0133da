Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFCeRetRecepcao2
    
    ''' <summary>
    ''' Shares its name with the delegate in NFeRetRecepcao2, but the two are not interchangeable.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub nfeRetRecepcao2CompletedEventHandler(ByVal sender As Object, ByVal e As nfeRetRecepcao2CompletedEventArgs)
    
End Namespace
