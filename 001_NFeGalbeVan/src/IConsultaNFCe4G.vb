''' <summary>
''' Declares a key lookup whose members match IConsultaNFCe, IConsultaNFe3 and IConsultaNFe4
''' exactly: the same Consulta signature and the same Cstat, Motivo, MsgRetorno, strAmbiente,
''' MsgErro and Evento_ properties. Because of this, one VB class method can satisfy several of
''' these interfaces through a single Implements clause that lists each of them.
''' </summary>
Public Interface IConsultaNFCe4G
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
