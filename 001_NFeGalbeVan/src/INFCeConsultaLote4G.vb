''' <summary>
''' Declares a query by receipt. Consulta takes a Nrecibo string instead of a key, along with the
''' UF, environment, certificate data and contingency flag. The result returns as the Boolean plus
''' four strings: Cstat, MsgRetorno, strAmbiente and MsgErro.
''' </summary>
Public Interface INFCeConsultaLote4G
    Function Consulta(ByVal UF As MyEnum.C_UF,
                      ByVal Nrecibo As String, _
                      ByVal Ambiente As MyEnum.TP_Ambiente, _
                      ByVal TpCertificado As NFe_GalbeVan.TipoCertificado, _
                      ByVal ArquivoCertificado_A1 As String, _
                      ByVal SenhaCertificado_A1 As String, _
                      ByVal NomeCertificado_A3 As String, _
                      ByVal Contigencia As Boolean) As Boolean

    Property Cstat As String
    Property MsgRetorno As String
    Property strAmbiente As String
    Property MsgErro As String


End Interface
