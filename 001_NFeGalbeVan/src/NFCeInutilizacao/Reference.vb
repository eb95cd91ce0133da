Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFCeInutilizacao
    
    ''' <summary>
    ''' Shares its name with the delegates in NfeInutilizacao2 and NfeInutilizacao_2, but each is a
    ''' distinct type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub nfeInutilizacaoNF2CompletedEventHandler(ByVal sender As Object, ByVal e As nfeInutilizacaoNF2CompletedEventArgs)
    
End Namespace
