''' <summary>
''' Declares a lookup by key. Consulta takes a UF, a Chave string, an environment, a certificate
''' type with both the A1 file and password and a certificate name, and a contingency flag. Every
''' parameter is passed by value, so apart from the Boolean result, all outcome text comes back
''' through the read-write string properties, including the nine Evento_ fields.
''' </summary>
Public Interface IConsultaNFCe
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


End Interface
