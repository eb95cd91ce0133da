' Sends a pair of strings, a header and a data message, to the remote SOAP 1.1 operation
' nfeRecepcaoLote and returns the single string it answers with. The call can block, run as a
' Begin/End pair linked by an IAsyncResult, or run event-based, where completion passes through a
' cached callback into the nfeRecepcaoLoteCompleted event. That event carries a
' nfeRecepcaoLoteCompletedEventArgs holding the raw result array. The constructor assigns no Url,
' so callers set one before any request.
Option Strict On
Option Explicit On


Namespace NFeRecepcao
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NfeRecepcaoSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRecepcao")>  _
    Partial Public Class NfeRecepcao
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback created on the first event-based call and reused by later ones, so a
        ''' new delegate is not built per request.
        ''' </summary>
        Private nfeRecepcaoLoteOperationCompleted As System.Threading.SendOrPostCallback
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Event nfeRecepcaoLoteCompleted As nfeRecepcaoLoteCompletedEventHandler
        
        ''' <summary>
        ''' Wrapped style with the given request and response namespaces puts both strings inside an
        ''' element named after the operation, as child elements in declared parameter order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NfeRecepcao/nfeRecepcaoLote", RequestNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRecepcao", ResponseNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRecepcao", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function nfeRecepcaoLote(ByVal nfeCabecMsg As String, ByVal nfeDadosMsg As String) As String
            ' The argument array must follow parameter order, header first and data second,
            ' because the base class maps values to parameters by position.
            Dim results() As Object = Me.Invoke("nfeRecepcaoLote", New Object() {nfeCabecMsg, nfeDadosMsg})
            ' The return value sits at index 0; Option Strict forces the explicit cast from
            ' Object.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginnfeRecepcaoLote(ByVal nfeCabecMsg As String, ByVal nfeDadosMsg As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Returns at once; the same IAsyncResult must later go to EndnfeRecepcaoLote to
            ' collect the string or the exception.
            Return Me.BeginInvoke("nfeRecepcaoLote", New Object() {nfeCabecMsg, nfeDadosMsg}, callback, asyncState)
        End Function
        
        Public Function EndnfeRecepcaoLote(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke waits if the request is still running and rethrows any error the call
            ' produced.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub nfeRecepcaoLoteAsync(ByVal nfeCabecMsg As String, ByVal nfeDadosMsg As String)
            Me.nfeRecepcaoLoteAsync(nfeCabecMsg, nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfeRecepcaoLoteAsync(ByVal nfeCabecMsg As String, ByVal nfeDadosMsg As String, ByVal userState As Object)
            If (Me.nfeRecepcaoLoteOperationCompleted Is Nothing) Then
                Me.nfeRecepcaoLoteOperationCompleted = AddressOf Me.OnnfeRecepcaoLoteOperationCompleted
            End If
            ' InvokeAsync captures the caller's synchronization context, so the completion
            ' callback, and thus the event, runs in that context, such as a UI thread.
            Me.InvokeAsync("nfeRecepcaoLote", New Object() {nfeCabecMsg, nfeDadosMsg}, Me.nfeRecepcaoLoteOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeRecepcaoLoteOperationCompleted(ByVal arg As Object)
            ' nfeRecepcaoLoteCompletedEvent is the delegate field Visual Basic creates behind the
            ' event; with no subscribers the result is dropped without building event args.
            If (Not (Me.nfeRecepcaoLoteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeRecepcaoLoteCompleted(Me, New nfeRecepcaoLoteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows exposes the base cancel publicly; userState must be the very object given to the
        ''' Async overload for that call to be cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class nfeRecepcaoLoteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the call ended with an error or was cancelled, so Result can only be
                ' read after a successful completion.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
