''' <summary>
''' Declares a service-status query member-for-member identical to INFCeStatus3. StatusServico takes
''' the same UF, environment, certificate, contingency and AlertaCertificado parameters. It exposes
''' the same ten string properties, including Vencimento_Certificado, dhRecbto, tMed and UTC.
''' </summary>
Public Interface INFCeStatus4G
    Function StatusServico(ByVal UF As MyEnum.C_UF,
                           ByVal Ambiente As MyEnum.TP_Ambiente, _
                           ByVal TpCertificado As NFe_GalbeVan.TipoCertificado, _
                           ByVal ArquivoCertificado_A1 As String, _
                           ByVal SenhaCertificado_A1 As String, _
                           ByVal NomeCertificado_A3 As String, _
                           ByVal Contigencia As Boolean, ByVal AlertaCertificado As Boolean) As Boolean


    Property Cstat As String
    Property MsgRetorno As String
    Property strAmbiente As String
    Property MsgErro As String
    Property Vencimento_Certificado As String
    Property strVersao() As String
    Property codUF() As String
    Property dhRecbto() As String
    Property tMed() As String
    Property UTC() As String

End Interface
