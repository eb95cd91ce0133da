''' <summary>
''' Declares a batch send. EnviaLote takes a UF, an environment, certificate data, an ArquivoLote
''' file, a contingency flag and a CodigoLiberacao. The results come back in two groups of
''' properties: unprefixed ones such as Cstat, xMotivo, Nrecibo, dhRecbto, strXML and MsgRetornoxml,
''' and an NFCe_-prefixed set running from NFCe_tpAmb to NFCe_xMotivo.
''' </summary>
Public Interface INFCeEnvia
    Function EnviaLote(ByVal UF As MyEnum.C_UF,
                    ByVal Ambiente As MyEnum.TP_Ambiente, _
                    ByVal TpCertificado As NFe_GalbeVan.TipoCertificado, _
                    ByVal Certificado_A1 As String, _
                    ByVal SenhaCertificado_A1 As String, _
                    ByVal NomeCertificado_A3 As String, _
                    ByVal ArquivoLote As String, _
                    ByVal Contigencia As Boolean, _
                    ByVal CodigoLiberacao As String) As Boolean

    Property Cstat As String
    Property MsgRetornoxml As String
    Property xMotivo As String
    Property MsgErro As String
    Property strAmbiente As String
    Property Nrecibo As String
    Property dhRecbto As String
    Property strXML As String
    Property NFCe_tpAmb As String
    Property NFCe_verAplic As String
    Property NFCe_chNFe As String
    Property NFCe_dhRecbto As String
    Property NFCe_digVal As String
    Property NFCe_cStat As String
    Property NFCe_nProt As String
    Property NFCe_xMotivo As String

End Interface
