Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFCeRetAutorizacao4G
    
    ''' <summary>
    ''' Shares its name with the delegates in NFeRetRecepcao3 and NFeRetRecepcao4, but each is a
    ''' distinct type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub nfeRetAutorizacaoLoteCompletedEventHandler(ByVal sender As Object, ByVal e As nfeRetAutorizacaoLoteCompletedEventArgs)
    
End Namespace
