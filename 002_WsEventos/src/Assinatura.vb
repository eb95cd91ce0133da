Imports System
Imports System.EventArgs
Imports System.IO
Imports System.Xml
Imports System.runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml


''' <summary>
''' Signs one event XML file in place with an A1 certificate file or an A3 certificate from the
''' user's store. Failures are reported through MsgErro rather than thrown to the caller.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> Public Class Assinatura
#Region "Declarações"

#End Region

#Region "Métodos Públicos da Classe Assinatura"
    ''' <summary>
    ''' Returns False when the A1 file is missing, when no certificate is chosen, when the A3 name
    ''' matches nothing, when infEvento is missing or not unique, or when any exception occurs.
    ''' </summary>
    Public Function Assinar(ByVal ArquivoXml As String, _
                            ByVal TUri As Ws_Eventos.TipoUri, _
                            ByVal TPCertiticado As Ws_Eventos.TipoCertificado_CCe, _
                            ByVal ArquivoCertficado_A1 As String, _
                            ByVal SenhaCertificado_A1 As String, _
                            ByVal NomeCertificado_A3 As String, _
                            ByVal IDLiberacao As String) As Boolean

        Try
            Dim xmlDoc As XmlDocument

            Dim Cert As New X509Certificate2
            Select Case TPCertiticado
                Case Is = TipoCertificado_CCe.A1
                    ' The A1 path must exist on disk before it is loaded; otherwise this returns
                    ' False with the path in MsgErro.
                    If Not File.Exists(ArquivoCertficado_A1) Then
                        MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertficado_A1 & ")"
                        Return False
                    End If
                    ' A wrong password raises an exception here, which the Catch below turns into
                    ' MsgErro.
                    Cert = New X509Certificate2(ArquivoCertficado_A1, SenhaCertificado_A1)


                Case Is = TipoCertificado_CCe.A3
                    Cert = New X509Certificate2
                    ' "MY" is the current user's personal store. OpenExistingOnly fails rather
                    ' than creating the store.
                    Dim x509Store As New X509Store("MY", StoreLocation.CurrentUser)
                    x509Store.Open(OpenFlags.OpenExistingOnly)
                    Dim CertsParaAssinar As X509Certificate2Collection = x509Store.Certificates

                    Dim CertsDisponiveis As X509Certificate2Collection = CertsParaAssinar.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                    ' Both the dialog and the name search use this list: the time-valid ones with
                    ' DigitalSignature key usage, with validOnly False so no chain check is done.
                    Dim CertsValidos As X509Certificate2Collection = CertsDisponiveis.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                    ' An empty name opens the selection dialog. Otherwise the certificate is
                    ' looked up by subject distinguished name.
                    If NomeCertificado_A3 = "" Then
                        Dim CertsSelecionados As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(CertsValidos, _
                                                                                                                   "Certificado(s) Digital(is) disponível(is)", _
                                                                                                                   "Selecione o Certificado Digital para uso no Vallerel" & vbCrLf & _
                                                                                                                   "                                                                                Fornecedor Exemplo (00) 0000-0000", X509SelectionFlag.SingleSelection)
                        'Seleciona o certificado digital para uso no aplicativo
                        If CertsSelecionados.Count = 0 Then
                            Cert.Reset()
                            MsgErro = "Nenhum Certificado foi escolhido"
                            ' Exit Function leaves the result at its default, False.
                            Exit Function
                        Else
                            Cert = CertsSelecionados.Item(0)
                        End If
                    Else

                        ' The name must equal the full subject distinguished name, compared
                        ' without regard to case. The first match is used.
                        Dim CertsEncontrados As X509Certificate2Collection = CertsValidos.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)

                        If CertsEncontrados.Count = 0 Then
                            MsgErro = "O Certificado informado: " & vbCrLf & _
                                   "**//" & vbCrLf & _
                                      NomeCertificado_A3 & vbCrLf & _
                                      "**//" & vbCrLf & _
                                      "É Inválido"
                            Cert.Reset()
                            Return (False)
                        Else
                            Cert = CertsEncontrados.Item(0)
                            'Fecha o repositório de certificados do Windows
                            x509Store.Close()
                        End If
                    End If
            End Select

            '########## Assinará a CARTA DE CORREÇÃO
            Dim TagAssinatura As String = ""

            ' Only Carta_Correcao sets a tag. For any other TUri the tag stays empty.
            Select Case TUri
                   Case TipoUri.Carta_Correcao
                       ' Para efeitos de normalização, o Id deve ser usado nas consultas à SEFAZ
                       ' Para mas informações vide item 6.11.3 do Manual de Integração (NT2009.006 v.4.3 Outubro/2009 )
                       TagAssinatura = "infEvento"
               End Select

            'Carrega o arquivo XML gerado
            Dim objArqXmlLeitor As StreamReader
            ' The whole file is read into memory first, because the same path is deleted and
            ' rewritten below.
            objArqXmlLeitor = File.OpenText(ArquivoXml)
            Dim xmltexto As String
            xmltexto = objArqXmlLeitor.ReadToEnd()
            objArqXmlLeitor.Close()

            Dim NJ As Integer = 0

                xmlDoc = New XmlDocument()

                'Carrega o Arquivo XML na Classe de XML para depois assina-lo
                xmlDoc.PreserveWhitespace = False
                ' With PreserveWhitespace False, insignificant whitespace is dropped before
                ' signing, so the file written below has the same layout as the signed content.
                xmlDoc.LoadXml(xmltexto)

                ' The element to sign must occur exactly once. Zero gives NJ 4 and more than one
                ' gives NJ 5; in both cases the file is not touched.
                Dim QtdeElementos As Integer = xmlDoc.GetElementsByTagName(TagAssinatura).Count

                If QtdeElementos = 0 Then
                    NJ = 4
                    MsgErro = "A tag de assinatura " & TagAssinatura.Trim() & " inexiste"

                ElseIf QtdeElementos > 1 Then

                    NJ = 5
                    MsgErro = "A tag de assinatura " & TagAssinatura.Trim() & " não é unica"

                Else

                    'Pega o elemento documento a ser assinado
                    Dim SignedXml As New SignedXml(xmlDoc)

                    'Adiciona a Chave a ser utilizada para assinar no documento
                    SignedXml.SigningKey = Cert.PrivateKey
                    ' RSA-SHA1 and SHA-1, as the services require; net48's defaults are SHA-256.
                    SignedXml.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA1Url

                    'Id do objeto a ser assinado
                    Dim reference As Reference

                    'Cria a Referencia do objeto a ser assinado
                    reference = New Reference()

                    'pega o valor do id que será assinado
                    Dim Atributos As XmlAttributeCollection = xmlDoc.GetElementsByTagName(TagAssinatura).Item(0).Attributes

                    ' Only an attribute named exactly "Id" sets the reference. For example,
                    ' Id="ID123" gives the URI "#ID123".
                    For Each Atributo As XmlAttribute In Atributos
                        If (Atributo.Name = "Id") Then
                            reference.Uri = "#" & Atributo.InnerText
                        End If
                    Next

                    'Adiciona o tipo do objeto a ser assinado
                    Dim xmlEnvp As New XmlDsigEnvelopedSignatureTransform()
                    ' The enveloped transform keeps the Signature element out of its own digest,
                    ' because the signature is added to the same document. It must come before
                    ' canonicalization.
                    reference.AddTransform(xmlEnvp)

                    'Adiciona a canonicalização do objeto a ser assinado
                    Dim xmlDSigC14NTransform As New XmlDsigC14NTransform
                    ' Inclusive C14N without comments.
                    reference.AddTransform(xmlDSigC14NTransform)

                    'Adiciona a referencia a ser assinada
                    reference.DigestMethod = SignedXml.XmlDsigSHA1Url
                    SignedXml.AddReference(reference)

                    'Cria a informação do Certificado a ser assinado
                    Dim keyInfo As New KeyInfo

                    'Adiciona o certificado no objeto a ser assinado
                    keyInfo.AddClause(New KeyInfoX509Data(Cert))

                    'Adiciona as informações do certificado ao documento a ser assinado
                    SignedXml.KeyInfo = keyInfo

                    'Computa a assinatura
                    SignedXml.ComputeSignature()

                    'Pega a representação XML da assinatura digital
                    Dim xmlDigitalSignature = SignedXml.GetXml()

                    'Adiciona o elemento ao documento a ser retornado
                    xmlDoc.DocumentElement.AppendChild(xmlDoc.ImportNode(xmlDigitalSignature, True))

                    File.Delete(ArquivoXml)

                    Dim objStreamWriter As StreamWriter
                    objStreamWriter = File.CreateText(ArquivoXml.Trim)
                    ' InnerXml is written without indentation. CreateText writes UTF-8 without a
                    ' byte order mark.
                    objStreamWriter.Write(xmlDoc.InnerXml)
                    objStreamWriter.Close()

                End If

            Return (NJ = 0)

        Catch ex As Exception
            Assinar = False
            Dim Linha As Integer = 0
            ' Takes the text after the last "linha" in the exception text. For example, text
            ' ending in "linha 37" yields 37, and non-numeric text yields 0.
            Linha = IIf(Not IsNumeric(ex.ToString.Substring(ex.ToString.LastIndexOf("linha") + 5)), 0, ex.ToString.Substring(ex.ToString.LastIndexOf("linha") + 5))
            Assinar = False
            MsgErro = ex.Message & vbCrLf & "Linha NF-e: " & Linha
        End Try

    End Function
#End Region

#Region "Metodos GET / SET"
    Private mvarMsgErro As String
    ''' <summary>
    ''' Holds the last error message. It is never cleared on success, so read it only after a False
    ''' result.
    ''' </summary>
    Property MsgErro As String
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property
#End Region

End Class
