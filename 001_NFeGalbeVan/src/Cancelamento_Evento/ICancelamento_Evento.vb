' Declares a contract of three Boolean-returning steps that work on a cancellation event XML file:
' Gerar_XML_Cancelamento, Enviar_XML_Cancelamento and Exportar_XML_Cancelamento. No method takes
' event fields such as chNFe or xJust as arguments. Those values can reach an implementation only
' through the read-write properties declared here. Result texts such as MsgErro and Cstat are read
' from properties in the same way.
Namespace Cancelamento_Evento

Public Interface ICancelamento_Evento
    ''' <summary>
    ''' Ambiente is an Integer here, not MyEnum.TP_Ambiente as in the other service interfaces, so
    ''' any integer compiles.
    ''' </summary>
    Function Gerar_XML_Cancelamento(ByVal PastaDestino As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, ByVal UF As MyEnum.C_UF, ByVal Ambiente As Integer, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal IDLiberacao As String) As Boolean

    ''' <summary>
    ''' Of the three methods, only this one takes a Contingencia flag.
    ''' </summary>
    Function Enviar_XML_Cancelamento(ByVal ArquivoXml As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, ByVal UF As MyEnum.C_UF, ByVal Ambiente As Integer, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contingencia As Boolean, ByVal IDLiberacao As String) As Boolean

    ''' <summary>
    ''' Takes no UF, environment or certificate arguments, unlike the other two methods.
    ''' </summary>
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

End Namespace
