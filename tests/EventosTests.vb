Imports System.Collections
Imports System.Linq
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports Ws_Eventos

''' <summary>
''' Shares the Ambiente collection's single instance, supplied by xUnit to the constructor.
''' </summary>
<Collection("Ambiente")>
Public Class EventosTests
    Private Const NsNFe As String = "http://www.portalfiscal.inf.br/nfe"
    Private Const NsCTe As String = "http://www.portalfiscal.inf.br/cte"
    Private Const CNPJ As String = "11222333000181"
    ''' <summary>
    ''' A 44-digit NF-e key holding CNPJ at positions 7 to 20; the event Ids below are built from
    ''' it.
    ''' </summary>
    Private Const Chave As String = "35240111222333000181550010000001231000001234"
    ''' <summary>
    ''' Event jobs append the CNPJ to their refusal, so tests compare this whole string.
    ''' </summary>
    Private Const Recusa As String = "Código de Liberação Inválido Para o CNPJ: " & CNPJ
    Private ReadOnly amb As Ambiente

    Public Sub New(ByVal amb As Ambiente)
        Me.amb = amb
    End Sub

    ''' <summary>An NF-e correction-letter evento as Gerar_CCe writes it.</summary>
    Private Shared Function Evento(ByVal ParamArray infEventos() As String) As String
        ' Each id yields one infEvento with the same key and correction text; passing two ids
        ' builds the evento that signing must refuse as not unique.
        Dim s As String = "<evento xmlns=""" & NsNFe & """ versao=""1.00"">"
        For Each id As String In infEventos
            s &= "<infEvento Id=""" & id & """><cOrgao>35</cOrgao><tpAmb>2</tpAmb><CNPJ>" & CNPJ & "</CNPJ><chNFe>" & Chave &
                 "</chNFe><detEvento versao=""1.00""><xCorrecao>Peso bruto 10 kg</xCorrecao></detEvento></infEvento>"
        Next
        Return s & "</evento>"
    End Function

    ''' <summary>
    ''' Writes the content into a folder from amb.NovaPasta and returns the full path the jobs are
    ''' given.
    ''' </summary>
    Private Function Arquivo(ByVal nome As String, ByVal conteudo As String) As String
        Dim caminho As String = Path.Combine(amb.NovaPasta(), nome)
        File.WriteAllText(caminho, conteudo)
        Return caminho
    End Function

    ''' <summary>
    ''' Writes, beside the xml, a small schema named as ValidacaoXml names it: the root holds the
    ''' evento as it is, then ret/infEvento with the result fields in order (xEvento optional).
    ''' Returns that folder.
    ''' </summary>
    Private Shared Function EsquemaProc(ByVal xml As String, ByVal xsd As String, ByVal ns As String, ByVal raiz As String, ByVal evento As String, ByVal ret As String, ByVal tagChave As String) As String
        ' The evento element accepts any children and attributes unchecked, so validation only
        ' tests the ret block's fields and the versao attributes.
        Dim s As String = "<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema' targetNamespace='" & ns & "' elementFormDefault='qualified'>" &
            "<xs:element name='" & raiz & "'><xs:complexType><xs:sequence>" &
            "<xs:element name='" & evento & "'><xs:complexType><xs:sequence><xs:any processContents='skip' maxOccurs='unbounded'/></xs:sequence><xs:anyAttribute processContents='skip'/></xs:complexType></xs:element>" &
            "<xs:element name='" & ret & "'><xs:complexType><xs:sequence><xs:element name='infEvento'><xs:complexType><xs:sequence>"
        ' Fields must appear in exactly this order and only xEvento may be missing; tagChave lets
        ' one builder serve both chNFe and chCTe.
        For Each c As String In {"tpAmb", "verAplic", "cOrgao", "cStat", "xMotivo", tagChave, "tpEvento", "xEvento", "nSeqEvento", "dhRegEvento", "nProt"}
            s &= "<xs:element name='" & c & "' type='xs:string'" & If(c = "xEvento", " minOccurs='0'", "") & "/>"
        Next
        ' The schema is written next to the xml, and that same folder is what the tests pass to
        ' Exportar_CCe as the schema folder.
        Dim pasta As String = Path.GetDirectoryName(xml)
        ' The inner versao is required on the ret element, the outer one on the root.
        File.WriteAllText(Path.Combine(pasta, xsd), s & "</xs:sequence></xs:complexType></xs:element></xs:sequence><xs:attribute name='versao' use='required'/></xs:complexType></xs:element>" &
            "</xs:sequence><xs:attribute name='versao' use='required'/></xs:complexType></xs:element></xs:schema>")
        Return pasta
    End Function

    <Fact>
    Public Sub Assinar_AssinaInfEventoNoProprioArquivo()
        ' ID, the event type 110110, the 44-digit key and 01 make a 54-character Id that the
        ' signature reference must name.
        Dim id As String = "ID110110" & Chave & "01"
        Dim xml As String = Arquivo("evento.xml", Evento(id))
        Dim ass As New Assinatura()

        ' The file is signed in place: everything checked below is read back from the same path.
        Assert.True(ass.Assinar(xml, TipoUri.Carta_Correcao, TipoCertificado_CCe.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", "123"), ass.MsgErro)

        ' Whitespace is preserved so the document is verified exactly as written; reformatting it
        ' on load could change what the digest covers.
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.Load(xml)
        ' The signature is expected as the root's last child, after infEvento, not inside it.
        Dim sig As XmlElement = CType(doc.DocumentElement.LastChild, XmlElement)
        Assert.Equal("Signature", sig.LocalName)
        Dim signed As New SignedXml(doc)
        signed.LoadXml(sig)
        ' The single reference points at the infEvento Id, so only that element is covered by the
        ' signature.
        Assert.Equal("#" & id, CType(signed.SignedInfo.References(0), Reference).Uri)
        ' The signature is RSA-SHA1 and the reference digest SHA-1.
        Assert.Equal(SignedXml.XmlDsigRSASHA1Url, signed.SignedInfo.SignatureMethod)
        Assert.Equal(SignedXml.XmlDsigSHA1Url, CType(signed.SignedInfo.References(0), Reference).DigestMethod)
        ' The signer's certificate is taken from the embedded X509Data and must match the A1
        ' file's certificate by thumbprint.
        Dim certificado As X509Certificate2 = CType(signed.KeyInfo.OfType(Of KeyInfoX509Data)().First().Certificates(0), X509Certificate2)
        Assert.Equal(New X509Certificate2(amb.CertificadoA1, Ambiente.SenhaA1).Thumbprint, certificado.Thumbprint)
        ' Passing True verifies the signature value only, without building or checking a
        ' certificate chain.
        Assert.True(signed.CheckSignature(certificado, True))

        ' Altering text inside infEvento after signing must break verification; a new SignedXml
        ' re-reads the altered document.
        doc.GetElementsByTagName("xCorrecao")(0).InnerText = "Peso bruto 99 kg"
        signed = New SignedXml(doc)
        signed.LoadXml(CType(doc.DocumentElement.LastChild, XmlElement))
        Assert.False(signed.CheckSignature(certificado, True))
    End Sub

    <Fact>
    Public Sub Assinar_FalhasDeCertificadoEDaTag()
        Dim ass As New Assinatura()
        Dim xml As String = Arquivo("evento.xml", Evento("ID1"))

        ' The missing path, with its .nao suffix, is echoed inside the message.
        Assert.False(ass.Assinar(xml, TipoUri.Carta_Correcao, TipoCertificado_CCe.A1, amb.CertificadoA1 & ".nao", Ambiente.SenhaA1, "", "123"))
        Assert.Equal("Arquivo de Certificado não Encontrado (" & amb.CertificadoA1 & ".nao)", ass.MsgErro)

        ' The same instance is reused, so MsgErro is cleared between cases.
        ass.MsgErro = ""
        ' A wrong password yields some error, and the file must stay exactly as written.
        Assert.False(ass.Assinar(xml, TipoUri.Carta_Correcao, TipoCertificado_CCe.A1, amb.CertificadoA1, "errada", "", "123"))
        Assert.NotEqual("", ass.MsgErro)
        Assert.Equal(Evento("ID1"), File.ReadAllText(xml))

        ' An A3 certificate out of its validity is not among those looked up by name.
        amb.ComCertificadosA3(
        Sub()
            ' Only the message's ending is asserted; an A3 call passes empty file and password and
            ' names the certificate by subject.
            Assert.False(ass.Assinar(xml, TipoUri.Carta_Correcao, TipoCertificado_CCe.A3, "", "", Ambiente.SujeitoVencido, "123"))
            Assert.EndsWith("É Inválido", ass.MsgErro)
        End Sub, amb.CertificadoVencido)

        ' An evento with no infEvento at all is refused by name and the file is left unchanged.
        Dim semTag As String = "<evento xmlns=""" & NsNFe & """><chNFe>" & Chave & "</chNFe></evento>"
        xml = Arquivo("semtag.xml", semTag)
        Assert.False(ass.Assinar(xml, TipoUri.Carta_Correcao, TipoCertificado_CCe.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", "123"))
        Assert.Equal("A tag de assinatura infEvento inexiste", ass.MsgErro)
        Assert.Equal(semTag, File.ReadAllText(xml))

        ' Two infEvento elements are refused before signing, so no Signature appears in the file.
        xml = Arquivo("duas.xml", Evento("ID1", "ID2"))
        Assert.False(ass.Assinar(xml, TipoUri.Carta_Correcao, TipoCertificado_CCe.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", "123"))
        Assert.Equal("A tag de assinatura infEvento não é unica", ass.MsgErro)
        Assert.DoesNotContain("Signature", File.ReadAllText(xml))
    End Sub

    <Fact>
    Public Sub Exportar_CCe_NFe_MontaProcEventoDoLoteEnviado()
        ' The file is named after the key with _CCe.xml and holds the envEvento batch as sent,
        ' idLote around the evento; Exportar_CCe rewrites this same file.
        Dim xml As String = Arquivo(Chave & "_CCe.xml", "<?xml version=""1.0"" encoding=""UTF-8"" ?><envEvento xmlns=""" & NsNFe &
                                    """ versao=""1.00""><idLote>00000000000042</idLote>" & Evento("ID110110" & Chave & "01") & "</envEvento>")
        ' pasta doubles as the folder holding the schema and the folder of the log.
        Dim pasta As String = EsquemaProc(xml, "procCCeNFe_v1.00.xsd", NsNFe, "procEventoNFe", "evento", "retEvento", "chNFe")
        Dim log As String = Path.Combine(pasta, "log.txt")
        ' Result fields are set by hand as a successful send would leave them; the export copies
        ' them into retEvento.
        Dim cce As New CartaCorrecao.Ws_CartaCorrecao With {.tpAmb = "2", .verAplic = "SP_EVENTOS_1.0", .cOrgao = "35", .Cstat = "135",
            .xMotivo = "Evento registrado", .chNFe = Chave, .tpEvento = "110110", .xEvento = "Carta de Correcao", .nSeqEvento = "1",
            .dhRegEvento = "2024-01-10T10:00:00-03:00", .nProt = "135240000000001"}

        ' On failure the log's text is added to the message to show why validation failed.
        Assert.True(cce.Exportar_CCe(xml, pasta, log), cce.MsgErro & File.ReadAllText(log))

        Dim doc As New XmlDocument()
        doc.Load(xml)
        ' The envEvento wrapper and idLote are gone: the root holds evento then retEvento, in that
        ' order.
        Assert.Equal({"evento", "retEvento"}, doc.DocumentElement.ChildNodes.Cast(Of XmlNode).Select(Function(n) n.LocalName).ToArray())
        Assert.Equal("ID110110" & Chave & "01", doc.GetElementsByTagName("infEvento")(0).Attributes("Id").Value)
        Assert.Equal("135240000000001", doc.GetElementsByTagName("nProt")(0).InnerText)
        ' nSeqEvento is written as set, "1", not padded to match the Id's 01.
        Assert.Equal("1", doc.GetElementsByTagName("nSeqEvento")(0).InnerText)
        ' The log records a successful schema check of the rewritten file.
        Assert.Contains("Arquivo Validado com Sucesso", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub Exportar_CCe_CTe_MontaProcEventoCTeDoEventoEnviado()
        Dim chCTe As String = "35240111222333000181570010000001231000001234"
        ' A CT-e event with no batch wrapper: the root is eventoCTe itself.
        Dim xml As String = Arquivo(chCTe & "_CCe.xml", "<?xml version=""1.0"" encoding=""UTF-8"" ?><eventoCTe xmlns=""" & NsCTe &
                                    """ versao=""2.00""><infEvento Id=""ID110110" & chCTe & "01""><chCTe>" & chCTe & "</chCTe></infEvento></eventoCTe>")
        Dim pasta As String = EsquemaProc(xml, "procEventoCTe_v2.00.xsd", NsCTe, "procEventoCTe", "eventoCTe", "retEventoCTe", "chCTe")
        Dim log As String = Path.Combine(pasta, "log.txt")
        ' verAplic holds an ampersand and xEvento is left unset, to check escaping on write and
        ' that the job supplies its own event description.
        Dim cce As New CartaCorrecaoCTe.Ws_CartaCorrecaoCTE With {.tpAmb = "2", .verAplic = "RS & CTe", .cOrgao = "35", .Cstat = "135",
            .xMotivo = "Evento registrado", .chCTe = chCTe, .tpEvento = "110110", .nSeqEvento = "01",
            .dhRegEvento = "2024-01-10T10:00:00-03:00", .nProt = "135240000000002"}

        Assert.True(cce.Exportar_CCe(xml, pasta, log), cce.MsgErro & File.ReadAllText(log))

        Dim doc As New XmlDocument()
        doc.Load(xml)
        Assert.Equal("procEventoCTe", doc.DocumentElement.LocalName)
        Assert.Equal("Carta de Correção", doc.GetElementsByTagName("xEvento")(0).InnerText)
        ' Reading the ampersand back intact shows it was escaped when written; an unescaped one
        ' would stop doc.Load.
        Assert.Equal("RS & CTe", doc.GetElementsByTagName("verAplic")(0).InnerText)
        Assert.Equal("135240000000002", doc.GetElementsByTagName("nProt")(0).InnerText)
    End Sub

    ''' <summary>
    ''' Gerar checks the code before it writes anything; Enviar reads the signed file and builds
    ''' the lot first, and leaves the file as it was on refusal.
    ''' </summary>
    <Fact>
    Public Sub CartasDeCorrecaoEManifestacao_RecusamCodigoErrado()
        ' A fresh folder, so the empty-folder check below shows the refused Gerar calls wrote
        ' nothing into it.
        Dim pasta As String = amb.NovaPasta()
        Dim nfe As CartaCorrecao.ICartaCorrecao = New CartaCorrecao.Ws_CartaCorrecao With {.CNPJ = CNPJ, .chNFe = Chave, .idLote = "1"}
        Dim cte As CartaCorrecaoCTe.ICartaCorrecaoCTe = New CartaCorrecaoCTe.Ws_CartaCorrecaoCTE With {.CNPJ = CNPJ, .chCTe = Chave, .idLote = "1"}
        ' One field for the CT-e correction, given by group, field and value.
        Dim campo As CartaCorrecaoCTe.Campos_CTeX = cte.Campos.Add()
        campo.Grupo = "ide" : campo.Campo = "natOp" : campo.Valor = "Frete"
        Dim man As Manifestacao.IManifestacao = New Manifestacao.Ws_Manifestacao With {.CNPJ = CNPJ, .chNFe = Chave, .tpEvento = "210210", .idLote = "1"}
        Dim log As String = Path.Combine(pasta, "log.txt")

        Assert.False(nfe.Gerar_CCe(pasta, pasta, log, C_UF_CCe.SP, 2, TipoCertificado_CCe.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", "123"))
        Assert.Equal(Recusa, nfe.MsgErro)
        Assert.False(cte.Gerar_CCe(pasta, pasta, log, C_UF_CCe.SP, 2, TipoCertificado_CCe.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", "123"))
        Assert.Equal(Recusa, cte.MsgErro)
        ' The field list is indexed from 1 and keeps its entry after the refusal.
        Assert.Equal("natOp", cte.Campos(1).Campo)
        Assert.False(man.Gerar_Evento(pasta, pasta, log, C_UF_CCe.SP, 2, TipoCertificado_CCe.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", "123"))
        Assert.Equal(Recusa, man.MsgErro)
        Assert.Empty(Directory.GetFiles(pasta))

        ' Each Enviar call gets this evento file; all three are refused by the code check.
        Dim xml As String = Arquivo(Chave & "_CCe.xml", Evento("ID110110" & Chave & "01"))
        Assert.False(nfe.Enviar_Cce(xml, pasta, log, C_UF_CCe.SP, 2, TipoCertificado_CCe.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, "123"))
        Assert.Equal(Recusa, nfe.MsgErro)
        Assert.False(cte.Enviar_Cce(xml, pasta, log, C_UF_CCe.SP, 2, TipoCertificado_CCe.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, "123"))
        Assert.Equal(Recusa, cte.MsgErro)
        Assert.False(man.Enviar_Evento(xml, pasta, log, C_UF_CCe.SP, 2, TipoCertificado_CCe.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, "123"))
        Assert.Equal(Recusa, man.MsgErro)
        ' After three refused sends the file is unchanged and no log file was created.
        Assert.Equal(Evento("ID110110" & Chave & "01"), File.ReadAllText(xml))
        Assert.False(File.Exists(log))
    End Sub

    <Fact>
    Public Sub DownloadEConsultas_RecusamCodigoErrado()
        Dim dl As DownloadNFe.IDownloadNFe = New DownloadNFe.Ws_DownloadNFe()
        Assert.False(dl.DownloadDFe(C_UF_CCe.SP, Chave, CNPJ, TP_Ambiente_CCe.Homologacao, TipoCertificado_CCe.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", "123"))
        Assert.Equal(Recusa, dl.MsgErro)
        Assert.False(dl.DownloadNFe(CNPJ, Chave, TP_Ambiente_CCe.Homologacao, TipoCertificado_CCe.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", "123"))
        ' DownloadNFe fails with a fixed message naming DownloadDFe as the function to use
        ' instead.
        Assert.Equal("Serviço desativado pela Receita, Utilize a Função DownloadDFe", dl.MsgErro)

        Dim dest As NFeConsultaDest.iNFeConsultaDest = New NFeConsultaDest.WS_NFeConsultaDest()
        Assert.False(dest.Consultar(C_UF_CCe.SP, TP_Ambiente_CCe.Homologacao, CNPJ, "", "", "", TipoCertificado_CCe.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, "123"))
        Assert.Equal(Recusa, dest.MsgErro)
        ' The note list stays empty after a refusal.
        Assert.Equal(0, dest.Notas.Count)

        ' An empty NSU is taken as 0 rather than thrown before the check.
        Dim dist As NFeDistribuicaoDFe.iNFeDistribuicaoDFe = New NFeDistribuicaoDFe.Ws_NFeDistribuicaoDFe()
        Assert.False(dist.Consultar(C_UF_CCe.SP, TP_Ambiente_CCe.Homologacao, CNPJ, "", TipoCertificado_CCe.A1, amb.CertificadoA1, Ambiente.SenhaA1, "", False, "123"))
        Assert.Equal(Recusa, dist.MsgErro)
        Assert.Equal(0, dist.Notas.Count)
    End Sub

    <Fact>
    Public Sub Notas_AdicionaContaPercorreERemove()
        ' Notas is indexed from 1: Add appends and returns the new NotasX to fill.
        Dim notas As iNotas = New Notas()
        notas.Add().Chave = "A"
        notas.Add().Chave = "B"
        notas.Add().Chave = "C"
        Assert.Equal(3, notas.Count)

        ' Remove(2) drops B, the second; C shifts down, so index 2 then holds C and the
        ' enumeration yields A, C.
        notas.Remove(2)
        Assert.Equal(2, notas.Count)
        Assert.Equal({"A", "C"}, CType(notas, IEnumerable).Cast(Of NotasX)().Select(Function(n) n.Chave).ToArray())
        Assert.Equal("C", CType(notas, Notas)(2).Chave)
    End Sub

End Class
