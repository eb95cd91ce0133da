''' <summary>
''' Declares a send call whose payload is named by the file path ArquivoLote. It also takes the UF,
''' environment, certificate data, a contingency flag and CodigoLiberacao, and returns a Boolean.
''' Nrecibo and the status texts are read from the properties afterwards.
''' </summary>
Public Interface INfeEnvia

    ''' <summary>
    ''' The A1 certificate parameter here is named Certificado_A1, not ArquivoCertificado_A1 as in
    ''' the other interfaces.
    ''' </summary>
    Function EnviaLote(ByVal UF As MyEnum.C_UF, _
                       ByVal Ambiente As MyEnum.TP_Ambiente, _
                       ByVal TpCertificado As TipoCertificado, _
                       ByVal Certificado_A1 As String, _
                       ByVal SenhaCertificado_A1 As String, _
                       ByVal NomeCertificado_A3 As String, _
                       ByVal ArquivoLote As String, _
                       ByVal Contigencia As Boolean, _
                       ByVal CodigoLiberacao As String) As Boolean

    Property Cstat() As String
    Property MsgRetorno() As String
    Property MsgErro() As String

    Property strAmbiente() As String
    Property Nrecibo() As String

End Interface

''' <summary>
''' INfeEnvia2 keeps the same EnviaLote signature and adds dhRecbto. The two interfaces share no
''' base type.
''' </summary>
Public Interface INfeEnvia2

    Function EnviaLote(ByVal UF As MyEnum.C_UF, _
                       ByVal Ambiente As MyEnum.TP_Ambiente, _
                       ByVal TpCertificado As TipoCertificado, _
                       ByVal Certificado_A1 As String, _
                       ByVal SenhaCertificado_A1 As String, _
                       ByVal NomeCertificado_A3 As String, _
                       ByVal ArquivoLote As String, _
                       ByVal Contigencia As Boolean, _
                       ByVal CodigoLiberacao As String) As Boolean

    Property Cstat() As String
    Property MsgRetorno() As String
    Property MsgErro() As String

    Property strAmbiente() As String
    Property Nrecibo() As String
    Property dhRecbto As String

End Interface
