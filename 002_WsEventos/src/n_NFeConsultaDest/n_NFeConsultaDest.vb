' Defines a SOAP 1.2 client for nfeConsultaNFDest, built on the same pattern as the
' event-reception client. The caller sets Url and nfeCabecMsgValue, then nfeConsultaNFDest sends
' one XmlNode as the body with the nfeCabecMsg header and returns the reply node. The header is
' bound InOut. The completed-event arguments keep the result array of an asynchronous call and
' expose its first node.
Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


Namespace n_NFeConsultaDest

''' <summary>
''' Handler signature for completion notifications that carry nfeConsultaNFDestCompletedEventArgs.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1")>  _
Public Delegate Sub nfeConsultaNFDestCompletedEventHandler(ByVal sender As Object, ByVal e As nfeConsultaNFDestCompletedEventArgs)
    
    ''' <summary>
    ''' SOAP client for the NFeConsultaDest service, bound as SOAP 1.2, Bare, with the nfeCabecMsg header.
    ''' No default endpoint is set: the caller assigns Url, and an empty Url means no endpoint.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeConsultaDestSoap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsultaDest"),  _
     System.Runtime.InteropServices.ComVisible(False)>  _
    Public Class NFeConsultaDest
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Backing field of nfeCabecMsgValue. The operation's SoapHeader attribute refers to that
        ''' property by name, so the two must stay in step.
        ''' </summary>
        Private nfeCabecMsgValueField As nfeCabecMsg
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Switches the base class from its default SOAP 1.1 envelope to 1.2, matching the
            ' NFeConsultaDestSoap12 binding.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
        End Sub
        
        '''<remarks/>
        Public Property nfeCabecMsgValue() As nfeCabecMsg
            Get
                Return Me.nfeCabecMsgValueField
            End Get
            Set
                Me.nfeCabecMsgValueField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("nfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsultaDest/nfeConsultaNFDest", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeConsultaNFDest(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsultaDest")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsultaDest")> System.Xml.XmlNode
            ' Invoke finds the action and the Literal, Bare settings by this name string, so the
            ' string must equal the method name. With Bare, nfeDadosMsg itself is sent as the body
            ' element.
            Dim results() As Object = Me.Invoke("nfeConsultaNFDest", New Object() {nfeDadosMsg})
            ' results(0) is the single reply element.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeConsultaNFDestCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Filled by the asynchronous machinery; only the first element is exposed.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly creates these arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Raises the stored exception inside a TargetInvocationException, or an
                ' InvalidOperationException on cancellation, before results is touched.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' SOAP header with cUF and versaoDados, in the service namespace. Members are serialized in
    ''' declaration order. AnyAttr keeps attributes not declared here.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsultaDest"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsultaDest", IsNullable:=false)>  _
    Public Class nfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' Kept as text, so the numeric state code is passed as a string.
        ''' </summary>
        Private cUFField As String
        
        Private versaoDadosField As String
        
        ''' <summary>
        ''' Receives attributes of the header element that no declared member matches, and emits
        ''' them again when the header is serialized.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute
        
        '''<remarks/>
        Public Property cUF() As String
            Get
                Return Me.cUFField
            End Get
            Set
                Me.cUFField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property versaoDados() As String
            Get
                Return Me.versaoDadosField
            End Get
            Set
                Me.versaoDadosField = value
            End Set
        End Property
        
        '''<remarks/>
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
