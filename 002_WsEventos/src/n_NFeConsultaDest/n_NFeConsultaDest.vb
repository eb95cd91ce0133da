Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


Namespace n_NFeConsultaDest

''' <summary>
''' Handler type for the Completed event of the asynchronous nfeConsultaNFDest call.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1")>  _
Public Delegate Sub nfeConsultaNFDestCompletedEventHandler(ByVal sender As Object, ByVal e As nfeConsultaNFDestCompletedEventArgs)

End Namespace
