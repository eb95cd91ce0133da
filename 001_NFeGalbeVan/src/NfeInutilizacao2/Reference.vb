' Sends one XML node as the body of the SOAP 1.2 operation nfeInutilizacaoNF2 and returns the
' reply body as an XML node. A nfeCabecMsg header object is set on nfeCabecMsgValue before
' calling; the InOut header declaration makes the base class put it in the request envelope and
' read the response's header of that type back into the same property. All three call styles hand
' the operation name and the body to the base class, and the completed event delivers the result
' array through nfeInutilizacaoNF2CompletedEventArgs. nfeCabecMsg holds two string fields and
' keeps any unmapped attributes.
Option Strict On
Option Explicit On


Namespace NfeInutilizacao2
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NfeInutilizacao2Soap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeInutilizacao2")>  _
    Partial Public Class NfeInutilizacao2
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Shared by every call on this proxy instance; a value set once is sent with each later
        ''' request until replaced.
        ''' </summary>
        Private nfeCabecMsgValueField As nfeCabecMsg
        
        ''' <summary>
        ''' Callback created lazily by the event-based overload and kept for reuse.
        ''' </summary>
        Private nfeInutilizacaoNF2OperationCompleted As System.Threading.SendOrPostCallback
        
        Public Sub New()
            MyBase.New
            ' Switches requests to the SOAP 1.2 envelope and content type, matching the Soap12
            ' binding declared on the class.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Default endpoint; it can be replaced by assigning Url after construction.
            Me.Url = "https://nfe.sefaz.rs.gov.br/ws/nfeInutilizacao/nfeInutilizacao2.asmx"
        End Sub
        
        ''' <summary>
        ''' The header attribute on the operation finds this property by name, so renaming it or
        ''' making it non-public breaks header handling.
        ''' </summary>
        Public Property nfeCabecMsgValue() As nfeCabecMsg
            Get
                Return Me.nfeCabecMsgValueField
            End Get
            Set
                Me.nfeCabecMsgValueField = value
            End Set
        End Property
        
        Public Event nfeInutilizacaoNF2Completed As nfeInutilizacaoNF2CompletedEventHandler
        
        ''' <summary>
        ''' Bare style writes the parameter straight under the SOAP body as element nfeDadosMsg in
        ''' the service namespace, without an operation wrapper; the reply is read in the same
        ''' shape.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("nfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NfeInutilizacao2/nfeInutilizacaoNF2", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeInutilizacaoNF2(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeInutilizacao2")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeInutilizacao2")> System.Xml.XmlNode
            ' Only the body node goes in the argument array; the header is taken from
            ' nfeCabecMsgValue.
            Dim results() As Object = Me.Invoke("nfeInutilizacaoNF2", New Object() {nfeDadosMsg})
            ' The returned body node is at index 0 and needs an explicit cast under Option Strict.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Function BeginnfeInutilizacaoNF2(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Returns at once; handing the IAsyncResult to EndnfeInutilizacaoNF2 yields the reply
            ' node or rethrows the error.
            Return Me.BeginInvoke("nfeInutilizacaoNF2", New Object() {nfeDadosMsg}, callback, asyncState)
        End Function
        
        Public Function EndnfeInutilizacaoNF2(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
            ' Waits for completion if needed and surfaces any failure of the call as an exception.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeInutilizacaoNF2Async(ByVal nfeDadosMsg As System.Xml.XmlNode)
            ' Forwards with Nothing as userState, which then appears as the event's UserState.
            Me.nfeInutilizacaoNF2Async(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfeInutilizacaoNF2Async(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.nfeInutilizacaoNF2OperationCompleted Is Nothing) Then
                Me.nfeInutilizacaoNF2OperationCompleted = AddressOf Me.OnnfeInutilizacaoNF2OperationCompleted
            End If
            ' Captures the current synchronization context so the completion runs there, such as
            ' on a UI thread.
            Me.InvokeAsync("nfeInutilizacaoNF2", New Object() {nfeDadosMsg}, Me.nfeInutilizacaoNF2OperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeInutilizacaoNF2OperationCompleted(ByVal arg As Object)
            ' Tests the event's hidden backing delegate; when no handler is attached the outcome
            ' is dropped.
            If (Not (Me.nfeInutilizacaoNF2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeInutilizacaoNF2Completed(Me, New nfeInutilizacaoNF2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows makes cancellation public; the userState must be the same object passed when the
        ''' call began.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class nfeInutilizacaoNF2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws if the call failed or was cancelled, so the node is returned only after
                ' success.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Serialized as a SOAP header element named nfeCabecMsg in this service's namespace;
    ''' IsNullable false suppresses a nil element for a missing value.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeInutilizacao2"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeInutilizacao2", IsNullable:=false)>  _
    Public Class nfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' Serialized as child element cUF and omitted by the XmlSerializer when Nothing.
        ''' </summary>
        Private cUFField As String
        
        ''' <summary>
        ''' Serialized as child element versaoDados; Nothing leaves the element out.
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
        ''' Gathers any attribute on the header element not bound to a named property and writes it
        ''' back on send, so unrecognized attributes are kept across a round trip.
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
