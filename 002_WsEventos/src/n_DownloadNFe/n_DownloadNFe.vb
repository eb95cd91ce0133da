' Declares only the completion-handler delegate for nfeDownloadNF, which receives
' nfeDownloadNFCompletedEventArgs.
Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


Namespace n_DownloadNFe

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
Public Delegate Sub nfeDownloadNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeDownloadNFCompletedEventArgs)

End Namespace
