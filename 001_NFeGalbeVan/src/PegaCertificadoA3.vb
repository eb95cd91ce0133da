' Lets the user pick a certificate from the current user's personal store through the standard
' selection dialog and returns its subject distinguished name. Before the dialog opens, the list
' is narrowed to certificates valid now that carry the digital-signature key usage. Cancelling
' shows a critical message box and returns an empty string.
Option Strict Off
Option Explicit On
Imports System.Security.Cryptography.X509Certificates
<System.Runtime.InteropServices.ClassInterface(
    System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class PegaCertificadoA3 : Implements IPegaCertificadoA3

    Public Function CarregaNome() As String Implements IPegaCertificadoA3.CarregaNome
        Dim Cert As New X509Certificate2

        Dim st As New X509Store("MY", StoreLocation.CurrentUser)
        ' OpenExistingOnly makes Open fail rather than create the store if it does not exist.
        st.Open(OpenFlags.OpenExistingOnly)
        'guarda os certificados(childs) q estao no repositorio.
        Dim Certificados As X509Certificate2Collection = st.Certificates
        'filtrando pela validade
        Certificados = Certificados.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
        '   filtra pelo uso do certificado
        Dim CertsAssinatura As X509Certificate2Collection = Certificados.Find(X509FindType.FindByKeyUsage, _
                        X509KeyUsageFlags.DigitalSignature, False)


        'abre tela para o usuário escolher o certificado.
        Dim CertsEscolhidos As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(CertsAssinatura, "Certificado(s) Digital(is) disponível(is)", _
                                                            "Selecione o Certificado Digital", X509SelectionFlag.SingleSelection)

        If CertsEscolhidos.Count = 0 Then
            Cert.Reset()
            MsgBox("Nenhum Certificado foi escolhido", MsgBoxStyle.Critical, "Certificados")
            CarregaNome = ""
            Exit Function

        End If

        'extrai certificado selecionado.
        Cert = CertsEscolhidos(0)

        ' Ws_nfeEnvia_Lote3G.EnviaLote looks up a certificate by exactly this subject string when
        ' it is given a name.
        CarregaNome = Cert.Subject.ToString

    End Function


End Class
