' Client proxies for two SOAP web services that take a raw XML element as the message body,
' together with a typed header object. RecepcaoEvento sends nfeDadosMsg over SOAP 1.2, and
' SCERecepcaoRFB sends sceDadosMsg with the base class's default protocol version; both hand back
' the response body as an XmlNode. The caller fills the header property before a call. Because the
' header is InOut, it goes out with the request and can be overwritten by a matching header in the
' response. Each operation can be called synchronously, through a Begin/End pair, or through an
' event-based Async method whose CompletedEventArgs rethrows any failure when Result is read.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace n_RecepcaoEvento
    
    ''' <summary>
    ''' The binding attribute ties this proxy to the SOAP 1.2 binding. The constructor sets
    ''' SoapVersion to match, so the binding name and the protocol actually used agree.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="RecepcaoEventoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento"),  _
     System.Runtime.InteropServices.ComVisibleAttribute(false)>  _
    Public Class RecepcaoEvento
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the header for every call made through this instance. Concurrent calls on one
        ''' instance share it, and a response can overwrite it.
        ''' </summary>
        Private nfeCabecMsgValueField As nfeCabecMsg
        
        ''' <summary>
        ''' Created on the first Async call and reused afterwards, so repeated calls do not allocate
        ''' a new delegate each time.
        ''' </summary>
        Private nfeRecepcaoEventoOperationCompleted As System.Threading.SendOrPostCallback
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Default endpoint only; callers can assign Url after construction to target another
            ' server before invoking.
            Me.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
        End Sub
        
        '''<remarks/>
        Public Property nfeCabecMsgValue() As nfeCabecMsg
            Get
                Return Me.nfeCabecMsgValueField
            End Get
            Set
                ' Assign this before calling nfeRecepcaoEvento. The SoapHeader attribute on that
                ' method reads this property by name when serializing.
                Me.nfeCabecMsgValueField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Event nfeRecepcaoEventoCompleted As nfeRecepcaoEventoCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("nfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento/nfeRecepcaoEvento", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeRecepcaoEvento(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento")> System.Xml.XmlNode
            ' Invoke serializes nfeDadosMsg directly as the body element, because the parameter
            ' style is Bare. It blocks until the reply arrives and throws on SOAP faults or
            ' transport errors.
            Dim results() As Object = Me.Invoke("nfeRecepcaoEvento", New Object() {nfeDadosMsg})
            ' With a single return value, the results array has one entry, and index 0 holds the
            ' response element.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        '''<remarks/>
        Public Function BeginnfeRecepcaoEvento(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin/End pattern: the IAsyncResult returned here must be passed to
            ' EndnfeRecepcaoEvento to collect the reply.
            Return Me.BeginInvoke("nfeRecepcaoEvento", New Object() {nfeDadosMsg}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndnfeRecepcaoEvento(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
            ' EndInvoke waits if the call is still running and rethrows any error raised during
            ' the call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        '''<remarks/>
        Public Overloads Sub nfeRecepcaoEventoAsync(ByVal nfeDadosMsg As System.Xml.XmlNode)
            ' Uses Nothing as userState. The base class uses userState to identify a pending
            ' operation for CancelAsync, so only one call of this form can be outstanding at a
            ' time.
            Me.nfeRecepcaoEventoAsync(nfeDadosMsg, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub nfeRecepcaoEventoAsync(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.nfeRecepcaoEventoOperationCompleted Is Nothing) Then
                Me.nfeRecepcaoEventoOperationCompleted = AddressOf Me.OnnfeRecepcaoEventoOperationCompleted
            End If
            ' InvokeAsync returns immediately. When the call finishes, the callback runs through
            ' the caller's synchronization context.
            Me.InvokeAsync("nfeRecepcaoEvento", New Object() {nfeDadosMsg}, Me.nfeRecepcaoEventoOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeRecepcaoEventoOperationCompleted(ByVal arg As Object)
            ' nfeRecepcaoEventoCompletedEvent is the event's backing delegate. With no
            ' subscribers, the result is dropped without wrapping it.
            If (Not (Me.nfeRecepcaoEventoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes Results, Error, Cancelled and UserState through unchanged, so an error
                ' surfaces only when the handler reads Result.
                RaiseEvent nfeRecepcaoEventoCompleted(Me, New nfeRecepcaoEventoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Shadows the base method, which is protected, to make it public. It cancels the
            ' pending call started with the same userState.
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeRecepcaoEventoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only the proxy's completion handler builds these arguments. results may be
        ''' empty or Nothing when the call failed.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws if the call failed or was cancelled, so the index below is reached only
                ' after success.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Serialized as the SOAP header element in the service namespace. IsNullable false means no
    ''' nil element is written for it.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento", IsNullable:=false)>  _
    Public Class nfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader
        
        Private cUFField As String
        
        Private versaoDadosField As String
        
        Private anyAttrField() As System.Xml.XmlAttribute
        
        Public Sub New()
            MyBase.New
        End Sub
        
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
        ''' Catches any header attributes that do not map to cUF or versaoDados when reading a
        ''' response and writes them back out on the next request.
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


''' <summary>
''' Same proxy shape as RecepcaoEvento but declared outside that namespace. It does not set
''' SoapVersion, so it uses the base class default rather than SOAP 1.2.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="SCERecepcaoRFBSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/SCERecepcaoRFB")>  _
Public Class SCERecepcaoRFB
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Header sent with every sceRecepcaoDPEC call from this instance. It can be overwritten by a
    ''' matching response header.
    ''' </summary>
    Private sceCabecMsgValueField As sceCabecMsg
    
    Private sceRecepcaoDPECOperationCompleted As System.Threading.SendOrPostCallback
    
    '''<remarks/>
    Public Sub New()
        MyBase.New
        ' Default endpoint; reassign Url to target a different server.
        Me.Url = "https://hom.nfe.fazenda.gov.br/SCERecepcaoRFB/SCERecepcaoRFB.asmx"
    End Sub
    
    '''<remarks/>
    Public Property sceCabecMsgValue() As sceCabecMsg
        Get
            Return Me.sceCabecMsgValueField
        End Get
        Set
            Me.sceCabecMsgValueField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Event sceRecepcaoDPECCompleted As sceRecepcaoDPECCompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapHeaderAttribute("sceCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
     System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/SCERecepcaoRFB/sceRecepcaoDPEC", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
    Public Function sceRecepcaoDPEC(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/SCERecepcaoRFB")> ByVal sceDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/SCERecepcaoRFB")> System.Xml.XmlNode
        ' Blocking call: the body is sceDadosMsg itself, and failures arrive as exceptions rather
        ' than return values.
        Dim results() As Object = Me.Invoke("sceRecepcaoDPEC", New Object() {sceDadosMsg})
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Function BeginsceRecepcaoDPEC(ByVal sceDadosMsg As System.Xml.XmlNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Pair with EndsceRecepcaoDPEC, passing back this IAsyncResult.
        Return Me.BeginInvoke("sceRecepcaoDPEC", New Object() {sceDadosMsg}, callback, asyncState)
    End Function
    
    '''<remarks/>
    Public Function EndsceRecepcaoDPEC(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),System.Xml.XmlNode)
    End Function
    
    '''<remarks/>
    Public Overloads Sub sceRecepcaoDPECAsync(ByVal sceDadosMsg As System.Xml.XmlNode)
        Me.sceRecepcaoDPECAsync(sceDadosMsg, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub sceRecepcaoDPECAsync(ByVal sceDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
        ' Delegate is built once per instance and shared by all later Async calls.
        If (Me.sceRecepcaoDPECOperationCompleted Is Nothing) Then
            Me.sceRecepcaoDPECOperationCompleted = AddressOf Me.OnsceRecepcaoDPECOperationCompleted
        End If
        Me.InvokeAsync("sceRecepcaoDPEC", New Object() {sceDadosMsg}, Me.sceRecepcaoDPECOperationCompleted, userState)
    End Sub
    
    Private Sub OnsceRecepcaoDPECOperationCompleted(ByVal arg As Object)
        ' Skips building event arguments when nothing is subscribed to sceRecepcaoDPECCompleted.
        If (Not (Me.sceRecepcaoDPECCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent sceRecepcaoDPECCompleted(Me, New sceRecepcaoDPECCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        ' Makes the base protected CancelAsync public. Cancellation is matched by userState, so
        ' calls started with Nothing are cancelled with Nothing.
        MyBase.CancelAsync(userState)
    End Sub
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class sceRecepcaoDPECCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As System.Xml.XmlNode
        Get
            ' Rethrows a stored error or reports cancellation before results(0) is touched.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),System.Xml.XmlNode)
        End Get
    End Property
End Class

''' <summary>
''' Header type for SCERecepcaoRFB. Unlike nfeCabecMsg it carries only versaoDados and has no
''' catch-all attribute array, so extra response attributes are not kept.
''' </summary>
<System.SerializableAttribute(),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/SCERecepcaoRFB"),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/SCERecepcaoRFB", IsNullable:=false)>  _
Public Class sceCabecMsg
    Inherits System.Web.Services.Protocols.SoapHeader
    
    Private versaoDadosField As String
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Property versaoDados() As String
        Get
            Return Me.versaoDadosField
        End Get
        Set
            Me.versaoDadosField = value
        End Set
    End Property
End Class
