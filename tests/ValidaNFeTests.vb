Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml

''' <summary>
''' Part 001's Iinfo and IValida (Info, ValidacaoXml). Both libraries have root types IValida,
''' TP_Validacao and ValidacaoXml, so names are qualified.
''' </summary>
<Collection("Ambiente")>
Public Class ValidaNFeTests
    Private ReadOnly amb As Ambiente

    Public Sub New(ByVal amb As Ambiente)
        Me.amb = amb
    End Sub

    <Fact>
    Public Sub VersaoDLL_DevolveAVersaoDaPropriaBiblioteca()
        ' The result must be the four-part Version of the assembly that holds Info.
        Dim i As NFe_GalbeVan.Iinfo = New NFe_GalbeVan.Info()
        Assert.Equal(GetType(NFe_GalbeVan.Info).Assembly.GetName().Version.ToString(), i.VersaoDLL())
    End Sub

    ''' <summary>
    ''' Builds a minimal schema in the NFe namespace whose root must hold exactly one string child
    ''' of the given name, so a document with any other child fails.
    ''' </summary>
    Private Shared Function Esquema(ByVal Raiz As String, ByVal Filho As String) As String
        Return "<xs:schema xmlns:xs='http://www.w3.org/2001/XMLSchema' targetNamespace='http://www.portalfiscal.inf.br/nfe' elementFormDefault='qualified'>" &
               "<xs:element name='" & Raiz & "'><xs:complexType><xs:sequence><xs:element name='" & Filho & "' type='xs:string'/></xs:sequence></xs:complexType></xs:element></xs:schema>"
    End Function

    ''' <summary>
    ''' The schema file name depends on both the validation type and the layout. Each row writes
    ''' only the file for its own pair.
    ''' </summary>
    <Theory>
    <InlineData(NFe_GalbeVan.TP_Validacao.NFe, NFe_GalbeVan.NFe_Layout.v2G, "nfe_v2.00.xsd", "NFe", "infNFe")>
    <InlineData(NFe_GalbeVan.TP_Validacao.StatusServico, NFe_GalbeVan.NFe_Layout.v1G, "consStatServ_v1.07.xsd", "consStatServ", "xServ")>
    Public Sub ValidaNFeXml_UsaOEsquemaDoTipoEDoLeiauteEEscreveOLog(ByVal Tipo As NFe_GalbeVan.TP_Validacao, ByVal Layout As NFe_GalbeVan.NFe_Layout, ByVal NomeEsquema As String, ByVal Raiz As String, ByVal Filho As String)
        Dim pasta As String = amb.NovaPasta()
        File.WriteAllText(Path.Combine(pasta, NomeEsquema), Esquema(Raiz, Filho))
        Dim valido As String = Path.Combine(pasta, "valido.xml")
        Dim invalido As String = Path.Combine(pasta, "invalido.xml")
        Dim log As String = Path.Combine(pasta, "log.txt")
        File.WriteAllText(valido, "<" & Raiz & " xmlns='http://www.portalfiscal.inf.br/nfe'><" & Filho & ">1</" & Filho & "></" & Raiz & ">")
        File.WriteAllText(invalido, "<" & Raiz & " xmlns='http://www.portalfiscal.inf.br/nfe'><outro>1</outro></" & Raiz & ">")
        Dim v As NFe_GalbeVan.IValida = New NFe_GalbeVan.ValidacaoXml()

        ' Here the folder is passed with a trailing backslash, and below without one. Both find
        ' the schema, since the next failure is a validation error, not a missing file.
        Assert.True(v.ValidaNFeXml(valido, pasta & "\", log, Tipo, Layout))
        ' After trimming, the log equals the success text exactly, so a successful run leaves
        ' nothing else in it.
        Assert.Equal("Arquivo Validado com Sucesso", File.ReadAllText(log).Trim())

        Assert.False(v.ValidaNFeXml(invalido, pasta, log, Tipo, Layout))
        Assert.Contains("Erro de Validação", File.ReadAllText(log))

        ' another layout looks for another file of the folder
        Assert.False(v.ValidaNFeXml(valido, pasta, log, Tipo, NFe_GalbeVan.NFe_Layout.v4G))
        ' The v4G layout looks for a name ending in _v4.00.xsd. No such file is in the folder, and
        ' the log must say so.
        Assert.Contains("_v4.00.xsd Não Encontrado", File.ReadAllText(log))
    End Sub

    ''' <summary>
    ''' An NFe signed by the test itself as NF-e signs it: RSA-SHA1, Reference to infNFe's Id,
    ''' enveloped + C14N, SHA-1 digest, certificate in KeyInfo.
    ''' </summary>
    Private Function NFeAssinada(ByVal Arquivo As String) As XmlDocument
        Dim cert As New X509Certificate2(amb.CertificadoA1, Ambiente.SenhaA1)
        ' PreserveWhitespace keeps the text exactly as signed, so saving and reloading does not
        ' change the digest input.
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml("<NFe xmlns=""http://www.portalfiscal.inf.br/nfe""><infNFe Id=""NFe35120111222333000181550010000000011000000010"" versao=""2.00"">" &
                    "<emit><CNPJ>11222333000181</CNPJ></emit><total><vNF>10.00</vNF></total></infNFe></NFe>")
        Dim sx As New SignedXml(doc) With {.SigningKey = cert.PrivateKey}
        sx.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA1Url
        ' The reference is "#" plus infNFe's Id, which must match that attribute exactly for
        ' ComputeSignature to find the element.
        Dim ref As New Reference("#NFe35120111222333000181550010000000011000000010") With {.DigestMethod = SignedXml.XmlDsigSHA1Url}
        ref.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        ref.AddTransform(New XmlDsigC14NTransform())
        sx.AddReference(ref)
        sx.KeyInfo = New KeyInfo()
        sx.KeyInfo.AddClause(New KeyInfoX509Data(cert))
        sx.ComputeSignature()
        ' The Signature becomes the last child of NFe. The enveloped transform removes it from the
        ' digest input, so adding it leaves the digest valid.
        doc.DocumentElement.AppendChild(doc.ImportNode(sx.GetXml(), True))
        ' The document is saved for the validator and returned so the test can alter it in memory
        ' later.
        doc.Save(Arquivo)
        Return doc
    End Function

    <Fact>
    Public Sub Valida_AssinaturaEDigVal_AceitamOArquivoAssinadoERecusamOAlterado()
        Dim pasta As String = amb.NovaPasta()
        Dim arquivo As String = Path.Combine(pasta, "nfe.xml")
        Dim doc As XmlDocument = NFeAssinada(arquivo)
        Dim v As NFe_GalbeVan.IValida = New NFe_GalbeVan.ValidacaoXml()

        Assert.True(v.Valida_Assinatura(arquivo))
        Assert.True(v.Valida_DigVal(arquivo))

        ' the signed content altered: neither the digest nor the signature holds
        File.WriteAllText(arquivo, File.ReadAllText(arquivo).Replace("10.00", "99.00"))
        Assert.False(v.Valida_DigVal(arquivo))
        Assert.False(v.Valida_Assinatura(arquivo))

        ' only the SignatureValue altered: the digest still matches, the signature does not
        Dim valor As XmlNode = doc.GetElementsByTagName("SignatureValue")(0)
        Dim bytes As Byte() = Convert.FromBase64String(valor.InnerText)
        ' XOR with 1 flips the lowest bit of the first byte. This breaks the RSA check and leaves
        ' valid base64.
        bytes(0) = bytes(0) Xor CByte(1)
        valor.InnerText = Convert.ToBase64String(bytes)
        doc.Save(arquivo)
        Assert.True(v.Valida_DigVal(arquivo))
        Assert.False(v.Valida_Assinatura(arquivo))
    End Sub

End Class
