''' <summary>
''' Declares a single query. ConsultarCSC takes a UF, an environment, certificate data and a CNPJ,
''' and has no contingency flag. Its result comes back as the Boolean plus Cstat, MsgRetorno,
''' strAmbiente and MsgErro.
''' </summary>
Public Interface INFCeConsultaCSC

    Function ConsultarCSC(ByVal UF As MyEnum.C_UF,
                                 ByVal Ambiente As MyEnum.TP_Ambiente, _
                                 ByVal TpCertificado As NFe_GalbeVan.TipoCertificado, _
                                 ByVal ArquivoCertificado_A1 As String, _
                                 ByVal SenhaCertificado_A1 As String, _
                                 ByVal NomeCertificado_A3 As String, _
                                 ByVal CNPJ As String) As Boolean

    Property Cstat As String
    Property MsgRetorno As String
    Property strAmbiente As String
    Property MsgErro As String
End Interface
