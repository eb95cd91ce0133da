' Declares the same StatusServico signature and the same nine read-write String properties as
' NFeStatus3G.INFeStatus3, under NFeStatus4G. A class needs an Implements clause for each of these
' status interfaces to serve more than one of them, since they share no base type.
Namespace NFeStatus4G

Public Interface INFeStatus4
    Function StatusServico(ByVal UF As MyEnum.C_UF, _
                           ByVal Ambiente As MyEnum.TP_Ambiente, _
                           ByVal TpCertificado As TipoCertificado, _
                           ByVal ArquivoCertificado_A1 As String, _
                           ByVal SenhaCertificado_A1 As String, _
                           ByVal NomeCertificado_A3 As String, _
                           ByVal Contigencia As Boolean, _
                           ByVal AlertaCertificado As Boolean) As Boolean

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
