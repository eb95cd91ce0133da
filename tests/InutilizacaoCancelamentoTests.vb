Imports System.Linq
Imports System.Xml
Imports NFe_GalbeVan

''' <summary>
''' Voiding, cancellation and cancellation events of part 001. The voiding and cancellation jobs
''' write their request file and then stop at the release-code check inside Assinar; the event
''' jobs check the code themselves.
''' </summary>
<Collection("Ambiente")>
Public Class InutilizacaoCancelamentoTests
    ''' <summary>
    ''' The file ConfereArquivo loads must have its root in this namespace, so a request written
    ''' without it fails even when its names and values are right.
    ''' </summary>
    Private Const NsNFe As String = "http://www.portalfiscal.inf.br/nfe"
    Private Const CNPJ As String = "11222333000181"
    Private Const Chave As String = "35240111222333000181550010000001231000001234"
    ''' <summary>
    ''' This is the exact MsgErro the voiding and cancellation jobs must leave. The event jobs
    ''' report a different text, which GerarEEnviar_RecusamCodigoErrado builds with the CNPJ.
    ''' </summary>
    Private Const FalhaAssinatura As String = "Falha na Assinatura do Arquivo"
    ''' <summary>
    ''' This is the collection fixture. Each test takes a fresh folder from NovaPasta and reads the
    ''' certificate paths and password from it.
    ''' </summary>
    Private ReadOnly amb As Ambiente

    Public Sub New(ByVal amb As Ambiente)
        Me.amb = amb
    End Sub

    ''' <summary>
    ''' Looks up the class by full name in the assembly that holds NF_Eletronica and builds it with
    ''' its parameterless constructor, so one theory can run over several versions. The result is
    ''' typed Object, so every member used later is late-bound, and a wrong name or argument list
    ''' fails only when the test runs. An unknown name makes GetType return Nothing, and
    ''' CreateInstance then throws.
    ''' </summary>
    Private Shared Function Criar(ByVal Classe As String) As Object
        Return Activator.CreateInstance(GetType(NF_Eletronica).Assembly.GetType("NFe_GalbeVan." & Classe))
    End Function

    ''' <summary>Loads the file and checks its root, the signed element's Id and its fields in order.</summary>
    Private Shared Sub ConfereArquivo(ByVal arquivo As String, ByVal raiz As String, ByVal versao As String, ByVal id As String, ByVal campos As String)
        ' The fields string joins each child as name=InnerText with ';', so names, order and
        ' values must all match. InnerText is the unescaped text, so a justification holding & and
        ' < must read back unchanged. The last check shows that no Signature element was added.
        Dim doc As New XmlDocument()
        doc.Load(arquivo)
        Assert.Equal(raiz, doc.DocumentElement.LocalName)
        Assert.Equal(NsNFe, doc.DocumentElement.NamespaceURI)
        Assert.Equal(versao, doc.DocumentElement.GetAttribute("versao"))
        ' The root's first child must be an element. A leading comment or text node would make
        ' CType throw.
        Dim inf As XmlElement = CType(doc.DocumentElement.FirstChild, XmlElement)
        Assert.Equal(id, inf.GetAttribute("Id"))
        Assert.Equal(campos, String.Join(";", inf.ChildNodes.Cast(Of XmlNode)().Select(Function(n) n.LocalName & "=" & n.InnerText)))
        Assert.Empty(doc.GetElementsByTagName("Signature"))
    End Sub

    ''' <summary>
    ''' Tracing the 2.00 and later Id: "ID", then cUF 35, then "24" from "2024", then the CNPJ
    ''' digits, then model 55, then series 1 padded to 001, then 10 and 20 each padded to nine
    ''' digits, which gives ...55001000000010000000020. The 1.07 layout leaves out the year. The
    ''' CNPJ goes in with punctuation and must come out as its fourteen digits.
    ''' </summary>
    <Theory>
    <InlineData("WS_NfeInutilizacao", "1.07", "ID35" & CNPJ & "55001000000010000000020")>
    <InlineData("WS_NfeInutilizacao2G", "2.00", "ID3524" & CNPJ & "55001000000010000000020")>
    <InlineData("WS_NfeInutilizacao3G", "3.10", "ID3524" & CNPJ & "55001000000010000000020")>
    <InlineData("WS_NFeInutilizacao4G", "4.00", "ID3524" & CNPJ & "55001000000010000000020")>
    <InlineData("WS_NFCeInutilizacao", "3.10", "ID3524" & CNPJ & "55001000000010000000020")>
    <InlineData("WS_NFCeInutilizacao4G", "4.00", "ID3524" & CNPJ & "55001000000010000000020")>
    Public Sub Inutilizar_GravaOPedidoERecusaCodigoErrado(ByVal Classe As String, ByVal Versao As String, ByVal Id As String)
        Dim pasta As String = amb.NovaPasta()
        Dim ws As Object = Criar(Classe)

        ' "123" is the code the job must refuse. The request file must exist after that refusal,
        ' so it is written before signing is tried.
        Assert.False(CBool(ws.Inutilizar(pasta, 35, "11.222.333/0001-81", "2024", "55", "1", "10", "20", "Numeracao pulada por falha & erro <sistema>",
                                         MyEnum.TP_Ambiente.Homologacao, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, "123")))
        Assert.Equal(FalhaAssinatura, CStr(ws.MsgErro))
        ' ano=24 shows the year cut to its last two digits, and tpAmb=2 is what Homologacao
        ' becomes in the file.
        ConfereArquivo(Path.Combine(pasta, "nfeInut.xml"), "inutNFe", Versao, Id,
                       "tpAmb=2;xServ=INUTILIZAR;cUF=35;ano=24;CNPJ=" & CNPJ & ";mod=55;serie=1;nNFIni=10;nNFFin=20;xJust=Numeracao pulada por falha & erro <sistema>")
    End Sub

    ''' <summary>
    ''' The cancellation Id is "ID" followed by the access key as given. The protocol number and the
    ''' justification must be copied as passed, with &amp; and &lt; escaped in the file.
    ''' </summary>
    <Theory>
    <InlineData("WS_NfeCancelamento", "1.07")>
    <InlineData("WS_NfeCancelamento2G", "2.00")>
    Public Sub Cancelar_GravaOPedidoERecusaCodigoErrado(ByVal Classe As String, ByVal Versao As String)
        Dim pasta As String = amb.NovaPasta()
        Dim ws As Object = Criar(Classe)

        Assert.False(CBool(ws.Cancelar(MyEnum.C_UF.SP, pasta, MyEnum.TP_Ambiente.Homologacao, Chave, "135240000000001", "Nota emitida com erro de valor & <frete>",
                                       TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, "123")))
        Assert.Equal(FalhaAssinatura, CStr(ws.MsgErro))
        ConfereArquivo(Path.Combine(pasta, "nfeCancel.xml"), "cancNFe", Versao, "ID" & Chave,
                       "tpAmb=2;xServ=CANCELAR;chNFe=" & Chave & ";nProt=135240000000001;xJust=Nota emitida com erro de valor & <frete>")
    End Sub

    ''' <summary>
    ''' Builds the same string on every call, so a file written from it can be compared character
    ''' for character after a job has touched it. Its values match those Preenche sets.
    ''' </summary>
    Private Shared Function Evento() As String
        Return "<evento xmlns=""" & NsNFe & """ versao=""1.00""><infEvento Id=""ID110111" & Chave & "01""><cOrgao>35</cOrgao><tpAmb>2</tpAmb>" &
               "<CNPJ>" & CNPJ & "</CNPJ><chNFe>" & Chave & "</chNFe><dhEvento>2024-01-10T10:00:00-03:00</dhEvento><tpEvento>110111</tpEvento>" &
               "<nSeqEvento>1</nSeqEvento><verEvento>1.00</verEvento><detEvento versao=""1.00""><descEvento>Cancelamento</descEvento>" &
               "<nProt>135240000000001</nProt><xJust>Nota emitida com erro de valor</xJust></detEvento></infEvento>" &
               "<Signature xmlns=""http://www.w3.org/2000/09/xmldsig#""><SignatureValue>AAAA</SignatureValue></Signature></evento>"
    End Function

    ''' <summary>
    ''' Sets, by late binding, the values that Evento() holds, with nAut equal to its nProt, so
    ''' Gerar, Enviar and Exportar find every field they read.
    ''' </summary>
    Private Shared Sub Preenche(ByVal ws As Object)
        ws.CNPJ = CNPJ
        ws.chNFe = Chave
        ws.cOrgao = "35"
        ws.tpAmb = "2"
        ws.dhEvento = "2024-01-10T10:00:00-03:00"
        ws.tpEvento = "110111"
        ws.nSeqEvento = "1"
        ws.verEvento = "1.00"
        ws.nAut = "135240000000001"
        ws.xJust = "Nota emitida com erro de valor"
        ' The batch written in the Exportar test carries this lot number padded with zeros to
        ' 00000000000007.
        ws.idLote = "7"
    End Sub

    ''' <summary>
    ''' Gerar checks the code before writing anything. Enviar reads the event file into the batch
    ''' first, so a missing file fails there, and a refused code leaves the file as it was.
    ''' </summary>
    <Theory>
    <InlineData("Cancelamento_Evento.Ws_Cancelamento_Evento")>
    <InlineData("Ws_NFCeCancelamento")>
    <InlineData("Ws_NFCeCancelamento4G")>
    Public Sub GerarEEnviar_RecusamCodigoErrado(ByVal Classe As String)
        Dim pasta As String = amb.NovaPasta()
        Dim ws As Object = Criar(Classe)
        Preenche(ws)
        ' The refusal names the CNPJ set by Preenche, so the jobs build the message from that
        ' field.
        Dim recusa As String = "Código de Liberação Inválido Para o CNPJ: " & CNPJ

        Assert.False(CBool(ws.Gerar_XML_Cancelamento(pasta, pasta, Path.Combine(pasta, "log.txt"), MyEnum.C_UF.SP, 2, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", "123")))
        Assert.Equal(recusa, CStr(ws.MsgErro))
        ' The folder stays empty, with not even log.txt, so Gerar checks the code before it writes
        ' any file or log.
        Assert.Empty(Directory.GetFiles(pasta))

        Dim arquivo As String = Path.Combine(pasta, Chave & "_Canc.xml")
        ' At this point the path does not exist yet.
        Assert.False(CBool(ws.Enviar_XML_Cancelamento(arquivo, pasta, Path.Combine(pasta, "log.txt"), MyEnum.C_UF.SP, 2, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, "123")))
        ' With no file, Enviar must fail while reading it, before the code check, so the message
        ' is not the refusal.
        Assert.DoesNotContain("Código de Liberação", CStr(ws.MsgErro))

        File.WriteAllText(arquivo, Evento())
        Assert.False(CBool(ws.Enviar_XML_Cancelamento(arquivo, pasta, Path.Combine(pasta, "log.txt"), MyEnum.C_UF.SP, 2, TipoCertificado.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, "123")))
        Assert.Equal(recusa, CStr(ws.MsgErro))
        Assert.Equal(Evento(), File.ReadAllText(arquivo))
    End Sub

    <Theory>
    <InlineData("Cancelamento_Evento.Ws_Cancelamento_Evento")>
    <InlineData("Ws_NFCeCancelamento")>
    <InlineData("Ws_NFCeCancelamento4G")>
    Public Sub Exportar_GravaProcEventoComOEventoEORetorno(ByVal Classe As String)
        ' The batch is written by hand into a fresh folder, including the XML declaration and the
        ' trailing CRLF, so Exportar must read a file shaped like that.
        Dim arquivo As String = Path.Combine(amb.NovaPasta(), Chave & "_Canc.xml")
        ' The batch as Enviar_XML_Cancelamento leaves it.
        File.WriteAllText(arquivo, "<?xml version=""1.0"" encoding=""UTF-8"" ?><envEvento xmlns=""" & NsNFe & """ versao=""1.00""><idLote>00000000000007</idLote>" & Evento() & "</envEvento>" & vbCrLf)
        Dim ws As Object = Criar(Classe)
        Preenche(ws)
        ' These are the return fields as if the service had replied. Exportar must write them into
        ' retEvento in the order checked at the end.
        ws.verAplic = "SVRS202401"
        ws.Cstat = "135"
        ws.xMotivo = "Evento registrado e vinculado a NF-e"
        ws.xEvento = "Cancelamento registrado"
        ws.dhRegEvento = "2024-01-10T10:00:05-03:00"
        ws.nProt = "135240000000099"

        ' MsgErro is passed as the assertion message, so a failure shows the job's own error.
        Assert.True(CBool(ws.Exportar_XML_Cancelamento(arquivo, "", "")), CStr(ws.MsgErro))

        Dim doc As New XmlDocument()
        doc.Load(arquivo)
        Assert.Equal("procEventoNFe", doc.DocumentElement.LocalName)
        Assert.Equal(NsNFe, doc.DocumentElement.NamespaceURI)
        ' The root must hold exactly evento and then retEvento. The envEvento wrapper and its
        ' idLote are dropped.
        Assert.Equal({"evento", "retEvento"}, doc.DocumentElement.ChildNodes.Cast(Of XmlNode)().Select(Function(n) n.LocalName).ToArray())
        Dim eventoGravado As New XmlDocument()
        eventoGravado.LoadXml(Evento())
        ' Comparing the written evento with a fresh parse of Evento() shows the event, Signature
        ' included, is carried over unchanged.
        Assert.Equal(eventoGravado.DocumentElement.OuterXml, doc.DocumentElement.FirstChild.OuterXml)
        Assert.Empty(doc.GetElementsByTagName("idLote"))
        ' tpAmb, cOrgao, chNFe, tpEvento and nSeqEvento come from Preenche, and the rest come from
        ' the properties set above. The join fixes their order.
        Dim ret As XmlNode = doc.DocumentElement.LastChild.FirstChild
        Assert.Equal("tpAmb=2;verAplic=SVRS202401;cOrgao=35;cStat=135;xMotivo=Evento registrado e vinculado a NF-e;chNFe=" & Chave &
                     ";tpEvento=110111;xEvento=Cancelamento registrado;nSeqEvento=1;dhRegEvento=2024-01-10T10:00:05-03:00;nProt=135240000000099",
                     String.Join(";", ret.ChildNodes.Cast(Of XmlNode)().Select(Function(n) n.LocalName & "=" & n.InnerText)))
    End Sub
End Class
