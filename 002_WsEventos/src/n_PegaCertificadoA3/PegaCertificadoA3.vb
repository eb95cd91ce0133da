Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices
Imports System.Web.Services

Namespace n_PegaCertificadoA3
<ClassInterface(ClassInterfaceType.None)> _
Public Class PegaCertificadoA3
    Implements IPegaCertificadoA3


    ''' <summary>
    ''' Opens the current user's personal store, keeps certificates valid right now that allow
    ''' digital signing, and lets the user pick one; returns its Subject, or an empty string after a
    ''' message box when nothing is chosen.
    ''' </summary>
    Public Function CarregaNome() As String Implements IPegaCertificadoA3.CarregaNome
        Dim Certificados, CertificadosValidos As X509Certificate2Collection
        Dim CertificadosAssinatura, CertificadosSelecionados As X509Certificate2Collection
        Dim AssinaturaDigital As New X509Certificate2
        Dim store As X509Store = New X509Store("MY", StoreLocation.CurrentUser)
        ' OpenExistingOnly makes Open throw rather than create the store if it is absent.
        store.Open(OpenFlags.OpenExistingOnly)

        Certificados = store.Certificates
        ' Passing False for validOnly filters by date alone, without chain checks.
        CertificadosValidos = Certificados.Find(X509FindType.FindByTimeValid, DateTime.Now(), False)
        CertificadosAssinatura = CertificadosValidos.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
        CertificadosSelecionados = X509Certificate2UI.SelectFromCollection(CertificadosAssinatura, "Certificado(s) Digital(is) disponível(is)", _
                                    "Selecione o Certificado Digital para uso no Mycommerce" & vbCrLf & _
                                    "                                                                                Fornecedor Exemplo (00) 5555-0100", X509SelectionFlag.SingleSelection)

        ' Cancelling the dialog also lands here, since it then returns an empty collection.
        If CertificadosSelecionados.Count = 0 Then
            AssinaturaDigital.Reset()
            MsgBox("Nenhum Certificado foi escolhido", vbCritical, "Certificados")
            Return ""
        Else
            AssinaturaDigital = CertificadosSelecionados.Item(0)
            Return AssinaturaDigital.Subject
        End If
    End Function

End Class
End Namespace
