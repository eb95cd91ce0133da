' Declares the delegate signature for handlers of completed asynchronous nfeRecepcaoLote calls,
' which receive the sender and typed args.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFeRecepcao
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub nfeRecepcaoLoteCompletedEventHandler(ByVal sender As Object, ByVal e As nfeRecepcaoLoteCompletedEventArgs)
    
End Namespace
