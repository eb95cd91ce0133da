Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFeRetRecepcao_PR
    
    ''' <summary>
    ''' Carries the outcome of an asynchronous nfeRetAutorizacao call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeRetAutorizacaoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the values that SOAP deserialization produced for the call; only element 0, the
        ''' response node, is read by Result.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' The error, the cancellation flag and the user state go to the base class, and Result
        ''' later checks them through RaiseExceptionIfNecessary.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws the stored error, or raises an error if the call was cancelled, before
                ' the response is read.
                Me.RaiseExceptionIfNecessary
                ' A Nothing in element 0 comes back as Nothing, but an element of any other type
                ' makes the cast throw.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' SOAP 1.2 client of NfeRetAutorizacao3, with the nfeCabecMsg header.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NfeRetAutorizacao3Soap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRetAutorizacao3")>  _
    Public Class NfeRetAutorizacao3
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Backing store for the header object; the framework reads it when sending and overwrites
        ''' it with the header from the response.
        ''' </summary>
        Private nfeCabecMsgValueField As nfeCabecMsg
        
        ''' <summary>
        ''' Every new instance targets SOAP 1.2 and a fixed endpoint, and a caller can change Url
        ''' afterwards but before invoking.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            Me.Url = "https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeRetAutorizacao3"
        End Sub
        
        ''' <summary>
        ''' SoapHeaderAttribute on nfeRetAutorizacao finds this property by the string
        ''' "nfeCabecMsgValue", so renaming it breaks header binding.
        ''' </summary>
        Public Property nfeCabecMsgValue() As nfeCabecMsg
            Get
                Return Me.nfeCabecMsgValueField
            End Get
            Set
                Me.nfeCabecMsgValueField = value
            End Set
        End Property
        
        ''' <summary>
        ''' InOut sends this header with the request and replaces it with the response header. Bare
        ''' parameter style puts nfeDadosMsg straight into the SOAP body without a wrapper element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("nfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NfeRetAutorizacao3/nfeRetAutorizacao", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeRetAutorizacao(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRetAutorizacao3")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRetAutorizacao3")> System.Xml.XmlNode
            ' Invoke runs synchronously and looks up the method's SOAP metadata by the name
            ' "nfeRetAutorizacao", so that string must match this function's name; a SOAP fault
            ' surfaces as a SoapException.
            Dim results() As Object = Me.Invoke("nfeRetAutorizacao", New Object() {nfeDadosMsg})
            ' With Bare style the single return element of the body is the only result, at index
            ' 0.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
    End Class
    
    ''' <summary>
    ''' The nfeCabecMsg SOAP header: cUF then versaoDados, in declaration order.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRetAutorizacao3"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRetAutorizacao3", IsNullable:=false)>  _
    Public Class nfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' The text is serialized as given, with no check on its format or length.
        ''' </summary>
        Private cUFField As String
        
        Private versaoDadosField As String
        
        ''' <summary>
        ''' Any attributes on the header element that match no declared member are kept here, so
        ''' they are written back when the header is serialized.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute
        
        Public Property cUF() As String
            Get
                Return Me.cUFField
            End Get
            Set
                Me.cUFField = value
            End Set
        End Property
        
        Public Property versaoDados() As String
            Get
                Return Me.versaoDadosField
            End Get
            Set
                Me.versaoDadosField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlAnyAttribute makes the serializer fill this array on reading and emit it on writing,
        ''' and it stays Nothing when no extra attributes arrive.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set
                Me.anyAttrField = value
            End Set
        End Property
    End Class
End Namespace
