''' <summary>
''' It takes Nrecibo where the key queries take Chave.
''' </summary>
Public Interface INFCeConsultaLote
    ''' <summary>
    ''' Returns only a Boolean, so any status code, message or error text an implementation reports
    ''' has to come through the four string properties below rather than the return value.
    ''' </summary>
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
