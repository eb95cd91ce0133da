' Declares the contract of a component that fetches an NF-e for a CNPJ by its access key, through
' DownloadNFe or through DownloadDFe; DownloadDFe also takes the recipient's state. Both take the
' environment as TP_Ambiente_CCe, an A1 certificate file and password or an A3 certificate name,
' and a release code, and both return Boolean. Results come back through properties, with the
' document in NFeZip and strDocXml and its kind in Schema.
Option Strict Off
Option Explicit On
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Web.Services
Imports Microsoft.VisualBasic

Namespace DownloadNFe
Public Interface IDownloadNFe
    Function DownloadNFe(ByVal CNPJ As String, _
                         ByVal Chave As String, _
                         ByVal Ambiente As TP_Ambiente_CCe, _
                         ByVal TpCertificado As TipoCertificado_CCe, _
                        ByVal ArquivoCertificado_A1 As String, _
                        ByVal SenhaCertificado_A1 As String, _
                        ByVal NomeCertificado_A3 As String, _
                            ByVal IdLiberacao As String) As Boolean

    Function DownloadDFe(ByVal UFDestinatario As C_UF_CCe, _
                         ByVal ChaveNFe As String, _
                         ByVal CNPJ As String, _
                         ByVal Ambiente As TP_Ambiente_CCe, _
                         ByVal TpCertificado As TipoCertificado_CCe, _
                        ByVal ArquivoCertificado_A1 As String, _
                        ByVal SenhaCertificado_A1 As String, _
                        ByVal NomeCertificado_A3 As String, _
                            ByVal IdLiberacao As String) As Boolean

    Property tpAmb() As String

    Property MsgErro() As String
    Property MsgRetorno() As String
    Property verAplic() As String
    Property dhResp() As String

    ''' <summary>
    ''' Status is reported at two levels: once for the request as a whole (_Lote) and once for the
    ''' document (_NFe).
    ''' </summary>
    Property Cstat_Lote() As String
    Property Cstat_NFe() As String
    Property xMotivo_Lote() As String
    Property xMotivo_NFe() As String

    'Dados da NFe
    Property NFeZip() As String
    Property strDocXml() As String
    Property Schema() As TP_RespostaDFe
End Interface
End Namespace
