Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


Namespace c_RecepcaoEvento

''' <summary>
''' Handler type for the Completed event of the asynchronous cteRecepcaoEvento call.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
Public Delegate Sub cteRecepcaoEventoCompletedEventHandler(ByVal sender As Object, ByVal e As cteRecepcaoEventoCompletedEventArgs)

End Namespace
