Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFeConsulta
    
    ''' <summary>
    ''' Shares its name with the NFeConsulta3 and NFeConsulta4 delegates, but each is a separate
    ''' type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub nfeConsultaNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeConsultaNFCompletedEventArgs)
    
    ''' <summary>
    ''' SOAP 1.1 client of NfeConsulta. No Url is set here: the caller assigns it before each call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NfeConsultaSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsulta")>  _
    Public Class NfeConsulta
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Calls the nfeConsultaNF operation over SOAP 1.1 with two strings and returns its string
        ''' reply. It also carries that string for an asynchronous completion. No SOAP header object
        ''' is involved: both values are plain method arguments. The reply is element 0 of the array
        ''' that Invoke returns, cast to String, and the args class does the same cast after the
        ''' base checks for error or cancellation.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
        
        ''' <summary>
        ''' Wrapped style: both strings travel as escaped text inside a nfeConsultaNF element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsulta/nfeConsultaNF", RequestNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsulta", ResponseNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsulta", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function nfeConsultaNF(ByVal nfeCabecMsg As String, ByVal nfeDadosMsg As String) As String
            ' The array order fixes the element order in the wrapper: nfeCabecMsg first, then
            ' nfeDadosMsg. Swapping the arguments swaps their roles on the wire. Invoke blocks
            ' until the reply arrives and throws SoapException on a fault.
            Dim results() As Object = Me.Invoke("nfeConsultaNF", New Object() {nfeCabecMsg, nfeDadosMsg})
            ' Element 0 is the reply text read from the response wrapper.
            Return CType(results(0),String)
        End Function
    End Class
    
    ''' <summary>
    ''' Completion data for nfeConsultaNF. Unlike the same-named classes in other namespaces, it
    ''' returns String, not XmlNode.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeConsultaNFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend; the base keeps exception, cancelled and userState, and the array is stored by
        ''' reference.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws before the index when the call was cancelled or failed.
                Me.RaiseExceptionIfNecessary
                ' Element 0 is converted to String at run time under Option Strict Off.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
End Namespace
