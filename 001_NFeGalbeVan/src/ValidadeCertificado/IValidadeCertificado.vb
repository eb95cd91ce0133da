' Declares a certificate check that returns a Boolean, with MsgErro and Vencimento_Certificado as
' read-write String results for the caller to read.
Namespace ValidadeCertificado

Public Interface IValidadeCertificado
    Function Verificar(ByVal TpCertificado As TipoCertificado, _
                       ByVal ArquivoCertificado_A1 As String, _
                       ByVal SenhaCertificado_A1 As String, _
                       ByVal NomeCertificado_A3 As String) As Boolean

    Property MsgErro() As String
    Property Vencimento_Certificado() As String

End Interface

End Namespace
