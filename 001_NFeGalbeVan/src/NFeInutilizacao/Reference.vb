Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFeInutilizacao
    
    ''' <summary>
    ''' Shares its name with the NfeInutilizacao3 and NfeInutilizacao4 delegates, but each is a
    ''' distinct type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub nfeInutilizacaoNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeInutilizacaoNFCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NfeInutilizacaoSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeInutilizacao")>  _
    Partial Public Class NfeInutilizacao
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Calls the nfeInutilizacaoNF operation over SOAP 1.1 with two strings and returns its
        ''' string reply. It also carries that string for an asynchronous completion. Both strings
        ''' are plain arguments rather than a SOAP header, and the client sets only a fixed default
        ''' Url. The args class returns element 0 as a String after the base checks for error or
        ''' cancellation.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Fixed default endpoint, with no SoapVersion set before it. Assign Url after
            ' construction to send elsewhere.
            Me.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao.asmx"
        End Sub
        
        ''' <summary>
        ''' Wrapped style: both strings become child elements of an nfeInutilizacaoNF element in the
        ''' request namespace and travel as escaped text. The reply string is read from the matching
        ''' response wrapper.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NfeInutilizacao/nfeInutilizacaoNF", RequestNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeInutilizacao", ResponseNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeInutilizacao", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function nfeInutilizacaoNF(ByVal nfeCabecMsg As String, ByVal nfeDadosMsg As String) As String
            ' The array order sets the element order: nfeCabecMsg, then nfeDadosMsg. Swapping the
            ' arguments swaps their roles. Invoke blocks until the reply arrives and throws
            ' SoapException on a fault.
            Dim results() As Object = Me.Invoke("nfeInutilizacaoNF", New Object() {nfeCabecMsg, nfeDadosMsg})
            ' Element 0 is the reply text.
            Return CType(results(0),String)
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class nfeInutilizacaoNFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend; the base keeps exception, cancelled and userState, and the array is kept by
        ''' reference.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws for a cancelled or failed call before the array is read.
                Me.RaiseExceptionIfNecessary
                ' Element 0 is converted to String at run time under Option Strict Off.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
