Imports System.Linq
Imports System.Net
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Shared fixture: a folder of its own, the A1 test certificate, made with openssl in the
''' PKCS#12 form that Mono reads, valid for years, and the tax-authority stand-in
''' (stubs/SefazStandIn) that the jobs reach through the proxy setting.
''' </summary>
Public Class Ambiente
    Implements IDisposable

    Public Const SenhaA1 As String = "1234"
    Public ReadOnly Pasta As String
    Public ReadOnly CertificadoA1 As String
    ''' <summary>An A1 file of subject SujeitoVencido whose validity ended a day ago.</summary>
    Public ReadOnly CertificadoVencido As String
    Public Const SujeitoVencido As String = "CN=EMPRESA VENCIDA"
    Private ReadOnly StandIn As New SefazStandIn.Servidor

    Public Sub New()
        Pasta = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "nfe-testes-" & Guid.NewGuid().ToString("N"))).FullName
        CertificadoA1 = Path.Combine(Pasta, "a1.pfx")
        Openssl("req -x509 -newkey rsa:2048 -nodes -keyout a1.key -out a1.crt -days 3650 -subj ""/C=BR/O=ICP-Brasil/CN=EMPRESA TESTE:11222333000181"" -addext keyUsage=digitalSignature")
        Openssl("pkcs12 -export -in a1.crt -inkey a1.key -out a1.pfx -passout pass:" & SenhaA1 & " -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
        CertificadoVencido = Path.Combine(Pasta, "vencido.pfx")
        File.WriteAllText(Path.Combine(Pasta, "vencido.ext"), "keyUsage=digitalSignature")
        Openssl("req -new -newkey rsa:2048 -nodes -keyout vencido.key -out vencido.csr -subj ""/CN=EMPRESA VENCIDA""")
        Openssl("x509 -req -in vencido.csr -signkey vencido.key -out vencido.crt -days -1 -extfile vencido.ext")
        Openssl("pkcs12 -export -in vencido.crt -inkey vencido.key -out vencido.pfx -passout pass:" & SenhaA1 & " -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1")
        ' The fixture, not the libraries, sends every request to the stand-in and accepts its
        ' self-signed certificate.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & StandIn.Start(0))
        ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) True
    End Sub

    Public Sub Openssl(ByVal Argumentos As String)
        SefazStandIn.Servidor.Openssl(Pasta, Argumentos)
    End Sub

    ''' <summary>A new empty folder for one test.</summary>
    Public Function NovaPasta() As String
        Return Directory.CreateDirectory(Path.Combine(Pasta, Guid.NewGuid().ToString("N"))).FullName
    End Function

    ''' <summary>
    ''' Runs Acao with the certificates of these A1 files in the user's MY store, where the jobs look
    ''' up A3 certificates, and takes them out again.
    ''' </summary>
    Public Sub ComCertificadosA3(ByVal Acao As Action, ByVal ParamArray Arquivos As String())
        Dim certs = Arquivos.Select(Function(f) New X509Certificate2(f, SenhaA1)).ToList()
        Using store As New X509Store("MY", StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadWrite)
            certs.ForEach(AddressOf store.Add)
            Try
                Acao()
            Finally
                certs.ForEach(AddressOf store.Remove)
            End Try
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StandIn.Stop()
        WebRequest.DefaultWebProxy = Nothing
        ServicePointManager.ServerCertificateValidationCallback = Nothing
        Directory.Delete(Pasta, True)
    End Sub
End Class

<CollectionDefinition("Ambiente")>
Public Class AmbienteColecao
    Implements ICollectionFixture(Of Ambiente)
End Class
