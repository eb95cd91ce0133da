Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFCeRecepcaoEvento4G
    
    ''' <summary>
    ''' The operation is nfeRecepcaoEventoNF, while n_RecepcaoEvento declares nfeRecepcaoEvento
    ''' without the NF suffix.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub nfeRecepcaoEventoNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeRecepcaoEventoNFCompletedEventArgs)
    
End Namespace
