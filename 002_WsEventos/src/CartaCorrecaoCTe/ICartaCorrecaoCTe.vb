Option Strict Off
Option Explicit On
Namespace CartaCorrecaoCTe
''' <summary>
''' Mirrors ICartaCorrecao for CT-e. It has chCTe in place of chNFe, no Lote_ properties, and adds
''' Campos. Ambiente is again a plain Integer.
''' </summary>
Public Interface ICartaCorrecaoCTe
    'Propriedades
    Function Gerar_CCe(ByVal PastaDestino As String, ByVal PastaSchema As String, _
                        ByVal CaminhoArquivoLog As String, _
                        ByVal UF As C_UF_CCe, _
                        ByVal Ambiente As Integer, _
                        ByVal TpCertificado As TipoCertificado_CCe, _
                        ByVal ArquivoCertificado_A1 As String, _
                        ByVal SenhaCertificado_A1 As String, _
                        ByVal NomeCertificado_A3 As String, _
                        ByVal IDLiberacao As String) As Boolean

    ''' <summary>
    ''' Takes an existing XML file path where Gerar_CCe takes a destination folder, and adds
    ''' Contingencia; both methods receive the A1 file and password and the A3 name together,
    ''' whatever TpCertificado selects.
    ''' </summary>
    Function Enviar_Cce(ByVal ArquivoXml As String, ByVal PastaSchema As String, _
                         ByVal CaminhoArquivoLog As String, _
                         ByVal UF As C_UF_CCe, _
                         ByVal Ambiente As Integer, _
                         ByVal TpCertificado As TipoCertificado_CCe, _
                         ByVal ArquivoCertificado_A1 As String, _
                         ByVal SenhaCertificado_A1 As String, _
                         ByVal NomeCertificado_A3 As String, _
                        ByVal Contingencia As Boolean, _
                        ByVal IDLiberacao As String) As Boolean


    ''' <summary>
    ''' Needs no UF, Ambiente or certificate, only the XML file, the schema folder and the log path.
    ''' </summary>
    Function Exportar_CCe(ByVal ArquivoXML As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String) As Boolean


    'Gerar_CCe
    Property idLote() As String
    ''' <summary>
    ''' Every data property is a String, even for codes and counts, so any parsing, padding or range
    ''' check is left to implementers.
    ''' </summary>
    Property cOrgao() As String
    Property tpAmb() As String
    Property CNPJ() As String
    Property chCTe() As String
    Property dhEvento() As String
    Property tpEvento() As String
    Property nSeqEvento() As String
    Property verEvento() As String
    Property xCorrecao() As String

    ''' <summary>
    ''' The methods return only a Boolean, so any further outcome has to be read back from these
    ''' String properties.
    ''' </summary>
    Property MsgErro() As String
    Property MsgRetorno() As String


    Property verAplic() As String
    Property xMotivo() As String
    Property dhRegEvento() As String
    Property Cstat() As String
    Property XmlGerado() As String
    Property nProt() As String


    ''' <summary>
    ''' The only member not typed String; its type is written with its full namespace path.
    ''' </summary>
    Property Campos() As Ws_Eventos.CartaCorrecaoCTe.Campos_CTe


End Interface
End Namespace
