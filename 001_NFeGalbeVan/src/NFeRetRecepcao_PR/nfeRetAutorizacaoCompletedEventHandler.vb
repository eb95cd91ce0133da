' Declares the delegate signature for handlers of completed asynchronous nfeRetAutorizacao calls,
' which receive the sender and typed completion args.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFeRetRecepcao_PR
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub nfeRetAutorizacaoCompletedEventHandler(ByVal sender As Object, ByVal e As nfeRetAutorizacaoCompletedEventArgs)
    
End Namespace
