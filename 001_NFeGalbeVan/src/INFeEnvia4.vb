''' <summary>
''' Declares a batch send member-for-member identical to INFeEnvia3. It has the same EnviaLote
''' signature, and results come back only as the Boolean plus Cstat, MsgRetorno, MsgErro,
''' strAmbiente, Nrecibo and dhRecbto, with no per-document fields.
''' </summary>
Public Interface INFeEnvia4
    Function EnviaLote(ByVal UF As MyEnum.C_UF,
                    ByVal Ambiente As MyEnum.TP_Ambiente, _
                    ByVal TpCertificado As NFe_GalbeVan.TipoCertificado, _
                    ByVal Certificado_A1 As String, _
                    ByVal SenhaCertificado_A1 As String, _
                    ByVal NomeCertificado_A3 As String, _
                    ByVal ArquivoLote As String, _
                    ByVal Contigencia As Boolean, _
                    ByVal CodigoLiberacao As String) As Boolean

    Property Cstat As String
    Property MsgRetorno As String
    Property MsgErro As String
    Property strAmbiente As String
    Property Nrecibo As String
    Property dhRecbto As String

End Interface
