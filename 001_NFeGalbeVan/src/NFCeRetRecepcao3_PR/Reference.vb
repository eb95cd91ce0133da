Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace NFCeRetRecepcao3_PR
    
    ''' <summary>
    ''' The operation is nfeRetAutorizacao without Lote, the same name as in NFeRetRecepcao_PR.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42")>  _
    Public Delegate Sub nfeRetAutorizacaoCompletedEventHandler(ByVal sender As Object, ByVal e As nfeRetAutorizacaoCompletedEventArgs)
    
    ''' <summary>
    ''' Carries the outcome of an asynchronous nfeRetAutorizacao call to its handler. Result lets
    ''' the inherited check throw for cancellation or error, and otherwise returns element 0 of the
    ''' stored array as an XmlNode.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeRetAutorizacaoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the return value at index 0.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend constructor; the array is kept by reference and the other values go to the base.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' The guard must come first so that a failed call never reaches the cast.
                Me.RaiseExceptionIfNecessary
                ' Nothing passes through; an element that is not an XmlNode throws.
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
    
End Namespace
