' Declares the contract of a recipient query. Consultar takes the recipient CNPJ, two indicator
' strings, an NSU, the certificate choice and a release code, and returns Boolean. It leaves the
' status, the response time, the last NSU and the documents found in the properties and in Notas.
Option Strict Off
Option Explicit On
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Web.Services

Namespace NFeConsultaDest
Public Interface iNFeConsultaDest
    Function Consultar(ByVal UF As C_UF_CCe, _
                            ByVal Ambiente As TP_Ambiente_CCe, _
                            ByVal CNPJ_Destinatario As String, _
                            ByVal Indicador_Consulta As String, _
                            ByVal Indicador_Emitente As String, _
                            ByVal NSU As String, _
                            ByVal TpCertificado As TipoCertificado_CCe, _
                            ByVal ArquivoCertificado_A1 As String, _
                            ByVal SenhaCertificado_A1 As String, _
                            ByVal NomeCertificado_A3 As String, _
                            ByVal Contigencia As Boolean, _
                            ByVal IdLiberacao As String) As Boolean


    Property MsgRetorno() As String
    Property MsgErro() As String

    Property Cstat() As String
    Property xMotivo() As String

    Property strAmbiente() As String
    Property dhResp() As String
    ''' <summary>
    ''' Unlike iNFeDistribuicaoDFe, this contract exposes indCont but has no MaximoNSU.
    ''' </summary>
    Property UltimoNSU() As String
    Property indCont() As String

    Property Notas() As Notas
End Interface
End Namespace
