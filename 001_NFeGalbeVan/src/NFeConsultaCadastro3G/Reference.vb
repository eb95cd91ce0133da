Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFeConsultaCadastro3G
    
    ''' <summary>
    ''' Same name as in NFeConsultaCadastro, but the two are separate, non-interchangeable types.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub consultaCadastro2CompletedEventHandler(ByVal sender As Object, ByVal e As consultaCadastro2CompletedEventArgs)
    
    ''' <summary>
    ''' Wraps the reply of an asynchronous consultaCadastro2 call for a completion handler. The
    ''' constructor stores the raw result array, and the base holds the error, the cancel flag and
    ''' the user state. Result returns element 0 as an XmlNode only after the base has ruled out
    ''' failure and cancellation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class consultaCadastro2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw result array; index 0 is the return value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only this assembly builds these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' A cancelled or failed call throws here, before any index is read.
                Me.RaiseExceptionIfNecessary
                ' A wrong element type throws InvalidCastException at run time.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
End Namespace
