' Provides a SOAP 1.2 client for the admCscNFCe operation, which sends an XML node as the request
' body and returns the XML node from the response body. CscNFCe carries an nfeCabecMsg header (cUF
' and versaoDados) that callers set through nfeCabecMsgValue before calling, and the header
' travels in and out with each call. The operation can be called synchronously, through the
' Begin/End pair, or event-based through admCscNFCeAsync, whose outcome is delivered as
' admCscNFCeCompletedEventArgs through the admCscNFCeCompleted event.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFCeConsultaCSC
    
    ''' <summary>
    ''' The binding name and namespace tie this client to the SOAP 1.2 binding, so the SoapVersion
    ''' set in the constructor has to match it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CscNFCeSoap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CscNFCe")>  _
    Public Class CscNFCe
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Backing store for the SOAP header; the SoapHeader attribute on admCscNFCe refers to the
        ''' nfeCabecMsgValue member by name, so renaming that property breaks header serialization.
        ''' </summary>
        Private nfeCabecMsgValueField As nfeCabecMsg
        
        ''' <summary>
        ''' Completion delegate, created on the first admCscNFCeAsync call and reused by later
        ''' calls.
        ''' </summary>
        Private admCscNFCeOperationCompleted As System.Threading.SendOrPostCallback
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Default endpoint; callers may overwrite Url before invoking, and the value is kept
            ' for every later call on this instance.
            Me.Url = "https://nfce.sefaz.am.gov.br/nfce-services/services/CscNFCe"
        End Sub
        
        Public Property nfeCabecMsgValue() As nfeCabecMsg
            Get
                Return Me.nfeCabecMsgValueField
            End Get
            Set
                Me.nfeCabecMsgValueField = value
            End Set
        End Property
        
        ''' <summary>
        ''' InOut means the header object is serialized with the request and replaced by the
        ''' received header when the response carries one. Bare style with Literal use sends
        ''' nfeDadosMsg itself as the body element, with no wrapper.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("nfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/CscNFCe/admCscNFCe", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function admCscNFCe(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CscNFCe")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CscNFCe")> System.Xml.XmlNode
            ' Invoke blocks until the response arrives and throws on SOAP faults or transport
            ' errors; the single return value is the first array item.
            Dim results() As Object = Me.Invoke("admCscNFCe", New Object() {nfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Pass the IAsyncResult from BeginadmCscNFCe to EndadmCscNFCe to get the response node, or
        ''' to have the call's exception thrown.
        ''' </summary>
        Public Function BeginadmCscNFCe(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("admCscNFCe", New Object() {nfeDadosMsg}, callback, asyncState)
        End Function
        
        Public Function EndadmCscNFCe(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub admCscNFCeAsync(ByVal nfeDadosMsg As System.Xml.XmlNode)
            Me.admCscNFCeAsync(nfeDadosMsg, Nothing)
        End Sub
        
        ''' <summary>
        ''' The result comes back through admCscNFCeCompleted, and userState identifies this call
        ''' both there and in CancelAsync.
        ''' </summary>
        Public Overloads Sub admCscNFCeAsync(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.admCscNFCeOperationCompleted Is Nothing) Then
                Me.admCscNFCeOperationCompleted = AddressOf Me.OnadmCscNFCeOperationCompleted
            End If
            Me.InvokeAsync("admCscNFCe", New Object() {nfeDadosMsg}, Me.admCscNFCeOperationCompleted, userState)
        End Sub
        
        Private Sub OnadmCscNFCeOperationCompleted(ByVal arg As Object)
            ' admCscNFCeCompletedEvent is the hidden field behind the event; when no handler is
            ' attached, the result is dropped.
            If (Not (Me.admCscNFCeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent admCscNFCeCompleted(Me, New admCscNFCeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Makes the base class's protected cancellation public; pass the same userState that was
        ''' given to admCscNFCeAsync.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Public Event admCscNFCeCompleted As admCscNFCeCompletedEventHandler
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CscNFCe"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/CscNFCe", IsNullable:=false)>  _
    Public Class nfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' cUF and versaoDados are written as child elements of the header, in the namespace from
        ''' the class attributes.
        ''' </summary>
        Private cUFField As String
        
        Private versaoDadosField As String
        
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
        ''' When a header is read, this collects any attributes that do not map to cUF or
        ''' versaoDados, and it writes them back out when the header is serialized.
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class admCscNFCeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw results from the call; item 0 is the response node.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws, wrapping the stored error, if the call failed or was cancelled, so
                ' Result yields a node only for a successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Signature of the handlers attached to admCscNFCeCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub admCscNFCeCompletedEventHandler(ByVal sender As Object, ByVal e As admCscNFCeCompletedEventArgs)
End Namespace
