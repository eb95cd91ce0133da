' Client-side SOAP 1.2 proxy for an NFC-e query service. It posts an XML payload to the endpoint
' set in the constructor and returns the XML reply. nfeCabecMsg carries the state code and data
' version as a SOAP header. The caller assigns a header to nfeCabecMsgValue, then calls
' nfeConsultaNF3 in one of three ways: synchronously, through the Begin/End pair, or through
' nfeConsultaNF3Async with the nfeConsultaNF3Completed event. All three run the same operation
' name through the base protocol's Invoke family. The event path hands its reply over in
' nfeConsultaNF3CompletedEventArgs.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Xml

Namespace NFCeConsulta3_PR

    ''' <summary>
    ''' Header object sent with each nfeConsultaNF3 call; the XmlType and XmlRoot attributes put its
    ''' elements in the same WSDL namespace as the operation.
    ''' </summary>
    <System.Serializable(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsulta3"), _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsulta3", IsNullable:=False)> _
    Public Class nfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader

        ''' <summary>
        ''' Sent as text exactly as assigned; nothing here checks its format or length.
        ''' </summary>
        Private cUFField As String

        Private versaoDadosField As String

        ''' <summary>
        ''' Filled by XmlAnyAttribute with header attributes that match no property, so they are not
        ''' dropped when the InOut header is read back from a response.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute

        '''<remarks/>
        Public Property cUF() As String
            Get
                Return Me.cUFField
            End Get
            Set(ByVal value As String)
                Me.cUFField = value
            End Set
        End Property

        '''<remarks/>
        Public Property versaoDados() As String
            Get
                Return Me.versaoDadosField
            End Get
            Set(ByVal value As String)
                Me.versaoDadosField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()> _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set(ByVal value As System.Xml.XmlAttribute())
                Me.anyAttrField = value
            End Set
        End Property
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"), _
System.Diagnostics.DebuggerStepThroughAttribute(), _
System.ComponentModel.DesignerCategoryAttribute("code"), _
System.Web.Services.WebServiceBindingAttribute(Name:="NfeConsulta3Soap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsulta3")> _
    Public Class NfeConsulta3
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Backs the property named in the SoapHeader attribute on nfeConsultaNF3, so the two names
        ''' must stay identical. Because the header is InOut, it is sent with the request and
        ''' replaced by the response's header after the call.
        ''' </summary>
        Private nfeCabecMsgValueField As nfeCabecMsg

        ''' <summary>
        ''' Created on the first asynchronous call and reused for every later one.
        ''' </summary>
        Private nfeConsultaNF3OperationCompleted As System.Threading.SendOrPostCallback

        '''<remarks/>
        Public Sub New()
            MyBase.New()
            ' Must be set here because the binding is the Soap12 one; left at its default, the
            ' proxy would send SOAP 1.1 envelopes.
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' Fixed default endpoint; callers may reassign Url before calling.
            Me.Url = "https://nfce.fazenda.pr.gov.br/nfce/NFeConsulta3"
        End Sub

        Public Property nfeCabecMsgValue() As nfeCabecMsg
            Get
                Return Me.nfeCabecMsgValueField
            End Get
            Set(ByVal value As nfeCabecMsg)
                Me.nfeCabecMsgValueField = value
            End Set
        End Property

        '''<remarks/>
        Public Event nfeConsultaNF3Completed As nfeConsultaNF3CompletedEventHandler

        '''<remarks/>
        <System.Web.Services.Protocols.SoapHeaderAttribute("nfeCabecMsgValue", Direction:=System.Web.Services.Protocols.SoapHeaderDirection.InOut), _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsulta3/nfeConsultaNF3", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)> _
        Public Function nfeConsultaNF3(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsulta3")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeConsulta3")> System.Xml.XmlNode
            ' With Bare parameter style, nfeDadosMsg is the whole body element. The single element
            ' the service returns comes back as results(0).
            Dim results() As Object = Me.Invoke("nfeConsultaNF3", New Object() {nfeDadosMsg})
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        '''<remarks/>
        Public Function BeginnfeConsultaNF3(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Each Begin call must be matched by EndnfeConsultaNF3 with the returned IAsyncResult;
            ' End rethrows any fault from the call.
            Return Me.BeginInvoke("nfeConsultaNF3", New Object() {nfeDadosMsg}, callback, asyncState)
        End Function

        '''<remarks/>
        Public Function EndnfeConsultaNF3(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), System.Xml.XmlNode)
        End Function

        '''<remarks/>
        Public Overloads Sub nfeConsultaNF3Async(ByVal nfeDadosMsg As System.Xml.XmlNode)
            Me.nfeConsultaNF3Async(nfeDadosMsg, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub nfeConsultaNF3Async(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            ' Lazy creation means the delegate is built once per proxy instance, not once per
            ' call.
            If (Me.nfeConsultaNF3OperationCompleted Is Nothing) Then
                Me.nfeConsultaNF3OperationCompleted = AddressOf Me.OnnfeConsultaNF3OperationCompleted
            End If
            Me.InvokeAsync("nfeConsultaNF3", New Object() {nfeDadosMsg}, Me.nfeConsultaNF3OperationCompleted, userState)
        End Sub

        Private Sub OnnfeConsultaNF3OperationCompleted(ByVal arg As Object)
            ' nfeConsultaNF3CompletedEvent is the delegate field VB generates for the event. It is
            ' Nothing while no handler is attached, so the arguments are only built when someone
            ' listens.
            If (Not (Me.nfeConsultaNF3CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeConsultaNF3Completed(Me, New nfeConsultaNF3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels only the pending call that was started with the same userState object.
            MyBase.CancelAsync(userState)
        End Sub
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"), _
System.Diagnostics.DebuggerStepThroughAttribute(), _
System.ComponentModel.DesignerCategoryAttribute("code")> _
    Public Class nfeConsultaNF3CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws if the call failed or was cancelled, so callers check Error and Cancelled
                ' before reading Result.
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), System.Xml.XmlNode)
            End Get
        End Property
    End Class

End Namespace
