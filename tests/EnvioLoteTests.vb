Imports NFe_GalbeVan

''' <summary>
''' Signing, batch sending and DPEC of part 001. Each refuses a wrong release code before any
''' certificate or network work, so the tests stop at that refusal and check what comes before it.
''' </summary>
<Collection("Ambiente")>
Public Class EnvioLoteTests
    ''' <summary>
    ''' Used both as the emitter's CNPJ in the batch and inside the inutilization request, so the
    ''' jobs have a CNPJ to read before their release check.
    ''' </summary>
    Private Const CNPJ As String = "11222333000181"
    ''' <summary>
    ''' Exact text every job in this class gives when the release code "123" is refused; unlike the
    ''' event jobs' message it names no CNPJ.
    ''' </summary>
    Private Const Recusa As String = "Código de Liberação Inválido"
    Private ReadOnly amb As Ambiente

    Public Sub New(ByVal amb As Ambiente)
        Me.amb = amb
    End Sub

    ''' <summary>
    ''' Writes the content into a folder from amb.NovaPasta and returns the full path, which is what
    ''' the jobs take as input.
    ''' </summary>
    Private Function Arquivo(ByVal nome As String, ByVal conteudo As String) As String
        Dim caminho As String = Path.Combine(amb.NovaPasta(), nome)
        File.WriteAllText(caminho, conteudo)
        Return caminho
    End Function

    ''' <summary>
    ''' Minimal 4.00 enviNFe with one NFe: ide, then the emitter fragment as given, then dest.
    ''' Passing an empty fragment leaves no emit at all.
    ''' </summary>
    Private Shared Function Lote(ByVal emitente As String) As String
        Return "<enviNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00""><idLote>1</idLote><indSinc>1</indSinc>" &
               "<NFe><infNFe Id=""NFe35240111222333000181550010000001231000001234"" versao=""4.00""><ide><cUF>35</cUF></ide>" &
               emitente & "<dest><CNPJ>99888777000166</CNPJ></dest></infNFe></NFe></enviNFe>"
    End Function

    <Fact>
    Public Sub Assinar_CertificadoAusenteECodigoErradoNaoAssinam()
        Dim conteudo As String = "<inutNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00""><infInut Id=""ID3524" & CNPJ &
                                 "550010000000010000000020""><CNPJ>" & CNPJ & "</CNPJ></infInut></inutNFe>"
        Dim xml As String = Arquivo("nfeInut.xml", conteudo)
        Dim ass As IAssina = New NF_Eletronica()

        ' The error must echo this exact path, so the assertion below rebuilds the message from
        ' the same value.
        Dim ausente As String = Path.Combine(amb.Pasta, "nao-existe.pfx")
        Assert.False(ass.Assinar(xml, TipoUri.infInut, TipoCertificado.A1, ausente, Ambiente.SenhaA1, "", "123"))
        Assert.Equal("Arquivo de Certificado não Encontrado (" & ausente & ")", ass.MsgErro)

        ' With the real certificate the call reaches the release-code check; the file read back
        ' afterwards must equal the original content, so no signature was written.
        Assert.False(ass.Assinar(xml, TipoUri.infInut, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", "123"))
        Assert.Equal(Recusa, ass.MsgErro)
        Assert.Equal(conteudo, File.ReadAllText(xml))
    End Sub

    ''' <summary>
    ''' The emitter's CNPJ is read from the window after the first emit: a batch that has it gets
    ''' the refusal, one without emit fails before the check.
    ''' </summary>
    <Theory>
    <InlineData("Ws_nfeEnvia_Lote")>
    <InlineData("Ws_nfeEnvia_Lote2G")>
    <InlineData("Ws_nfeEnvia_Lote3G")>
    <InlineData("Ws_NFeEnvia_Lote4G")>
    <InlineData("Ws_NFCeEnvia_Lote")>
    <InlineData("Ws_NFCeEnvia_Lote4G")>
    Public Sub EnviaLote_LeOEmitenteERecusaCodigoErrado(ByVal Classe As String)
        ' The class is found by name in the assembly of NF_Eletronica, so each InlineData string
        ' must match a type in the NFe_GalbeVan namespace; late binding on Object lets one body
        ' call EnviaLote on all six.
        Dim ws As Object = Activator.CreateInstance(GetType(NF_Eletronica).Assembly.GetType("NFe_GalbeVan." & Classe))

        Dim comEmit As String = Arquivo("lote.xml", Lote("<emit><CNPJ>" & CNPJ & "</CNPJ><xNome>EMPRESA TESTE</xNome></emit>"))
        ' Late-bound calls return Object, hence CBool and CStr around the results.
        Assert.False(CBool(ws.EnviaLote(MyEnum.C_UF.SP, MyEnum.TP_Ambiente.Homologacao, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", comEmit, False, "123")))
        Assert.Equal(Recusa, CStr(ws.MsgErro))

        ' Cleared so the next assertions see only the message left by the batch without emit.
        ws.MsgErro = ""
        Dim semEmit As String = Arquivo("lote.xml", Lote(""))
        Assert.False(CBool(ws.EnviaLote(MyEnum.C_UF.SP, MyEnum.TP_Ambiente.Homologacao, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", semEmit, False, "123")))
        Assert.NotEqual("", CStr(ws.MsgErro))
        Assert.DoesNotContain(Recusa, CStr(ws.MsgErro))
    End Sub

    <Fact>
    Public Sub EnviaDpec_LeOCnpjDeIdeDecERecusaCodigoErrado()
        Dim ws As IDpecEnvia = New Ws_Dpec_Envia()
        ' The DPEC's CNPJ sits in ideDec; with it present the job reaches the code check and
        ' refuses.
        Dim dpec As String = "<envDPEC xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.01""><infDPEC Id=""DPEC" & CNPJ & """>" &
                             "<ideDec><cUF>35</cUF><tpAmb>2</tpAmb><verProc>1.0</verProc><CNPJ>" & CNPJ & "</CNPJ><IE>123456789</IE></ideDec></infDPEC></envDPEC>"

        Assert.False(ws.EnviaDpec(MyEnum.C_UF.SP, MyEnum.TP_Ambiente.Homologacao, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", Arquivo("dpec.xml", dpec), "123"))
        Assert.Equal(Recusa, ws.MsgErro)

        ws.MsgErro = ""
        ' Renaming both ideDec tags to resNFe keeps the XML well formed but moves the CNPJ out of
        ' where the job reads it, so it must fail with another message.
        Dim semIdeDec As String = Arquivo("dpec.xml", dpec.Replace("ideDec", "resNFe"))
        Assert.False(ws.EnviaDpec(MyEnum.C_UF.SP, MyEnum.TP_Ambiente.Homologacao, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", semIdeDec, "123"))
        Assert.NotEqual("", ws.MsgErro)
        Assert.DoesNotContain(Recusa, ws.MsgErro)
    End Sub

    <Fact>
    Public Sub GetEnderecoWsNFCe_SvrsNaPastaWsEmAmbosOsAmbientes()
        ' Pure table lookups with no certificate or network; SC_SVRS in production maps to the
        ' SVRS NFC-e host under its ws folder.
        Assert.Equal("https://nfce.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao4.asmx",
                     EnderecoWSNFCe.GetEnderecoWsNFCe(MyEnum.TpServico.TpNFeAutorizacao, MyEnum.TP_Ambiente.Producao, MyEnum.C_UF.SC_SVRS, False))
        Assert.Equal("https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx",
                     EnderecoWSNFCe.GetEnderecoWsNFCe(MyEnum.TpServico.TpRecepcaoEvento, MyEnum.TP_Ambiente.Homologacao, MyEnum.C_UF.BA, False))
        ' BA's contingency is SVC-RS: its events still go to the event service.
        Assert.Equal("https://nfce-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento4.asmx",
                     EnderecoWSNFCe.GetEnderecoWsNFCe(MyEnum.TpServico.TpRecepcaoEvento, MyEnum.TP_Ambiente.Homologacao, MyEnum.C_UF.BA, True))
        ' BA's inutilization in production also resolves to the SVRS NFC-e host.
        Assert.Equal("https://nfce.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao4.asmx",
                     EnderecoWSNFCe.GetEnderecoWsNFCe(MyEnum.TpServico.TpNFeInutilizacao, MyEnum.TP_Ambiente.Producao, MyEnum.C_UF.BA, False))
    End Sub
End Class
