Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFeConsulta2
    
    ''' <summary>
    ''' Carries the NF2 suffix, distinct from the nfeConsultaNF delegates elsewhere.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub nfeConsultaNF2CompletedEventHandler(ByVal sender As Object, ByVal e As nfeConsultaNF2CompletedEventArgs)
    
End Namespace
