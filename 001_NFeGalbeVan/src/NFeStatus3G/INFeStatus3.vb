' Declares the same StatusServico call and the same nine String properties as
' NFeStatus.INfeStatus2. It is a distinct type in its own namespace, so neither interface can
' stand in for the other.
Namespace NFeStatus3G

Public Interface INFeStatus3
    Function StatusServico(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean, ByVal AlertaCertificado As Boolean) As Boolean

    Property Cstat() As String
    Property MsgRetorno() As String
    Property strAmbiente() As String
    Property MsgErro() As String
    Property Vencimento_Certificado() As String
    Property strVersao As String
    Property codUF As String
    Property dhRecbto As String
    Property tMed As String

End Interface
End Namespace
