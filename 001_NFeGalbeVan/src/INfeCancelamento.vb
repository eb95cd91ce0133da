''' <summary>
''' Declares a single Cancelar call that receives all its inputs as arguments and returns a Boolean.
''' The inputs are the UF, a destination folder, the environment, ChaveNFe, NAutorizacao, a
''' justification, the certificate as an A1 file and password or an A3 name beside TpCertificado, a
''' contingency flag and IdLiberacao. Outcome texts are read afterwards from the four read-write
''' String properties.
''' </summary>
Public Interface INfeCancelamento
    Function Cancelar(ByVal UF As MyEnum.C_UF, _
                      ByVal PastaDestino As String, _
                      ByVal Ambiente As MyEnum.TP_Ambiente, _
                      ByVal ChaveNFe As String, _
                      ByVal NAutorizacao As String, _
                      ByVal Justificativa As String, _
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
''' INfeCancelamento2 repeats the same Cancelar signature and adds Motivo. It does not inherit
''' INfeCancelamento, so an object serves as both only if its class implements each one.
''' </summary>
Public Interface INfeCancelamento2
    Function Cancelar(ByVal UF As MyEnum.C_UF, _
                      ByVal PastaDestino As String, _
                      ByVal Ambiente As MyEnum.TP_Ambiente, _
                      ByVal ChaveNFe As String, _
                      ByVal NAutorizacao As String, _
                      ByVal Justificativa As String, _
                      ByVal TpCertificado As TipoCertificado, _
                      ByVal ArquivoCertificado_A1 As String, _
                      ByVal SenhaCertificado_A1 As String, _
                      ByVal NomeCertificado_A3 As String, _
                      ByVal Contigencia As Boolean, _
                      ByVal IdLiberacao As String) As Boolean

    Property Cstat() As String
    Property MsgRetorno() As String
    Property strAmbiente() As String
    Property Motivo As String
    Property MsgErro() As String


End Interface
