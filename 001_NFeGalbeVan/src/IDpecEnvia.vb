''' <summary>
''' Declares a send call. EnviaDpec takes a UF, an environment, certificate data, an ArquivoDpec
''' file and a CodigoLiberacao, and it has no contingency flag. Outcome values come back through
''' Cstat, MsgRetorno, MsgErro, strAmbiente, NrecDpec, ChaveNFe, DATArecDpec and Xml_Retorno.
''' </summary>
Public Interface IDpecEnvia

    Function EnviaDpec(ByVal UF As MyEnum.C_UF, _
                       ByVal Ambiente As MyEnum.TP_Ambiente, _
                       ByVal TpCertificado As NFe_GalbeVan.TipoCertificado, _
                       ByVal Certificado_A1 As String, _
                       ByVal SenhaCertificado_A1 As String, _
                       ByVal NomeCertificado_A3 As String, _
                       ByVal ArquivoDpec As String, _
                       ByVal CodigoLiberacao As String) As Boolean

    Property Cstat As String
    Property MsgRetorno As String
    Property MsgErro As String
    Property strAmbiente As String
    Property NrecDpec As String
    Property ChaveNFe As String
    Property DATArecDpec As String
    Property Xml_Retorno As String

End Interface
