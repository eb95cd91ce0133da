Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices

''' <summary>
''' Holds the data for one note; every value is stored and returned exactly as assigned, with no
''' parsing, trimming or checks, and COM clients see it only through iNotasX because no class
''' interface is generated.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
Public Class NotasX
    Implements iNotasX
    'local variable(s) to hold property value(s)
    Private mvarChave As String 'local copy
    ''' <summary>
    ''' Kept as text, so leading zeros in the number survive.
    ''' </summary>
    Private mvarNumeroNota As String 'local copy
    Private mvarSerie As String 'local copy
    ''' <summary>
    ''' No punctuation is removed here; RemoveNaoNumericos in mdlGeral is the helper for that.
    ''' </summary>
    Private mvarCNPJ As String 'local copy
    Private mvarNome As String 'local copy
    Private mvarIE As String 'local copy
    Private mvarData_Emissao As String 'local copy
    Private mvarTipo_NFE As String 'local copy
    ''' <summary>
    ''' Amount held as text, so its decimal separator is whatever the caller supplied.
    ''' </summary>
    Private mvarValor As String 'local copy
    Private mvardigVal As String 'local copy
    Private mvarData_Autorizacao As String 'local copy
    Private mvarSituacao_NFE As String 'local copy
    Private mvarNSU As String 'local copy
    ''' <summary>
    ''' The only non-string field; until assigned it holds the enum's default value, while unset
    ''' string fields read back as Nothing.
    ''' </summary>
    Private mvarSchema As TP_RespostaDFe 'local copy
    Private mvarDocZip As String 'local copy
    ''' <summary>
    ''' Independent of mvarDocZip: setting either one leaves the other unchanged.
    ''' </summary>
    Private mvarstrDocXml As String 'local copy
    Private mvarProtocolo_Autorizacao As String 'local copy
    ''' <summary>
    ''' Every property below follows one pattern: Get returns its field and Set replaces it, with no
    ''' side effects on other fields.
    ''' </summary>
    Public Property NumeroNota() As String Implements iNotasX.NumeroNota
        Get
            NumeroNota = mvarNumeroNota
        End Get
        Set(ByVal value As String)
            mvarNumeroNota = value
        End Set
    End Property
    Public Property Serie() As String Implements iNotasX.Serie
        Get
            Serie = mvarSerie
        End Get
        Set(ByVal value As String)
            mvarSerie = value
        End Set
    End Property
    Public Property NSU() As String Implements iNotasX.NSU
        Get
            NSU = mvarNSU
        End Get
        Set(ByVal value As String)
            mvarNSU = value
        End Set
    End Property
    Public Property Situacao_NFE() As String Implements iNotasX.Situacao_NFE
        Get
            Situacao_NFE = mvarSituacao_NFE
        End Get
        Set(ByVal value As String)
            mvarSituacao_NFE = value
        End Set
    End Property
    Public Property Data_Autorizacao() As String Implements iNotasX.Data_Autorizacao
        Get
            Data_Autorizacao = mvarData_Autorizacao
        End Get
        Set(ByVal value As String)
            mvarData_Autorizacao = value
        End Set
    End Property
    Public Property Protocolo_Autorizacao() As String Implements iNotasX.Protocolo_Autorizacao
        Get
            Protocolo_Autorizacao = mvarProtocolo_Autorizacao
        End Get
        Set(ByVal value As String)
            mvarProtocolo_Autorizacao = value
        End Set
    End Property
    Public Property digVal() As String Implements iNotasX.digVal
        Get
            digVal = mvardigVal
        End Get
        Set(ByVal value As String)
            mvardigVal = value
        End Set
    End Property
    Public Property Tipo_NFe() As String Implements iNotasX.Tipo_NFe
        Get
            Tipo_NFe = mvarTipo_NFE
        End Get
        Set(ByVal value As String)
            mvarTipo_NFE = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as a string, not a Date, so no time-zone or culture conversion happens.
    ''' </summary>
    Public Property Data_Emissao() As String Implements iNotasX.Data_Emissao
        Get
            Data_Emissao = mvarData_Emissao
        End Get
        Set(ByVal value As String)
            mvarData_Emissao = value
        End Set
    End Property
    Public Property IE() As String Implements iNotasX.IE
        Get
            IE = mvarIE
        End Get
        Set(ByVal value As String)
            mvarIE = value
        End Set
    End Property
    Public Property Nome() As String Implements iNotasX.Nome
        Get
            Nome = mvarNome
        End Get
        Set(ByVal value As String)
            mvarNome = value
        End Set
    End Property
    Public Property CNPJ() As String Implements iNotasX.CNPJ
        Get
            CNPJ = mvarCNPJ
        End Get
        Set(ByVal value As String)
            mvarCNPJ = value
        End Set
    End Property
    Public Property Valor() As String Implements iNotasX.Valor
        Get
            Valor = mvarValor
        End Get
        Set(ByVal value As String)
            mvarValor = value
        End Set
    End Property
    Public Property Chave() As String Implements iNotasX.Chave
        Get
            Chave = mvarChave
        End Get
        Set(ByVal value As String)
            mvarChave = value
        End Set
    End Property
    ''' <summary>
    ''' Typed as TP_RespostaDFe, so callers pass an enum member rather than text.
    ''' </summary>
    Public Property Schema() As TP_RespostaDFe Implements iNotasX.Schema
        Get
            Schema = mvarSchema
        End Get
        Set(ByVal value As TP_RespostaDFe)
            mvarSchema = value
        End Set
    End Property
    ''' <summary>
    ''' Reading DocZip never decompresses anything; unzipResult in mdlGeral is the helper that turns
    ''' Base64 gzip text into a string.
    ''' </summary>
    Public Property DocZip() As String Implements iNotasX.DocZip
        Get
            DocZip = mvarDocZip
        End Get
        Set(ByVal value As String)
            mvarDocZip = value
        End Set
    End Property
    ''' <summary>
    ''' Must be assigned separately; nothing fills it from DocZip.
    ''' </summary>
    Public Property strDocXml() As String Implements iNotasX.strDocXml
        Get
            strDocXml = mvarstrDocXml
        End Get
        Set(ByVal value As String)
            mvarstrDocXml = value
        End Set
    End Property
End Class
