Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFCeInutilizacao3_PR
    
    ''' <summary>
    ''' Named NF3, unlike the NF2 delegate in NFCeInutilizacao, and declared in the PR namespace.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub nfeInutilizacaoNF3CompletedEventHandler(ByVal sender As Object, ByVal e As nfeInutilizacaoNF3CompletedEventArgs)
    
End Namespace
