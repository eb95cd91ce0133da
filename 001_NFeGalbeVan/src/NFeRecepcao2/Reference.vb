' Sends one XML node as the body of the SOAP 1.2 operation nfeRecepcaoLote2 and returns the reply
' body as an XML node. Callers fill nfeCabecMsgValue with a nfeCabecMsg before calling; because
' that header is declared InOut, the base class writes it into the request envelope and reads the
' matching header from the response back into the same property. Blocking, Begin/End and
' event-based calls all go to the base class by operation name, and the completion event wraps the
' result array in nfeRecepcaoLote2CompletedEventArgs. nfeCabecMsg holds two string fields and
' keeps any extra attributes.
Option Strict On
Option Explicit On


Namespace NFeRecepcao2
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NfeRecepcao2Soap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRecepcao2")>  _
    Partial Public Class NfeRecepcao2
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' One header object serves every call on this instance, so its values apply to all later
        ''' requests until the property is changed.
        ''' </summary>
        Private nfeCabecMsgValueField As nfeCabecMsg
        
        ''' <summary>
        ''' Completion callback bound lazily by the event-based overload and then reused.
        ''' </summary>
        Private nfeRecepcaoLote2OperationCompleted As System.Threading.SendOrPostCallback
        
        Public Sub New()
            MyBase.New
            ' Selects the SOAP 1.2 envelope and content type for every request, in line with the
            ' Soap12 binding named on the class.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Default endpoint; assigning Url after construction points the proxy elsewhere.
            Me.Url = "https://200.189.113.250:8543/nfe/NFeRecepcao2"
        End Sub
        
        ''' <summary>
        ''' The SoapHeader attribute on the operation names this property, so it must remain a
        ''' public member of this type under exactly this name.
        ''' </summary>
        Public Property nfeCabecMsgValue() As nfeCabecMsg
            Get
                Return Me.nfeCabecMsgValueField
            End Get
            Set
                Me.nfeCabecMsgValueField = value
            End Set
        End Property
        
        Public Event nfeRecepcaoLote2Completed As nfeRecepcaoLote2CompletedEventHandler
        
        ''' <summary>
        ''' Bare style sends the parameter as a direct child of the SOAP body, named nfeDadosMsg in
        ''' the service namespace, with no operation wrapper element; the return value is read back
        ''' the same way.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("nfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NfeRecepcao2/nfeRecepcaoLote2", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeRecepcaoLote2(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRecepcao2")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRecepcao2")> System.Xml.XmlNode
            ' With Bare style there is a single body argument; the header travels separately
            ' through nfeCabecMsgValue, not in this array.
            Dim results() As Object = Me.Invoke("nfeRecepcaoLote2", New Object() {nfeDadosMsg})
            ' The reply body element comes back at index 0 and is cast from Object as Option
            ' Strict requires.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Function BeginnfeRecepcaoLote2(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the request and returns at once; pass the result to EndnfeRecepcaoLote2 to
            ' get the reply node or the error.
            Return Me.BeginInvoke("nfeRecepcaoLote2", New Object() {nfeDadosMsg}, callback, asyncState)
        End Function
        
        Public Function EndnfeRecepcaoLote2(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeRecepcaoLote2Async(ByVal nfeDadosMsg As System.Xml.XmlNode)
            Me.nfeRecepcaoLote2Async(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfeRecepcaoLote2Async(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.nfeRecepcaoLote2OperationCompleted Is Nothing) Then
                Me.nfeRecepcaoLote2OperationCompleted = AddressOf Me.OnnfeRecepcaoLote2OperationCompleted
            End If
            ' The caller's synchronization context is captured here, so the completed event is
            ' raised in that context.
            Me.InvokeAsync("nfeRecepcaoLote2", New Object() {nfeDadosMsg}, Me.nfeRecepcaoLote2OperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeRecepcaoLote2OperationCompleted(ByVal arg As Object)
            ' Reads the event's hidden backing delegate; if nothing is subscribed the outcome is
            ' discarded.
            If (Not (Me.nfeRecepcaoLote2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeRecepcaoLote2Completed(Me, New nfeRecepcaoLote2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Made public by Shadows; cancels only the pending call started with this same userState
        ''' object.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class nfeRecepcaoLote2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws if the call failed or was cancelled, otherwise returns the reply node
                ' stored at index 0.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Serialized as a SOAP header element named nfeCabecMsg in the service namespace; IsNullable
    ''' false means no nil element is written for a missing value.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRecepcao2"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRecepcao2", IsNullable:=false)>  _
    Public Class nfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' Written as a child element cUF; when it is Nothing the XmlSerializer omits the element.
        ''' </summary>
        Private cUFField As String
        
        ''' <summary>
        ''' Written as child element versaoDados and, like cUF, left out when Nothing.
        ''' </summary>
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
        ''' XmlAnyAttribute collects every attribute on the header element that no named property
        ''' maps, and writes them back when the header is sent, so unknown attributes survive a
        ''' round trip.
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
