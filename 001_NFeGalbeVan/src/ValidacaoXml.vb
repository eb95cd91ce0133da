Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.IO

''' <summary>
''' Part 001's counterpart of Ws_Eventos.ValidacaoXml: schema validation of the NF-e messages, with
''' the schema chosen by Tipo and Layout, and the check of the signature embedded in a signed file.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
Public Class ValidacaoXml
    Implements IValida
    Private Resultado As Boolean
    Private ArquivoLog As String

    ''' <summary>
    ''' Validates ArquivoXml against the file of the layout's schema package found in PastaSchema.
    ''' The log file is rewritten on each call: errors, or "Arquivo Validado com Sucesso".
    ''' </summary>
    Public Function ValidaNFeXml(ByVal ArquivoXml As String, _
                                 ByVal PastaSchema As String, _
                                 ByVal CaminhoArquivoLog As String, _
                                 ByVal Tipo As TP_Validacao, _
                                 ByVal Layout As NFe_Layout) As Boolean Implements IValida.ValidaNFeXml

        ArquivoLog = CaminhoArquivoLog

        If File.Exists(CaminhoArquivoLog) Then
            File.Delete(CaminhoArquivoLog)
        End If

        If Right(PastaSchema, 1) = "\" Then
            PastaSchema = Mid(PastaSchema, 1, Len(PastaSchema) - 1)
        End If

        'versao do leiaute (nfe, enviNFe, procNFe) e das mensagens (consStatServ, procCancNFe)
        Dim Versao As String = Choose(Layout + 1, "1.10", "2.00", "3.10", "4.00")
        Dim VersaoMsg As String = IIf(Layout = NFe_Layout.v1G, "1.07", Versao)
        Dim NomeArquivoSchema As String = ""

        If Tipo = TP_Validacao.NFe Then
            NomeArquivoSchema = PastaSchema & "\nfe_v" & Versao & ".xsd"
        ElseIf Tipo = TP_Validacao.Lote Then
            NomeArquivoSchema = PastaSchema & "\enviNFe_v" & Versao & ".xsd"
        ElseIf Tipo = TP_Validacao.StatusServico Then
            NomeArquivoSchema = PastaSchema & "\consStatServ_v" & VersaoMsg & ".xsd"
        ElseIf Tipo = TP_Validacao.Cabecalho Then
            NomeArquivoSchema = PastaSchema & "\cabecMsg_v1.02.xsd"
        ElseIf Tipo = TP_Validacao.ProcNFe Then
            NomeArquivoSchema = PastaSchema & "\procNFe_v" & Versao & ".xsd"
        ElseIf Tipo = TP_Validacao.ProcNFe_Cancelada And Layout <= NFe_Layout.v2G Then
            NomeArquivoSchema = PastaSchema & "\procCancNFe_v" & VersaoMsg & ".xsd"
        ElseIf Tipo = TP_Validacao.ProcNFe_Cancelada Then
            'a partir do leiaute 3.10 o cancelamento e um evento
            NomeArquivoSchema = PastaSchema & "\procEventoCancNFe_v1.00.xsd"
        ElseIf Tipo = TP_Validacao.DPEC Then
            NomeArquivoSchema = PastaSchema & "\envDPEC_v1.01.xsd"
        ElseIf Tipo = TP_Validacao.CCe Then
            NomeArquivoSchema = PastaSchema & "\CCe_v1.00.xsd"
        End If

        If Not File.Exists(NomeArquivoSchema) Then
            EscreveLog("O Arquivo " & NomeArquivoSchema & " Não Encontrado no Diretório " & PastaSchema, CaminhoArquivoLog)
            Resultado = False
            Return False
        Else
            Resultado = True
        End If

        Dim settings As XmlReaderSettings = New XmlReaderSettings()
        AddHandler settings.ValidationEventHandler, AddressOf ValidationEventHandler
        Try
            settings.ValidationType = ValidationType.Schema
            Using LeitorSchema As XmlReader = XmlReader.Create(NomeArquivoSchema)
                settings.Schemas.Add("http://www.portalfiscal.inf.br/nfe", LeitorSchema)
            End Using
            Using vr As XmlReader = XmlReader.Create(ArquivoXml, settings)
                While vr.Read()
                End While
            End Using
            ValidaNFeXml = Resultado
            If Resultado Then
                EscreveLog("Arquivo Validado com Sucesso", CaminhoArquivoLog)
            End If

        Catch e As Exception
            ValidaNFeXml = False
            EscreveLog(e.Message, ArquivoLog)
        End Try
    End Function

    Private Sub ValidationEventHandler(ByVal sender As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
        Dim msg As String = args.Message.Replace("http://www.portalfiscal.inf.br/nfe:", "")
        Resultado = False
        EscreveLog("Erro de Validação : " & msg & "(" & args.Exception.LineNumber & ")", ArquivoLog)
    End Sub

    ''' <summary>
    ''' Checks the first Signature of the file with the certificate embedded in its KeyInfo. Only the
    ''' element that holds the Signature (NFe, evento, ...) is checked, so a protocol added beside it
    ''' (nfeProc) does not count.
    ''' </summary>
    Public Function Valida_Assinatura(ByVal ArquivoXml As String) As Boolean Implements IValida.Valida_Assinatura
        Dim doc As XmlDocument = CarregaAssinado(ArquivoXml)

        Dim SignedXml As New SignedXml(doc)
        Dim nodeList As XmlNodeList = doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
        SignedXml.LoadXml(CType(nodeList(0), XmlElement))

        Dim enumerationKeyInfo As IEnumerator = SignedXml.KeyInfo.GetEnumerator()

        enumerationKeyInfo.MoveNext()
        Dim RSA_Pub As KeyInfoX509Data = enumerationKeyInfo.Current
        Dim pubCert As X509Certificate2 = RSA_Pub.Certificates(0)

        Return SignedXml.CheckSignature(pubCert.PublicKey.Key)
    End Function

    ''' <summary>
    ''' Checks that the DigestValue of the first Signature is the SHA-1 digest of the element its
    ''' Reference names, after the enveloped-signature and C14N transforms.
    ''' </summary>
    Public Function Valida_DigVal(ByVal ArquivoXml As String) As Boolean Implements IValida.Valida_DigVal
        Dim doc As XmlDocument = CarregaAssinado(ArquivoXml)
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("ds", SignedXml.XmlDsigNamespaceUrl)

        Dim Referencia As XmlElement = doc.SelectSingleNode("//ds:Signature/ds:SignedInfo/ds:Reference", ns)
        Dim Id As String = Mid(Referencia.GetAttribute("URI"), 2)
        Dim DigVal As String = Referencia.SelectSingleNode("ds:DigestValue", ns).InnerText

        'elemento assinado, sem a propria assinatura (enveloped-signature)
        Dim Elemento As New XmlDocument
        Elemento.PreserveWhitespace = True
        Elemento.LoadXml(doc.SelectSingleNode("//*[@Id='" & Id & "']").OuterXml)
        Dim Assinatura As XmlNode = Elemento.SelectSingleNode("//ds:Signature", ns)
        If Assinatura IsNot Nothing Then Assinatura.ParentNode.RemoveChild(Assinatura)

        Dim c14n As New XmlDsigC14NTransform()
        c14n.LoadInput(Elemento)
        Dim Digest As Byte() = SHA1.Create().ComputeHash(CType(c14n.GetOutput(GetType(Stream)), Stream))

        Return Convert.ToBase64String(Digest) = DigVal
    End Function

    ''' <summary>
    ''' The element that holds the file's first Signature, alone in a document, whitespace kept.
    ''' </summary>
    Private Function CarregaAssinado(ByVal ArquivoXml As String) As XmlDocument
        Dim Arquivo As New XmlDocument
        Arquivo.PreserveWhitespace = True
        Arquivo.Load(ArquivoXml)

        Dim doc As New XmlDocument
        doc.PreserveWhitespace = True
        doc.LoadXml(Arquivo.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0).ParentNode.OuterXml)
        Return doc
    End Function

End Class
