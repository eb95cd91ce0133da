Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NfeStatusServico3_BA
    
    ''' <summary>
    ''' This is the BA namespace's type, distinct from the NfeStatusServico3 delegate of the same
    ''' name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub nfeStatusServicoNFCompletedEventHandler(ByVal sender As Object, ByVal e As nfeStatusServicoNFCompletedEventArgs)
    
    
    ''' <summary>
    ''' SOAP client for the NfeStatusServico namespace. With no SoapVersion set, it sends SOAP 1.1,
    ''' and the namespaces must match the server's WSDL.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NfeStatusServicoSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeStatusServico")>  _
    Public Class NfeStatusServico
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Calls the nfeStatusServicoNF operation with a data node and an nfeCabecMsg header,
        ''' either blocking, through the Begin/End pair, or through the event-based Async methods,
        ''' and returns the reply node. All three paths share the header held in this field, which
        ''' the caller sets before calling and the framework may replace with a returned header. For
        ''' the event path, nfeStatusServicoNFAsync starts the call with a cached callback.
        ''' OnnfeStatusServicoNFOperationCompleted turns the framework's completion data into the
        ''' args class and raises nfeStatusServicoNFCompleted. CancelAsync ends a pending call
        ''' picked by its userState.
        ''' </summary>
        Private nfeCabecMsgValueField As nfeCabecMsg
        
        ''' <summary>
        ''' Cached completion callback, created on the first async call and reused by every later
        ''' one on this instance.
        ''' </summary>
        Private nfeStatusServicoNFOperationCompleted As System.Threading.SendOrPostCallback
        
        Public Sub New()
            MyBase.New
            ' Fixed default endpoint; assign Url after construction to send elsewhere.
            Me.Url = "https://nfe.sefaz.ba.gov.br/webservices/NfeStatusServico/NfeStatusServico.asmx"
        End Sub
        
        ''' <summary>
        ''' The SoapHeader attribute names this property by string. The Begin and Async paths go
        ''' through the same method metadata, so they send this header too.
        ''' </summary>
        Public Property nfeCabecMsgValue() As nfeCabecMsg
            Get
                Return Me.nfeCabecMsgValueField
            End Get
            Set
                ' Only the reference is stored, so editing the header object later changes the
                ' next request.
                Me.nfeCabecMsgValueField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Raised only from OnnfeStatusServicoNFOperationCompleted. Its handlers run on the
        ''' synchronization context that was current when nfeStatusServicoNFAsync was called.
        ''' </summary>
        Public Event nfeStatusServicoNFCompleted As nfeStatusServicoNFCompletedEventHandler
        
        ''' <summary>
        ''' Same header handling as the NfeStatusServico3 client: nfeCabecMsgValue is sent and
        ''' replaced by the returned header.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("nfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NfeStatusServico/nfeStatusServicoNF", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeStatusServicoNF(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeStatusServico")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeStatusServico")> System.Xml.XmlNode
            ' Invoke finds the call by this name string and blocks until the reply arrives. A SOAP
            ' fault throws SoapException and a transport failure throws WebException.
            Dim results() As Object = Me.Invoke("nfeStatusServicoNF", New Object() {nfeDadosMsg})
            ' Element 0 is the deserialized reply node.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        ''' <summary>
        ''' Returns at once. The callback, if any, runs when the call ends, and asyncState is handed
        ''' back through the returned IAsyncResult.
        ''' </summary>
        Public Function BeginnfeStatusServicoNF(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("nfeStatusServicoNF", New Object() {nfeDadosMsg}, callback, asyncState)
        End Function
        
        Public Function EndnfeStatusServicoNF(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
            ' Must get the IAsyncResult from BeginnfeStatusServicoNF. It blocks until the call
            ' finishes and rethrows any failure from it.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeStatusServicoNFAsync(ByVal nfeDadosMsg As System.Xml.XmlNode)
            ' Passes Nothing as userState; such a call cannot be singled out later by CancelAsync
            ' with a distinct state.
            Me.nfeStatusServicoNFAsync(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfeStatusServicoNFAsync(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            ' The callback is created only once, so repeated async calls do not allocate a new
            ' delegate each time.
            If (Me.nfeStatusServicoNFOperationCompleted Is Nothing) Then
                Me.nfeStatusServicoNFOperationCompleted = AddressOf Me.OnnfeStatusServicoNFOperationCompleted
            End If
            ' Returns at once. The completion comes back through the cached callback, and
            ' userState identifies this call for CancelAsync and in the completion args.
            Me.InvokeAsync("nfeStatusServicoNF", New Object() {nfeDadosMsg}, Me.nfeStatusServicoNFOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeStatusServicoNFOperationCompleted(ByVal arg As Object)
            ' Tests the event's hidden backing field. With no handler attached, the completed
            ' call's result or error is dropped.
            If (Not (Me.nfeStatusServicoNFCompletedEvent) Is Nothing) Then
                ' The framework passes its completion data as Object; it carries Results, Error,
                ' Cancelled and UserState.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results goes into the args unread, so a failed call only surfaces when the
                ' handler reads Result.
                RaiseEvent nfeStatusServicoNFCompleted(Me, New nfeStatusServicoNFCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending async call started with this userState. Its completion then
            ' reports Cancelled, and reading Result throws InvalidOperationException.
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' Same fields as the NfeStatusServico3 header, but versaoDados is declared first and is
    ''' written first.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeStatusServico"),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeStatusServico", IsNullable:=false)>  _
    Public Class nfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' Declared first and therefore written first; a Nothing value is left out of the header.
        ''' </summary>
        Private versaoDadosField As String
        
        Private cUFField As String
        
        ''' <summary>
        ''' Backing array for AnyAttr; Nothing until assigned or read from a reply.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute
        
        ''' <summary>
        ''' The serializer needs this public parameterless constructor to create a header from a
        ''' reply.
        ''' </summary>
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
        
        Public Property cUF() As String
            Get
                Return Me.cUFField
            End Get
            Set
                Me.cUFField = value
            End Set
        End Property
        
        ''' <summary>
        ''' When reading, attributes on the header element with no matching member are gathered
        ''' here. When sending, they are written back.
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
    
    ''' <summary>
    ''' Completion data built by OnnfeStatusServicoNFOperationCompleted. Result returns element 0 of
    ''' the raw array as an XmlNode.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeStatusServicoNFCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only this assembly, here the completion routine above, creates these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws InvalidOperationException after CancelAsync and TargetInvocationException
                ' wrapping Error after a failure, before the array is read.
                Me.RaiseExceptionIfNecessary
                ' Run-time cast; Nothing stays Nothing, and a non-XmlNode element throws
                ' InvalidCastException.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
