''' <summary>
''' Declares a batch send. EnviaLote takes a UF, an environment, certificate data, an ArquivoLote
''' file, a contingency flag and a CodigoLiberacao. It reports through six strings: Cstat,
''' MsgRetorno, MsgErro, strAmbiente, Nrecibo and dhRecbto. It has none of the NFCe_ properties.
''' </summary>
Public Interface INFeEnvia3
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
    Property MsgRetorno As String
    Property MsgErro As String
    Property strAmbiente As String
    Property Nrecibo As String
    Property dhRecbto As String

End Interface
