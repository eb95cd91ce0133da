' Posts a header string and a data string to the SOAP 1.1 operation nfeRetRecepcao and returns its
' one-string answer. Blocking, Begin/End and event-based calls all pass the operation name and a
' positional argument array to the base class. Event-based completion goes through a callback
' cached in nfeRetRecepcaoOperationCompleted, then through the nfeRetRecepcaoCompleted event as a
' nfeRetRecepcaoCompletedEventArgs. No Url is set in the constructor, so one must be assigned
' first.
Option Strict On
Option Explicit On


Namespace NFeRetRecepcao1G
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NfeRetRecepcaoSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRetRecepcao")>  _
    Partial Public Class NfeRetRecepcao
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Bound on the first event-based call and reused afterwards.
        ''' </summary>
        Private nfeRetRecepcaoOperationCompleted As System.Threading.SendOrPostCallback
        
        Public Sub New()
            MyBase.New
        End Sub
        
        Public Event nfeRetRecepcaoCompleted As nfeRetRecepcaoCompletedEventHandler
        
        ''' <summary>
        ''' Wrapped style nests both strings inside an element named after the operation, in the
        ''' declared namespaces and in parameter order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NfeRetRecepcao/nfeRetRecepcao", RequestNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRetRecepcao", ResponseNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NfeRetRecepcao", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function nfeRetRecepcao(ByVal nfeCabecMsg As String, ByVal nfeDadosMsg As String) As String
            ' Arguments are matched by position: the header string must come before the data
            ' string.
            Dim results() As Object = Me.Invoke("nfeRetRecepcao", New Object() {nfeCabecMsg, nfeDadosMsg})
            ' Index 0 of the reply array holds the returned string.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginnfeRetRecepcao(ByVal nfeCabecMsg As String, ByVal nfeDadosMsg As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Returns without waiting; EndnfeRetRecepcao must receive this IAsyncResult to yield
            ' the string or rethrow the failure.
            Return Me.BeginInvoke("nfeRetRecepcao", New Object() {nfeCabecMsg, nfeDadosMsg}, callback, asyncState)
        End Function
        
        Public Function EndnfeRetRecepcao(ByVal asyncResult As System.IAsyncResult) As String
            ' Blocks until the request finishes if it has not yet done so.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub nfeRetRecepcaoAsync(ByVal nfeCabecMsg As String, ByVal nfeDadosMsg As String)
            ' Passes Nothing as userState, so the event's UserState will be Nothing.
            Me.nfeRetRecepcaoAsync(nfeCabecMsg, nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfeRetRecepcaoAsync(ByVal nfeCabecMsg As String, ByVal nfeDadosMsg As String, ByVal userState As Object)
            If (Me.nfeRetRecepcaoOperationCompleted Is Nothing) Then
                Me.nfeRetRecepcaoOperationCompleted = AddressOf Me.OnnfeRetRecepcaoOperationCompleted
            End If
            ' The synchronization context current at this call is captured and later used to run
            ' the completion callback.
            Me.InvokeAsync("nfeRetRecepcao", New Object() {nfeCabecMsg, nfeDadosMsg}, Me.nfeRetRecepcaoOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeRetRecepcaoOperationCompleted(ByVal arg As Object)
            ' Checks the delegate field Visual Basic generates behind the event; no subscribers
            ' means no event args are created.
            If (Not (Me.nfeRetRecepcaoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeRetRecepcaoCompleted(Me, New nfeRetRecepcaoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Public through Shadows; only a call started with this same userState object is
        ''' cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class nfeRetRecepcaoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Raises the stored error, or an error for a cancelled call, before any result is
                ' returned.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
