''' <summary>
''' Declares a key lookup with the usual Consulta parameters and result properties (Cstat, Motivo,
''' MsgRetorno, strAmbiente, MsgErro and nine Evento_ fields). It adds XML_Envio, which none of the
''' other lookup interfaces have, so code that reads XML_Envio cannot be switched to those
''' interfaces without losing that member.
''' </summary>
Public Interface IConsultaNfe2
    Function Consulta(ByVal UF As MyEnum.C_UF, _
                      ByVal Chave As String, _
                      ByVal Ambiente As MyEnum.TP_Ambiente, _
                      ByVal TpCertificado As NFe_GalbeVan.TipoCertificado, _
                      ByVal ArquivoCertificado_A1 As String, _
                      ByVal SenhaCertificado_A1 As String, _
                      ByVal NomeCertificado As String, _
                      Contigencia As Boolean) As Boolean

    Property Cstat As String
    Property Motivo As String
    Property MsgRetorno As String
    Property strAmbiente As String
    Property MsgErro As String

    Property Evento_Retorno As String
    Property Evento_cOrgao As String
    Property Evento_DataHora As String
    Property Evento_Tipo As String
    Property Evento_Sequencial As String
    Property Evento_Versao As String
    Property Evento_Descricao As String
    Property Evento_Correcao As String
    Property Evento_NAutorizacao As String
    Property XML_Envio As String

End Interface
