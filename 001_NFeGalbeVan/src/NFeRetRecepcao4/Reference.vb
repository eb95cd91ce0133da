' Provides a SOAP 1.2 client for NFeRetAutorizacao4 with one operation that sends an XmlNode as
' the message body and returns the nfeResultMsg XmlNode. The call can be blocking, a Begin/End
' pair, or event-based. The event-based path ends in OnnfeRetAutorizacaoLoteOperationCompleted,
' which raises nfeRetAutorizacaoLoteCompleted with nfeRetAutorizacaoLoteCompletedEventArgs. All
' three paths share the Url and connection settings held by the base SoapHttpClientProtocol.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFeRetRecepcao4
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeRetAutorizacao4Soap12", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeRetAutorizacao4")>  _
    Public Class NFeRetAutorizacao4
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first event-based call and reused afterwards, so every async call
        ''' completes through the same method.
        ''' </summary>
        Private nfeRetAutorizacaoLoteOperationCompleted As System.Threading.SendOrPostCallback
        
        Public Sub New()
            MyBase.New
            Me.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap12
            ' This is only the default endpoint. Assign Url before invoking to reach any other
            ' server.
            Me.Url = "https://homologacao.nfe.sefa.pr.gov.br/nfe/NFeRetAutorizacao4"
        End Sub
        
        Public Event nfeRetAutorizacaoLoteCompleted As nfeRetAutorizacaoLoteCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal with the bare parameter style writes nfeDadosMsg as the SOAP body
        ''' element itself, with no operation wrapper around it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeRetAutorizacao4/NFeRetAutorizacao" & _
            "Lote", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeRetAutorizacaoLote(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeRetAutorizacao4")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute("nfeResultMsg", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeRetAutorizacao4")> System.Xml.XmlNode
            ' Invoke serializes the request, posts it and returns the deserialized outputs as an
            ' array. Index 0 holds the return value, which is this operation's only output.
            Dim results() As Object = Me.Invoke("nfeRetAutorizacaoLote", New Object() {nfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Function BeginnfeRetAutorizacaoLote(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("nfeRetAutorizacaoLote", New Object() {nfeDadosMsg}, callback, asyncState)
        End Function
        
        Public Function EndnfeRetAutorizacaoLote(ByVal asyncResult As System.IAsyncResult) As System.Xml.XmlNode
            ' EndInvoke throws if the call started by BeginnfeRetAutorizacaoLote failed, so errors
            ' surface here and not in the Begin call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeRetAutorizacaoLoteAsync(ByVal nfeDadosMsg As System.Xml.XmlNode)
            Me.nfeRetAutorizacaoLoteAsync(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfeRetAutorizacaoLoteAsync(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.nfeRetAutorizacaoLoteOperationCompleted Is Nothing) Then
                Me.nfeRetAutorizacaoLoteOperationCompleted = AddressOf Me.OnnfeRetAutorizacaoLoteOperationCompleted
            End If
            ' The operation name passed here must match the method name above so the base class
            ' can find its SOAP attributes.
            Me.InvokeAsync("nfeRetAutorizacaoLote", New Object() {nfeDadosMsg}, Me.nfeRetAutorizacaoLoteOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeRetAutorizacaoLoteOperationCompleted(ByVal arg As Object)
            ' nfeRetAutorizacaoLoteCompletedEvent is the event's hidden backing field. When no
            ' handler is attached it is Nothing, and the result is dropped without building args.
            If (Not (Me.nfeRetAutorizacaoLoteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeRetAutorizacaoLoteCompleted(Me, New nfeRetAutorizacaoLoteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeRetAutorizacaoLoteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws when the call failed or was cancelled, so check Error and Cancelled
                ' before reading Result if an exception is unwanted.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
