Imports System.Web.Services

Namespace Manifestacao
''' <summary>
''' Like ICartaCorrecao, but with xJust in place of xCorrecao and no nSeqEvento. Ambiente is again a
''' plain Integer, not TP_Ambiente_CCe.
''' </summary>
Public Interface IManifestacao
    ''' <summary>
    ''' Same parameter list as Gerar_CCe in ICartaCorrecaoCTe, including the plain Integer Ambiente,
    ''' but there is no Exportar counterpart here.
    ''' </summary>
    Function Gerar_Evento(ByVal PastaDestino As String, ByVal PastaSchema As String, _
                         ByVal CaminhoArquivoLog As String, _
                         ByVal UF As C_UF_CCe, _
                         ByVal Ambiente As Integer, _
                         ByVal TpCertificado As TipoCertificado_CCe, _
                         ByVal ArquivoCertificado_A1 As String, _
                         ByVal SenhaCertificado_A1 As String, _
                         ByVal NomeCertificado_A3 As String, _
                        ByVal IDLiberacao As String) As Boolean


    ''' <summary>
    ''' Differs from Gerar_Evento by taking an XML file path instead of a destination folder, and by
    ''' the extra Contingencia flag.
    ''' </summary>
    Function Enviar_Evento(ByVal ArquivoXml As String, ByVal PastaSchema As String, _
                          ByVal CaminhoArquivoLog As String, _
                         ByVal UF As C_UF_CCe, _
                         ByVal Ambiente As Integer, _
                         ByVal TpCertificado As TipoCertificado_CCe, _
                         ByVal ArquivoCertificado_A1 As String, _
                         ByVal SenhaCertificado_A1 As String, _
                         ByVal NomeCertificado_A3 As String, _
                        ByVal Contingencia As Boolean, _
                        ByVal IDLiberacao As String) As Boolean


    'Gerar_Evento
    Property idLote() As String
    Property cOrgao() As String
    ''' <summary>
    ''' Lote_cOrgao sits beside cOrgao, as Lote_xMotivo and Lote_Cstat do beside xMotivo and Cstat,
    ''' so a Lote_ value and its plain counterpart are held separately and can differ.
    ''' </summary>
    Property Lote_cOrgao() As String
    Property tpAmb() As String
    Property CNPJ() As String
    ''' <summary>
    ''' Identifies the document by chNFe, while the CT-e interface uses chCTe, so code shared
    ''' between the two cannot reach the key through one property name.
    ''' </summary>
    Property chNFe() As String
    Property dhEvento() As String
    Property tpEvento() As String
    Property verEvento() As String
    Property xJust() As String


    'Retorno
    Property MsgErro() As String
    Property MsgRetorno() As String


    Property verAplic() As String
    Property xMotivo() As String
    Property Lote_xMotivo() As String
    Property dhRegEvento() As String
    Property Cstat() As String
    Property Lote_Cstat() As String
    Property XmlGerado() As String
    Property nProt() As String
    ''' <summary>
    ''' xEvento has no match in ICartaCorrecaoCTe.
    ''' </summary>
    Property xEvento() As String


End Interface
End Namespace
