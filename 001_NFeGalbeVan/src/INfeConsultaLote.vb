''' <summary>
''' Declares a query keyed by Nrecibo that returns a Boolean and leaves its status texts in Cstat,
''' MsgRetorno, strAmbiente and MsgErro.
''' </summary>
Public Interface INfeConsultaLote

    Function Consulta(ByVal UF As MyEnum.C_UF, ByVal Nrecibo As String, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean) As Boolean

    Property Cstat() As String
    Property MsgRetorno() As String
    Property strAmbiente() As String
    Property MsgErro() As String

End Interface

''' <summary>
''' Has exactly the same members as INfeConsultaLote but is a separate type, so neither can stand in
''' for the other.
''' </summary>
Public Interface INfeConsultaLote2

    Function Consulta(ByVal UF As MyEnum.C_UF, ByVal Nrecibo As String, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean) As Boolean

    Property Cstat() As String
    Property MsgRetorno() As String
    Property strAmbiente() As String
    Property MsgErro() As String

End Interface
