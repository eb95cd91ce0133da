' Calls the SOAP 1.2 operation nfeRecepcaoEvento, which posts an XML node as the message body and
' returns the response node. The call can be made in three ways: a blocking call, a Begin/End
' pair, or an event-based Async call whose outcome arrives through nfeRecepcaoEventoCompleted and
' its Result property. The nfeCabecMsgValue header is exchanged in both directions, so the same
' object carries cUF and versaoDados out and holds the reply's header afterwards. In each case the
' response is element 0 of the object array the base class returns.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace n_RecepcaoEvento
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="RecepcaoEventoSoap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento"),  _
     System.Runtime.InteropServices.ComVisible(False)>  _
    Public Class RecepcaoEvento
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' This header is shared by all calls. Because its direction is InOut, it is serialized
        ''' into each request and then overwritten from the reply's header, so read it after a call
        ''' to see what the server returned.
        ''' </summary>
        Private nfeCabecMsgValueField As nfeCabecMsg
        
        ''' <summary>
        ''' It is created on the first Async call and reused afterwards, so each pending call
        ''' completes through this one callback.
        ''' </summary>
        Private nfeRecepcaoEventoOperationCompleted As System.Threading.SendOrPostCallback
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' This switches the envelope to SOAP 1.2, which changes the envelope namespace and the
            ' content type. Without it, the base class would send SOAP 1.1.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' The endpoint is fixed here, and each call style posts to the current Url, so set Url
            ' after construction to reach another server.
            Me.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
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
        Public Event nfeRecepcaoEventoCompleted As nfeRecepcaoEventoCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("nfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento/nfeRecepcaoEvento", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeRecepcaoEvento(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento")> System.Xml.XmlNode
            ' The node is sent as the bare body element, and the call blocks until the reply
            ' arrives. A SOAP fault is raised as an exception, and the header round trip has
            ' completed before the node is returned.
            Dim results() As Object = Me.Invoke("nfeRecepcaoEvento", New Object() {nfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        '''<remarks/>
        Public Function BeginnfeRecepcaoEvento(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' This returns at once. Pass the IAsyncResult to EndnfeRecepcaoEvento, which waits if
            ' the reply is still pending and then returns the node.
            Return Me.BeginInvoke("nfeRecepcaoEvento", New Object() {nfeDadosMsg}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndnfeRecepcaoEvento(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
            ' Failures of the exchange, SOAP faults included, are thrown here, not from the Begin
            ' call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        '''<remarks/>
        Public Overloads Sub nfeRecepcaoEventoAsync(ByVal nfeDadosMsg As System.Xml.XmlNode)
            ' Calls started through this overload all complete with Nothing as UserState, so a
            ' handler cannot tell them apart.
            Me.nfeRecepcaoEventoAsync(nfeDadosMsg, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub nfeRecepcaoEventoAsync(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.nfeRecepcaoEventoOperationCompleted Is Nothing) Then
                Me.nfeRecepcaoEventoOperationCompleted = AddressOf Me.OnnfeRecepcaoEventoOperationCompleted
            End If
            ' The exchange runs off the calling thread, and the callback is posted back to the
            ' caller's synchronization context, such as a UI thread.
            Me.InvokeAsync("nfeRecepcaoEvento", New Object() {nfeDadosMsg}, Me.nfeRecepcaoEventoOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeRecepcaoEventoOperationCompleted(ByVal arg As Object)
            ' nfeRecepcaoEventoCompletedEvent is the event's backing delegate and is Nothing when
            ' no handler is attached. In that case the completion is discarded without building
            ' args.
            If (Not (Me.nfeRecepcaoEventoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Errors and cancellation travel inside the args rather than being thrown here,
                ' and they reach the handler only when it reads Result.
                RaiseEvent nfeRecepcaoEventoCompleted(Me, New nfeRecepcaoEventoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending Async call that was started with the same userState, and its
            ' completion event then reports Cancelled.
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
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws if the call failed (with the error wrapped in a
                ' TargetInvocationException) or was cancelled, so a node is returned only for a
                ' successful call.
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
