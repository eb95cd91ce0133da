''' <summary>
''' Declares three interfaces with identical member lists. Each has an Inutilizar call that takes a
''' destination folder, Cnpj, Ano, Modelo, Serie, the range NumeroInicial to NumeroFinal, a
''' justification, the environment, certificate data, a contingency flag and IdLiberacao, and
''' returns a Boolean. Each also has four read-write String result properties. The year, model,
''' series and range bounds are all Strings, so the interface enforces no numeric form or ordering
''' on them.
''' </summary>
Public Interface INfeInutilizacao
    ''' <summary>
    ''' UF is an Integer here rather than the MyEnum.C_UF taken by the other service interfaces, so
    ''' any integer compiles, including values outside that enum.
    ''' </summary>
    Function Inutilizar(ByVal PastaDestino As String, _
                        ByVal UF As Integer, _
                        ByVal Cnpj As String, _
                        ByVal Ano As String, _
                        ByVal Modelo As String, _
                        ByVal Serie As String, _
                        ByVal NumeroInicial As String, _
                        ByVal NumeroFinal As String, _
                        ByVal Justificativa As String, _
                        ByVal Ambiente As MyEnum.TP_Ambiente, _
                        ByVal TpCertificado As TipoCertificado, _
                        ByVal ArquivoCertificado_A1 As String, _
                        ByVal SenhaCertificado_A1 As String, _
                        ByVal NomeCertificado_A3 As String, _
                        ByVal Contigencia As Boolean, _
                        ByVal IdLiberacao As String) As Boolean

    ''' <summary>
    ''' All four result properties are read-write, so an implementing class must supply both a
    ''' getter and a setter for each.
    ''' </summary>
    Property Cstat() As String
    Property MsgRetorno() As String
    Property strAmbiente() As String
    Property MsgErro() As String
End Interface

''' <summary>
''' Declares the same members as INfeInutilizacao but inherits nothing from it, so a cast between
''' them fails unless the object's class implements both.
''' </summary>
Public Interface INfeInutilizacao2
    Function Inutilizar(ByVal PastaDestino As String, _
                        ByVal UF As Integer, _
                        ByVal Cnpj As String, _
                        ByVal Ano As String, _
                        ByVal Modelo As String, _
                        ByVal Serie As String, _
                        ByVal NumeroInicial As String, _
                        ByVal NumeroFinal As String, _
                        ByVal Justificativa As String, _
                        ByVal Ambiente As MyEnum.TP_Ambiente, _
                        ByVal TpCertificado As TipoCertificado, _
                        ByVal ArquivoCertificado_A1 As String, _
                        ByVal SenhaCertificado_A1 As String, _
                        ByVal NomeCertificado_A3 As String, _
                        ByVal Contigencia As Boolean, _
                        ByVal IdLiberacao As String) As Boolean

    Property Cstat() As String
    Property MsgRetorno() As String
    Property strAmbiente() As String
    Property MsgErro() As String
End Interface

''' <summary>
''' A third, unrelated copy of the same member list. Which of the three an object satisfies depends
''' only on what its class names in Implements.
''' </summary>
Public Interface INfeInutilizacao3
    Function Inutilizar(ByVal PastaDestino As String, _
                        ByVal UF As Integer, _
                        ByVal Cnpj As String, _
                        ByVal Ano As String, _
                        ByVal Modelo As String, _
                        ByVal Serie As String, _
                        ByVal NumeroInicial As String, _
                        ByVal NumeroFinal As String, _
                        ByVal Justificativa As String, _
                        ByVal Ambiente As MyEnum.TP_Ambiente, _
                        ByVal TpCertificado As TipoCertificado, _
                        ByVal ArquivoCertificado_A1 As String, _
                        ByVal SenhaCertificado_A1 As String, _
                        ByVal NomeCertificado_A3 As String, _
                        ByVal Contigencia As Boolean, _
                        ByVal IdLiberacao As String) As Boolean

    Property Cstat() As String
    Property MsgRetorno() As String
    Property strAmbiente() As String
    Property MsgErro() As String
End Interface
