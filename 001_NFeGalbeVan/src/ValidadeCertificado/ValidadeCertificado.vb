Imports System.Security.Cryptography.X509Certificates

Namespace ValidadeCertificado

''' <summary>
''' Checks the A1 file or the A3 certificate (by subject name) before use: an expired one is
''' refused, and Vencimento_Certificado gives the expiry date of a valid one.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class ValidadeCertificado
    Implements IValidadeCertificado

    Private mvarMsgErro As String
    Private mvarVencimento_Certificado As String

    Public Property MsgErro() As String Implements IValidadeCertificado.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(value As String)
            mvarMsgErro = value
        End Set
    End Property

    Public Property Vencimento_Certificado() As String Implements IValidadeCertificado.Vencimento_Certificado
        Get
            Vencimento_Certificado = mvarVencimento_Certificado
        End Get
        Set(value As String)
            mvarVencimento_Certificado = value
        End Set
    End Property

    ''' <summary>
    ''' True with Vencimento_Certificado set when the certificate loads and has not expired; False
    ''' with MsgErro set otherwise.
    ''' </summary>
    Public Function Verificar(ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String) As Boolean Implements IValidadeCertificado.Verificar
        Dim Certificado As X509Certificate2 = CertificadoDigitalNFe.GetCertificadoDigital(TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, True, MsgErro)
        If Certificado Is Nothing Then
            Return False
        End If
        Vencimento_Certificado = Certificado.GetExpirationDateString()
        Return True
    End Function

End Class

End Namespace
