''' <summary>
''' Declares a status query that also takes an AlertaCertificado flag and exposes the certificate
''' expiry as the String Vencimento_Certificado.
''' </summary>
Public Interface INfeStatus
    Function StatusServico(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean, ByVal AlertaCertificado As Boolean) As Boolean

    Property Cstat() As String
    Property MsgRetorno() As String
    Property strAmbiente() As String
    Property MsgErro() As String
    Property Vencimento_Certificado() As String

End Interface
