''' <summary>
''' Declares, in the root namespace, the same members with the same signatures as
''' Cancelamento_Evento.ICancelamento_Evento: three Boolean steps taking files, folders and
''' certificate data, plus read-write String properties. No method takes event fields such as chNFe
''' or xJust as arguments, so those values can pass only through the properties. A class can
''' implement both interfaces by naming both members in each Implements clause.
''' </summary>
Public Interface iNFCeCancelamento
    ''' <summary>
    ''' Ambiente is an Integer here rather than MyEnum.TP_Ambiente, so any integer compiles.
    ''' </summary>
    Function Gerar_XML_Cancelamento(ByVal PastaDestino As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, ByVal UF As MyEnum.C_UF, ByVal Ambiente As Integer, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal IDLiberacao As String) As Boolean

    Function Enviar_XML_Cancelamento(ByVal ArquivoXml As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, ByVal UF As MyEnum.C_UF, ByVal Ambiente As Integer, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contingencia As Boolean, ByVal IDLiberacao As String) As Boolean

    Function Exportar_XML_Cancelamento(ByVal ArquivoXML As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String) As Boolean


    Property idLote As String
    Property cOrgao As String
    Property Lote_cOrgao As String
    Property tpAmb As String
    Property CNPJ As String
    Property chNFe As String
    Property nAut As String
    Property dhEvento As String
    Property tpEvento As String
    Property nSeqEvento As String
    Property verEvento As String
    Property xJust As String

    Property MsgErro As String
    Property MsgRetorno As String
    Property verAplic As String
    Property xMotivo As String
    Property Lote_xMotivo As String
    Property dhRegEvento As String
    Property Cstat As String
    Property Lote_Cstat As String
    Property XmlGerado As String
    Property nProt As String
    Property xEvento As String
    Property Extra As String

End Interface
