''' <summary>
''' Declares a query by document that takes a UF, a T_DOC kind with its number and certificate data,
''' and returns a Boolean. The fields found and the status texts are exposed as read-write
''' properties.
''' </summary>
Public Interface INfeConsultaCadastro2
    ''' <summary>
    ''' Returns the concrete WS_NfeConsultaCadastro2 class rather than this interface, which ties
    ''' callers to that type.
    ''' </summary>
    Function FromXmlString(ByVal xml As String) As WS_NfeConsultaCadastro2
    Function ConsultaCadastro(ByVal cUF As MyEnum.C_UF, _
                              ByVal TipoDoc As T_DOC, _
                              ByVal NumeroDoc As String, _
                              ByVal TpCertificado As TipoCertificado, _
                              ByVal ArquivoCertificado_A1 As String, _
                              ByVal SenhaCertificado_A1 As String, _
                              ByVal NomeCertificado_A3 As String) As Boolean

    Property IE As String
    Property CNPJ As String
    Property UF As String
    Property cSit As String
    Property indCredNFe As String
    Property indCredCTe As String
    Property xNome As String
    Property xFant As String
    Property xRegApur As String
    Property CNAE As String
    Property dIniAtiv As String
    Property dUltSit As String
    Property xLgr As String
    Property nro As String
    Property xCpl As String
    Property xBairro As String
    Property cMun As String
    Property xMun As String
    Property CEP As String
    Property MsgErro As String
    Property MsgRetorno As String
    Property Cstat As String
    Property xMotivo As String
    ''' <summary>
    ''' Log is the only Boolean property; every other property here is a String.
    ''' </summary>
    Property Log As Boolean

End Interface
