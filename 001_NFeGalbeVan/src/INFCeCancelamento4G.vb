''' <summary>
''' Declares a three-call workflow for one cancellation XML: Gerar_XML_Cancelamento writes into a
''' destination folder, Enviar_XML_Cancelamento takes an XML file plus a contingency flag, and
''' Exportar_XML_Cancelamento takes an XML file with only schema and log paths. Unlike most
''' interfaces here, Ambiente is an Integer rather than MyEnum.TP_Ambiente. None of the functions
''' has a parameter for the event fields such as chNFe, xJust, nSeqEvento or dhEvento; the interface
''' exposes them only as read-write properties, so they sit on the instance alongside the inputs.
''' Result values such as Cstat, Lote_Cstat, xMotivo, nProt and XmlGerado share that same instance
''' state.
''' </summary>
Public Interface INFCeCancelamento4G


    Function Gerar_XML_Cancelamento(ByVal PastaDestino As String, _
                            ByVal PastaSchema As String, _
                            ByVal CaminhoArquivoLog As String, _
                            ByVal UF As MyEnum.C_UF, _
                            ByVal Ambiente As Integer, _
                            ByVal TpCertificado As NFe_GalbeVan.TipoCertificado, _
                            ByVal ArquivoCertificado_A1 As String, _
                            ByVal SenhaCertificado_A1 As String, _
                            ByVal NomeCertificado_A3 As String, _
                            ByVal IDLiberacao As String) As Boolean


    Function Enviar_XML_Cancelamento(ByVal ArquivoXml As String, _
                            ByVal PastaSchema As String, _
                            ByVal CaminhoArquivoLog As String, _
                            ByVal UF As MyEnum.C_UF, _
                            ByVal Ambiente As Integer, _
                             ByVal TpCertificado As NFe_GalbeVan.TipoCertificado, _
                             ByVal ArquivoCertificado_A1 As String, _
                             ByVal SenhaCertificado_A1 As String, _
                             ByVal NomeCertificado_A3 As String, _
                             ByVal Contingencia As Boolean, ByVal IDLiberacao As String) As Boolean

    Function Exportar_XML_Cancelamento(ByVal ArquivoXML As String, _
                        ByVal PastaSchema As String, _
                        ByVal CaminhoArquivoLog As String) As Boolean


    Property idLote As String
    Property cOrgao As String
    Property Lote_cOrgao As String
    Property tpAmb() As String
    Property CNPJ() As String
    Property chNFe() As String
    Property nAut() As String
    Property dhEvento() As String
    Property tpEvento() As String
    Property nSeqEvento() As String
    Property verEvento() As String
    Property xJust() As String

    Property MsgErro As String
    Property MsgRetorno As String

    Property verAplic() As String
    Property xMotivo() As String
    Property Lote_xMotivo() As String
    Property dhRegEvento() As String
    Property Cstat() As String
    Property Lote_Cstat() As String

    Property XmlGerado() As String
    Property nProt() As String
    Property xEvento() As String
    Property Extra() As String

End Interface
