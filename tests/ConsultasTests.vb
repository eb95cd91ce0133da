Imports NFe_GalbeVan
Imports NFe_GalbeVan.MyEnum

''' <summary>
''' The query jobs of part 001 through the stand-in: by access key, by receipt and in the taxpayer
''' registry. Keys end in their modulo-11 check digit; the stand-in refuses a wrong one.
''' </summary>
<Collection("Ambiente")>
Public Class ConsultasTests
    Private ReadOnly Amb As Ambiente
    Private Const ChaveRS As String = "43240511222333000181550010000001231000001234"
    Private Const Homolog As TP_Ambiente = TP_Ambiente.Homologacao

    Public Sub New(ByVal Amb As Ambiente)
        Me.Amb = Amb
    End Sub

    Private Function Chama(ByVal ws As Object, ByVal UF As C_UF, ByVal ChaveOuRecibo As String) As Boolean
        Return ws.Consulta(UF, ChaveOuRecibo, Homolog, TipoCertificado.A1, Amb.CertificadoA1, Ambiente.SenhaA1, "", False)
    End Function

    <Fact>
    Public Sub ConsultaNFe1G_DevolveARespostaDaChave()
        Dim ws As New WS_Consulta_NFE
        Assert.True(Chama(ws, C_UF.RS, ChaveRS), ws.MsgErro)
        Assert.Equal("100", ws.Cstat)
        Assert.Equal("2", ws.strAmbiente)
        Assert.StartsWith("<retConsSitNFe versao=""1.07"" xmlns=""http://www.portalfiscal.inf.br/nfe""><tpAmb>2</tpAmb>", ws.MsgRetorno)
        Assert.Contains("<chNFe>" & ChaveRS & "</chNFe><protNFe versao=""1.07"">", ws.MsgRetorno)
    End Sub

    ''' <summary>
    ''' A key query that finds the NF-e authorised fills the result properties from the reply, each
    ''' job and UF branch through its own service: in 3.10 BA has its SOAP 1.1 NfeConsulta, PR its
    ''' NfeConsulta3 and the others NfeConsulta2. The reply has no event, so the event fields that an
    ''' earlier query on the instance left are emptied.
    ''' </summary>
    <Theory>
    <InlineData(GetType(WS_Consulta_NFe2G), C_UF.SP, "35240511222333000181550010000001231000001232", "2.01")>
    <InlineData(GetType(WS_Consulta_NFe3G), C_UF.BA, "29240511222333000181550010000001231000001235", "3.10")>
    <InlineData(GetType(WS_Consulta_NFe3G), C_UF.PR, "41240511222333000181550010000001231000001230", "3.10")>
    <InlineData(GetType(WS_Consulta_NFe3G), C_UF.MG, "31240511222333000181550010000001231000001233", "3.10")>
    <InlineData(GetType(WS_Consulta_NFe4G), C_UF.MG, "31240511222333000181550010000001231000001233", "4.00")>
    <InlineData(GetType(WS_Consulta_NFCe), C_UF.RS, "43240511222333000181650010000001231000001237", "3.10")>
    <InlineData(GetType(WS_Consulta_NFCe), C_UF.PR, "41240511222333000181650010000001231000001232", "3.10")>
    <InlineData(GetType(WS_Consulta_NFCe4G), C_UF.PR, "41240511222333000181650010000001231000001232", "4.00")>
    Public Sub ConsultaChave_DevolveANotaAutorizada(ByVal Job As Type, ByVal UF As C_UF, ByVal Chave As String, ByVal Versao As String)
        Dim ws As Object = Activator.CreateInstance(Job)
        ws.Evento_Tipo = "110110"
        ws.Evento_Correcao = "Correcao de uma consulta anterior"
        Assert.True(Chama(ws, UF, Chave), ws.MsgErro)
        Assert.Equal("100", ws.Cstat)
        Assert.Equal("2", ws.strAmbiente)
        Assert.Equal("Autorizado o uso da NF-e", ws.Motivo)
        Assert.Equal("", ws.Evento_Tipo)
        Assert.Equal("", ws.Evento_Correcao)
        Assert.StartsWith("<retConsSitNFe versao=""" & Versao & """ xmlns=""http://www.portalfiscal.inf.br/nfe""><tpAmb>2</tpAmb>", ws.MsgRetorno)
        Assert.Matches("<protNFe versao=""" & Versao & """><infProt Id=""ID\d{15}""><tpAmb>2</tpAmb>.*<chNFe>" & Chave & "</chNFe>", ws.MsgRetorno)
        Assert.Equal("", ws.Evento_Retorno)
    End Sub

    ''' <summary>
    ''' A wrong check digit is refused by the service (236, no protocol); a key too short to hold
    ''' the series is refused by the job before it sends anything.
    ''' </summary>
    <Fact>
    Public Sub ConsultaChave_Invalida()
        Dim ws As New WS_Consulta_NFe4G
        Assert.True(Chama(ws, C_UF.SC_SVRS, "42240511222333000181550010000001231000001231"), ws.MsgErro)
        Assert.Equal("236", ws.Cstat)
        Assert.Contains("digito verificador", ws.Motivo)
        Assert.DoesNotContain("<protNFe", ws.MsgRetorno)

        Dim ws3 As New WS_Consulta_NFe3G
        Assert.False(Chama(ws3, C_UF.RS, "4324051122"))
        Assert.NotEmpty(ws3.MsgErro)
        Assert.Null(ws3.MsgRetorno)
    End Sub

    ''' <summary>
    ''' A receipt query that finds the batch processed (104) fills the result properties, the reply
    ''' holding the protocol of its NF-e. In 3.10 PR has its NfeRetAutorizacao3 (nfeRetAutorizacao),
    ''' the others NfeRetAutorizacao (nfeRetAutorizacaoLote), for NF-e and NFC-e alike.
    ''' </summary>
    <Theory>
    <InlineData(GetType(WS_NfeConsulta_Lote2G), C_UF.RS, "431000000012345", "2.00")>
    <InlineData(GetType(WS_NFeConsulta_Lote3G), C_UF.PR, "411000000012345", "3.10")>
    <InlineData(GetType(WS_NFeConsulta_Lote3G), C_UF.SC_SVRS, "421000000012345", "3.10")>
    <InlineData(GetType(WS_NFeConsulta_Lote4G), C_UF.MS, "501000000012345", "4.00")>
    <InlineData(GetType(WS_NFCeConsulta_Lote), C_UF.PR, "411000000054321", "3.10")>
    <InlineData(GetType(WS_NFCeConsulta_Lote), C_UF.RS, "431000000054321", "3.10")>
    <InlineData(GetType(WS_NFCeConsulta_Lote4G), C_UF.SP, "351000000054321", "4.00")>
    Public Sub ConsultaRecibo_DevolveOLoteProcessado(ByVal Job As Type, ByVal UF As C_UF, ByVal Recibo As String, ByVal Versao As String)
        Dim ws As Object = Activator.CreateInstance(Job)
        Assert.True(Chama(ws, UF, Recibo), ws.MsgErro)
        Assert.Equal("104", ws.Cstat)
        Assert.Equal("2", ws.strAmbiente)
        Assert.StartsWith("<retConsReciNFe versao=""" & Versao & """ xmlns=""http://www.portalfiscal.inf.br/nfe""><tpAmb>2</tpAmb>", ws.MsgRetorno)
        Assert.Contains("<nRec>" & Recibo & "</nRec>", ws.MsgRetorno)
        Assert.Matches("<protNFe versao=""" & Versao & """><infProt Id=""ID\d{15}""><tpAmb>2</tpAmb>.*<chNFe>" & Recibo.Substring(0, 2) & "\d{42}</chNFe>.*<cStat>100</cStat>", ws.MsgRetorno)
    End Sub

    <Fact>
    Public Sub ConsultaLote_ReciboSem15Caracteres()
        For Each ws As Object In {New WS_NfeConsulta_Lote2G, New WS_NFeConsulta_Lote3G, New WS_NFeConsulta_Lote4G, New WS_NFCeConsulta_Lote, New WS_NFCeConsulta_Lote4G}
            Assert.False(Chama(ws, C_UF.RS, "43100000001234"))
            Assert.Equal("Número do Lote é Inválido", ws.MsgErro)
            Assert.Null(ws.MsgRetorno)
        Next
    End Sub

    <Fact>
    Public Sub Consulta_CertificadoInexistente()
        Dim arquivo As String = Path.Combine(Amb.NovaPasta(), "nao-existe.pfx")
        For Each caso In {(CObj(New WS_Consulta_NFe2G), ChaveRS), (CObj(New WS_Consulta_NFe4G), ChaveRS)}
            Dim ws As Object = caso.Item1
            Assert.False(ws.Consulta(C_UF.RS, caso.Item2, Homolog, TipoCertificado.A1, arquivo, Ambiente.SenhaA1, "", False))
            Assert.Equal("Arquivo de Certificado não Encontrado (" & arquivo & ")", ws.MsgErro)
            Assert.Null(ws.MsgRetorno)
        Next
    End Sub

    ''' <summary>
    ''' An A3 certificate is looked up in the user's MY store by its subject. One out of its validity
    ''' is not among those offered, so the job refuses it by name before any call; one in it is found
    ''' and the job goes on to the call (whose outcome depends on Mono's store, which keeps no key).
    ''' </summary>
    <Fact>
    Public Sub ConsultaA3_SoCertificadoNoPrazo()
        Dim noPrazo As String = New Security.Cryptography.X509Certificates.X509Certificate2(Amb.CertificadoA1, Ambiente.SenhaA1).Subject
        Amb.ComCertificadosA3(
        Sub()
            Dim invalido As String = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & Ambiente.SujeitoVencido & vbCrLf & "**//" & vbCrLf & "É Inválido"
            For Each caso In {(CObj(New WS_Consulta_NFe2G), ChaveRS), (CObj(New WS_Consulta_NFe3G), ChaveRS), (CObj(New WS_Consulta_NFCe4G), ChaveRS),
                              (CObj(New WS_NFCeConsulta_Lote), "431000000012345"), (CObj(New WS_NFCeConsulta_Lote4G), "431000000012345")}
                Dim ws As Object = caso.Item1
                ws.Consulta(C_UF.RS, caso.Item2, Homolog, TipoCertificado.A3, "", "", noPrazo, False)
                Assert.DoesNotContain("É Inválido", If(ws.MsgErro, ""))
                Assert.False(ws.Consulta(C_UF.RS, caso.Item2, Homolog, TipoCertificado.A3, "", "", Ambiente.SujeitoVencido, False))
                Assert.Equal(invalido, ws.MsgErro)
            Next
            Dim csc As New WS_NFCeConsultaCSC
            Assert.False(csc.ConsultarCSC(C_UF.AM, Homolog, TipoCertificado.A3, "", "", Ambiente.SujeitoVencido, "11222333000181"))
            Assert.Equal(invalido, csc.MsgErro)
        End Sub, Amb.CertificadoA1, Amb.CertificadoVencido)
    End Sub

    Private Function Cadastro(ByVal UF As C_UF, ByVal Tipo As T_DOC, ByVal Numero As String) As INfeConsultaCadastro2
        Dim ws As INfeConsultaCadastro2 = New WS_NfeConsultaCadastro2
        Assert.True(ws.ConsultaCadastro(UF, Tipo, Numero, TipoCertificado.A1, Amb.CertificadoA1, Ambiente.SenhaA1, ""), ws.MsgErro)
        Return ws
    End Function

    ''' <summary>CE, by CNPJ; the CNPJ is sent without its mask.</summary>
    <Fact>
    Public Sub ConsultaCadastro_PorCnpj_PreencheOContribuinte()
        Dim ws As INfeConsultaCadastro2 = Cadastro(C_UF.CE, T_DOC.CNPJ, "44.555.666/0001-03")
        Assert.Equal("111", ws.Cstat)
        Assert.Equal("Consulta cadastro com uma ocorrencia", ws.xMotivo)
        Assert.StartsWith("<?xml version=""1.0"" encoding=""ISO-8859-1"" ?><retConsCad versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/nfe""><infCons>", ws.MsgRetorno)
        Assert.Equal({"061234567", "44555666000103", "CE", "1", "1", "4", "DISTRIBUIDORA NORDESTE LTDA", "DISTRINOR", "NORMAL", "4639701", "2012-09-20", "2012-09-20"},
                     {ws.IE, ws.CNPJ, ws.UF, ws.cSit, ws.indCredNFe, ws.indCredCTe, ws.xNome, ws.xFant, ws.xRegApur, ws.CNAE, ws.dIniAtiv, ws.dUltSit})
        Assert.Equal({"AVENIDA SANTOS DUMONT", "3131", "LOJA 5", "ALDEOTA", "2304400", "FORTALEZA", "60150161"},
                     {ws.xLgr, ws.nro, ws.xCpl, ws.xBairro, ws.cMun, ws.xMun, ws.CEP})
    End Sub

    <Fact>
    Public Sub ConsultaCadastro_PorIEECpf()
        Dim ws As INfeConsultaCadastro2 = Cadastro(C_UF.BA, T_DOC.IE, "123.456.789")
        Assert.Equal("111", ws.Cstat)
        Assert.Equal("11222333000181", ws.CNPJ)
        Assert.Equal("SALVADOR", ws.xMun)
        ws = Cadastro(C_UF.MT, T_DOC.CPF, "123.456.789-09")
        Assert.Equal("111", ws.Cstat)
        Assert.Equal("JOAO DA SILVA PRODUTOR RURAL", ws.xNome)
        Assert.Equal("133000111", ws.IE)
    End Sub

    ''' <summary>A lookup that finds nobody, on an instance that found a taxpayer before, keeps none of its fields.</summary>
    <Fact>
    Public Sub ConsultaCadastro_ContribuinteNaoEncontrado()
        Dim ws As INfeConsultaCadastro2 = Cadastro(C_UF.CE, T_DOC.CNPJ, "44555666000103")
        Assert.True(ws.ConsultaCadastro(C_UF.SP, T_DOC.CNPJ, "11222333000181", TipoCertificado.A1, Amb.CertificadoA1, Ambiente.SenhaA1, ""), ws.MsgErro)
        Assert.Equal("259", ws.Cstat)
        Assert.Equal("Rejeicao: CNPJ da consulta nao cadastrado como contribuinte na UF", ws.xMotivo)
        Assert.Equal("", ws.xNome)
        Assert.Equal("", ws.CNPJ)
    End Sub
End Class
