Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFeConsulta4
    
    ''' <summary>
    ''' Same name as in NFeConsulta and NFeConsulta3, but this is a distinct type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub nfeConsultaNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeConsultaNFCompletedEventArgs)
    
    ''' <summary>
    ''' SOAP 1.2 client of NFeConsultaProtocolo4, without header; the reply is read from
    ''' nfeResultMsg.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeConsultaProtocolo4Soap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeConsultaProtocolo4")>  _
    Public Class NfeConsulta4
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Calls nfeConsultaNF over SOAP 1.2 with one data node and no SOAP header, and returns the
        ''' reply node. The node goes into the body and the reply comes back from the body. Element
        ''' 0 of the array that Invoke returns is cast to XmlNode. The args class repeats that cast
        ''' for an asynchronous completion after the base checks for error or cancellation.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Needed for the Soap12 binding named on the class; the base default is SOAP 1.1.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Fixed default endpoint; assign Url after construction to send elsewhere.
            Me.Url = "https://homologacao.nfe.sefa.pr.gov.br/nfe/NFeConsultaProtocolo4"
        End Sub
        
        ''' <summary>
        ''' Bare style: the node travels inside an element named after the parameter, so renaming
        ''' nfeDadosMsg changes the request on the wire.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeConsultaProtocolo4/nfeConsultaNF", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeConsultaNF(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeConsultaProtocolo4")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeConsultaProtocolo4")> System.Xml.XmlNode
            ' Invoke finds this call's metadata by the method-name string and blocks until the
            ' reply arrives. A SOAP fault throws SoapException and a transport failure throws
            ' WebException.
            Dim results() As Object = Me.Invoke("nfeConsultaNF", New Object() {nfeDadosMsg})
            ' Element 0 is the return value; there are no out parameters.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
    End Class
    
    ''' <summary>
    ''' Completion data for an asynchronous nfeConsultaNF call on this binding. Result returns
    ''' element 0 of the raw array as an XmlNode.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeConsultaNFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only this assembly creates these args; the base keeps exception, cancelled
        ''' and userState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws for a cancelled or failed call before the array is indexed.
                Me.RaiseExceptionIfNecessary
                ' Run-time cast; a non-XmlNode element throws InvalidCastException.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
End Namespace
