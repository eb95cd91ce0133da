''' <summary>
''' Declares the narrowest key lookup here. Consulta takes the same parameters as the other lookup
''' interfaces, but its results surface only as the Boolean plus Cstat, MsgRetorno, strAmbiente and
''' MsgErro, with no Motivo or Evento_ properties to read.
''' </summary>
Public Interface IConsultaNfe
    Function Consulta(ByVal UF As MyEnum.C_UF, _
                      ByVal Chave As String, _
                      ByVal Ambiente As MyEnum.TP_Ambiente, _
                      ByVal TpCertificado As NFe_GalbeVan.TipoCertificado, _
                      ByVal ArquivoCertificado_A1 As String, _
                      ByVal SenhaCertificado_A1 As String, _
                      ByVal NomeCertificado As String, _
                      Contigencia As Boolean) As Boolean

    Property Cstat As String
    Property MsgRetorno As String
    Property strAmbiente As String
    Property MsgErro As String

End Interface
