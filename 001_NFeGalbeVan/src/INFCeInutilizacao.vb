''' <summary>
''' Declares one Inutilizar call over the range from NumeroInicial to NumeroFinal, with a Boolean
''' result and four string properties for outcome detail. Apart from UF, the year, model, series and
''' range numbers are all passed as strings, so their format is left to caller and implementation.
''' </summary>
Public Interface INFCeInutilizacao
    ''' <summary>
    ''' UF is an Integer, not MyEnum.C_UF.
    ''' </summary>
    Function Inutilizar(PastaDestino As String, _
                        UF As Integer, _
                        Cnpj As String, _
                        Ano As String, _
                        Modelo As String, _
                        Serie As String, _
                        NumeroInicial As String, _
                        NumeroFinal As String, _
                        Justificativa As String, _
                        Ambiente As MyEnum.TP_Ambiente, _
                        TpCertificado As NFe_GalbeVan.TipoCertificado, _
                        ArquivoCertificado_A1 As String, _
                        SenhaCertificado_A1 As String, _
                        NomeCertificado_A3 As String, _
                        Contigencia As Boolean, IdLiberacao As String) As Boolean

    ''' <summary>
    ''' These are the same four properties INFCeConsultaLote declares, so code can read both
    ''' interfaces' outcomes the same way.
    ''' </summary>
    Property Cstat As String
    Property MsgRetorno As String
    Property strAmbiente As String
    Property MsgErro As String
End Interface
