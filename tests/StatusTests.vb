Imports System.Security.Cryptography.X509Certificates
Imports NFe_GalbeVan

''' <summary>
''' The service-status jobs through the stand-in, the certificate errors they check before any
''' call, and the certificate check.
''' </summary>
<Collection("Ambiente")>
Public Class StatusTests
    Private ReadOnly amb As Ambiente
    ''' <summary>
    ''' Every status call here asks for the homologation environment.
    ''' </summary>
    Private Const Hom As MyEnum.TP_Ambiente = MyEnum.TP_Ambiente.Homologacao

    Public Sub New(ByVal amb As Ambiente)
        Me.amb = amb
    End Sub

    ''' <summary>The result properties every status job fills from the stand-in's retConsStatServ.</summary>
    Private Sub ConfereStatus(ByVal UF As MyEnum.C_UF, ByVal Cstat As String, ByVal MsgRetorno As String, ByVal strAmbiente As String, ByVal codUF As String, ByVal tMed As String, ByVal dhRecbto As String, ByVal Vencimento As String)
        ' Takes plain values rather than the job, so one helper serves types that share no
        ' interface. codUF must be the enum's numeric value as text. dhRecbto must read as two
        ' digits, two digits and four digits separated by slashes, followed by the time with
        ' seconds. The expiry must match GetExpirationDateString, which formats in the local
        ' culture and time zone.
        Assert.Equal("107", Cstat)
        Assert.Equal("Servico em Operacao", MsgRetorno)
        Assert.Equal("2", strAmbiente)
        Assert.Equal(CInt(UF).ToString(), codUF)
        Assert.Equal("1", tMed)
        Assert.Matches("^\d{2}/\d{2}/\d{4} \d{2}:\d{2}:\d{2}$", dhRecbto)
        Assert.Equal(New X509Certificate2(amb.CertificadoA1, Ambiente.SenhaA1).GetExpirationDateString(), Vencimento)
    End Sub

    <Fact>
    Public Sub StatusServico1G_PE()
        ' Through the 1G interface the test checks only the status code, message, environment and
        ' expiry, not the fields ConfereStatus also reads.
        Dim s As INfeStatus = New WS_NfeStatus
        Assert.True(s.StatusServico(MyEnum.C_UF.PE, Hom, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, True), s.MsgErro)
        Assert.Equal("107", s.Cstat)
        Assert.Equal("Servico em Operacao", s.MsgRetorno)
        Assert.Equal("2", s.strAmbiente)
        Assert.Equal(New X509Certificate2(amb.CertificadoA1, Ambiente.SenhaA1).GetExpirationDateString(), s.Vencimento_Certificado)
    End Sub

    <Fact>
    Public Sub StatusServico2G_EmContingencia()
        Dim s As NFeStatus.INfeStatus2 = New NFeStatus.WS_NfeStatus2G
        ' This call passes True and False for the two trailing flags, where the other status tests
        ' pass False and True, and the result must be the same.
        Assert.True(s.StatusServico(MyEnum.C_UF.SP, Hom, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", True, False), s.MsgErro)
        ConfereStatus(MyEnum.C_UF.SP, s.Cstat, s.MsgRetorno, s.strAmbiente, s.codUF, s.tMed, s.dhRecbto, s.Vencimento_Certificado)
    End Sub

    <Fact>
    Public Sub StatusServico3G_BA()
        Dim s As New NFeStatus3G.WS_NfeStatus3G
        Assert.True(s.StatusServico(MyEnum.C_UF.BA, Hom, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, True), s.MsgErro)
        ConfereStatus(MyEnum.C_UF.BA, s.Cstat, s.MsgRetorno, s.strAmbiente, s.codUF, s.tMed, s.dhRecbto, s.Vencimento_Certificado)
    End Sub

    <Fact>
    Public Sub StatusServico4G_SVRS()
        Dim s As New NFeStatus4G.WS_NfeStatus4G
        Assert.True(s.StatusServico(MyEnum.C_UF.RJ_SVRS, Hom, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, True), s.MsgErro)
        ' For RJ_SVRS, codUF must be CInt of that enum member, not another state's code.
        ConfereStatus(MyEnum.C_UF.RJ_SVRS, s.Cstat, s.MsgRetorno, s.strAmbiente, s.codUF, s.tMed, s.dhRecbto, s.Vencimento_Certificado)
    End Sub

    <Fact>
    Public Sub NfceStatus3G_MT()
        Dim s As New WS_NfceStatus3G
        Assert.True(s.StatusServico(MyEnum.C_UF.MT, Hom, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, True), s.MsgErro)
        ConfereStatus(MyEnum.C_UF.MT, s.Cstat, s.MsgRetorno, s.strAmbiente, s.codUF, s.tMed, s.dhRecbto, s.Vencimento_Certificado)
        ' The offset must be a sign, two-digit hours, a colon and two-digit minutes, for example
        ' -03:00.
        Assert.Matches("^[+-]\d{2}:\d{2}$", s.UTC)
    End Sub

    <Fact>
    Public Sub NfceStatus4G_PR()
        Dim s As New WS_NfceStatus4G
        Assert.True(s.StatusServico(MyEnum.C_UF.PR, Hom, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, True), s.MsgErro)
        ConfereStatus(MyEnum.C_UF.PR, s.Cstat, s.MsgRetorno, s.strAmbiente, s.codUF, s.tMed, s.dhRecbto, s.Vencimento_Certificado)
        Assert.Matches("^[+-]\d{2}:\d{2}$", s.UTC)
    End Sub

    <Fact>
    Public Sub CertificadoRecusadoAntesDaChamada()
        ' The path sits under the fixture folder and is never created.
        Dim inexistente As String = Path.Combine(amb.Pasta, "nao-existe.pfx")
        Dim s2 As NFeStatus.INfeStatus2 = New NFeStatus.WS_NfeStatus2G
        Assert.False(s2.StatusServico(MyEnum.C_UF.SP, Hom, TipoCertificado.A1, inexistente, Ambiente.SenhaA1, "", False, True))
        ' The message must carry the full path in parentheses.
        Assert.Equal("Arquivo de Certificado não Encontrado (" & inexistente & ")", s2.MsgErro)

        Dim sc3 As New WS_NfceStatus3G
        ' With a wrong password only a non-empty message is required. Vencimento_Certificado stays
        ' Nothing, so no expiry is reported when the file cannot be opened.
        Assert.False(sc3.StatusServico(MyEnum.C_UF.SP, Hom, TipoCertificado.A1, amb.CertificadoA1, "errada", "", False, True))
        Assert.False(String.IsNullOrEmpty(sc3.MsgErro))
        Assert.Null(sc3.Vencimento_Certificado)

        Dim s3 As New NFeStatus3G.WS_NfeStatus3G
        Assert.False(s3.StatusServico(MyEnum.C_UF.SP, Hom, TipoCertificado.A1, amb.CertificadoVencido, Ambiente.SenhaA1, "", False, True))
        ' An expired A1 is refused before any call, and the message starts with this prefix.
        Assert.StartsWith("O seu Certificado Expirou em ", s3.MsgErro)
        Assert.Null(s3.Vencimento_Certificado)

        ' Mono keeps no CurrentUser MY store until one is opened for writing.
        Using store As New X509Store("MY", StoreLocation.CurrentUser)
            store.Open(OpenFlags.ReadWrite)
        End Using
        Dim s4 As New NFeStatus4G.WS_NfeStatus4G
        ' An A3 lookup takes an empty path and password and uses the subject name alone. No
        ' certificate in the store has "CN=NINGUEM", and the message must name it.
        Assert.False(s4.StatusServico(MyEnum.C_UF.SP, Hom, TipoCertificado.A3, "", "", "CN=NINGUEM", False, True))
        Assert.Contains("CN=NINGUEM", s4.MsgErro)
        Assert.EndsWith("É Inválido", s4.MsgErro)
    End Sub

    ''' <summary>An A3 certificate out of its validity is not among those the status jobs look up by name.</summary>
    <Fact>
    Public Sub StatusA3_RecusaCertificadoVencido()
        ' ComCertificadosA3 runs the lambda and is given the expired certificate. Each of the five
        ' status jobs asks for it by subject and must refuse.
        amb.ComCertificadosA3(
        Sub()
            Dim s1 As INfeStatus = New WS_NfeStatus
            Dim s2 As NFeStatus.INfeStatus2 = New NFeStatus.WS_NfeStatus2G
            Dim s3 As New NFeStatus3G.WS_NfeStatus3G
            Dim sc3 As New WS_NfceStatus3G
            Dim s4 As New NFeStatus4G.WS_NfeStatus4G
            Assert.False(s1.StatusServico(MyEnum.C_UF.SP, Hom, TipoCertificado.A3, "", "", Ambiente.SujeitoVencido, False, False))
            Assert.False(s2.StatusServico(MyEnum.C_UF.SP, Hom, TipoCertificado.A3, "", "", Ambiente.SujeitoVencido, False, False))
            Assert.False(s3.StatusServico(MyEnum.C_UF.SP, Hom, TipoCertificado.A3, "", "", Ambiente.SujeitoVencido, False, False))
            Assert.False(sc3.StatusServico(MyEnum.C_UF.SP, Hom, TipoCertificado.A3, "", "", Ambiente.SujeitoVencido, False, False))
            Assert.False(s4.StatusServico(MyEnum.C_UF.SP, Hom, TipoCertificado.A3, "", "", Ambiente.SujeitoVencido, False, False))
            For Each MsgErro As String In {s1.MsgErro, s2.MsgErro, s3.MsgErro, sc3.MsgErro, s4.MsgErro}
                Assert.EndsWith("É Inválido", MsgErro)
            Next
        End Sub, amb.CertificadoVencido)
    End Sub

    <Fact>
    Public Sub ValidadeCertificado_DaOVencimentoERecusaVencido()
        Dim v As New ValidadeCertificado.ValidadeCertificado
        ' Vencimento_Certificado must convert through CDate to exactly the certificate's NotAfter,
        ' time included.
        Assert.True(v.Verificar(TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, ""), v.MsgErro)
        Dim esperado As Date = New X509Certificate2(amb.CertificadoA1, Ambiente.SenhaA1).NotAfter
        Assert.Equal(esperado, CDate(v.Vencimento_Certificado))

        Dim vencido As New ValidadeCertificado.ValidadeCertificado
        ' An expired A1 gets the same prefix as in the status jobs, and no expiry is reported.
        Assert.False(vencido.Verificar(TipoCertificado.A1, amb.CertificadoVencido, Ambiente.SenhaA1, ""))
        Assert.StartsWith("O seu Certificado Expirou em ", vencido.MsgErro)
        Assert.Null(vencido.Vencimento_Certificado)
    End Sub

End Class
