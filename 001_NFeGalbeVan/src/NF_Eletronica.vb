' Signs one section of an electronic invoice XML file in place with an XML-DSig enveloped
' signature, and exposes this to COM callers through the IAssina interface. Assinar picks a
' certificate from a PFX file or from the current user's personal store. It then pulls a
' 14-character CNPJ out of the raw text and stops unless the caller's release code matches
' mdlGeral.CodigoLiberacao for it. After that it parses the file, requires exactly one element
' with the chosen name, signs that element by its Id attribute, appends the Signature to the root
' and rewrites the file. Results come back through the return value and the MsgErro and DigVal
' properties, which keep their last values between calls.
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Security.Cryptography.Xml
Imports System.Runtime.InteropServices

''' <summary>
''' No class interface is generated, so COM clients reach the object only through IAssina, and any
''' member they need must be declared there.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
Public Class NF_Eletronica
    Implements IAssina

    ''' <summary>
    ''' Holds the last failure text; it is written only on failing paths, so after a success it
    ''' still shows the message from an earlier call.
    ''' </summary>
    Private mvarMsgErro As String
    Public Property MsgErro() As String Implements IAssina.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the DigestValue text from the last signed document; it is set only after signing and
    ''' is left unchanged when that lookup fails.
    ''' </summary>
    Private mvarDigVal As String
    Public Property DigVal() As String Implements IAssina.DigVal
        Get
            DigVal = mvarDigVal
        End Get
        Set(ByVal value As String)
            mvarDigVal = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only after the signed file has been written. Every failure returns False with
    ''' MsgErro set; an empty selection in the certificate dialog sets MsgErro and leaves the
    ''' default False. Any exception, such as a wrong PFX password, a certificate with no private
    ''' key or malformed XML, is caught and turned into False with the exception message.
    ''' </summary>
    Public Function Assinar(ByVal ArquivoXml As String, ByVal TUri As TipoUri, ByVal TPCertiticado As TipoCertificado, ByVal ArquivoCertficado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal IDLiberacao As String) As Boolean Implements IAssina.Assinar
        Dim Linha As Integer
        Dim StrCNPJ As String = ""
        Try
            'Carrega o Certificado
            Linha = 1
            Linha = 2
            Dim x509 As X509Certificate2 = New X509Certificate2
            Linha = 3
            If TPCertiticado = TipoCertificado.A1 Then
                Linha = 4
                ' Checked first so that a missing PFX gives a readable message instead of the
                ' constructor's exception.
                If Not System.IO.File.Exists(ArquivoCertficado_A1.ToString()) Then
                    Linha = 5
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertficado_A1 & ")"
                    Linha = 6
                    Assinar = False
                    Linha = 7
                    Exit Function
                End If

                Linha = 9
                ' Loads the PFX with its password; a wrong password throws and ends up in the
                ' Catch.
                x509 = New X509Certificate2(ArquivoCertficado_A1, SenhaCertificado_A1)
                Linha = 10
            ElseIf TPCertiticado = TipoCertificado.A3 Then
                Linha = 11
                x509 = New X509Certificate2
                Linha = 12
                Dim store As X509Store = New X509Store("MY", StoreLocation.CurrentUser)
                Linha = 13
                store.Open(OpenFlags.OpenExistingOnly)
                Linha = 14
                Dim Certificados As X509Certificate2Collection = store.Certificates
                Linha = 15
                ' Keeps only certificates valid at this moment, then only those whose key usage
                ' allows digital signature; the final False in each Find means chain validity is
                ' not required.
                Certificados = Certificados.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                Linha = 16
                Dim CertificadosAssinatura As X509Certificate2Collection = Certificados.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                Linha = 17


                Linha = 18
                ' An empty name shows the Windows selection dialog over the filtered certificates;
                ' single selection is enforced, so Item(0) is the one picked.
                If NomeCertificado_A3 = "" Then
                    Linha = 19
                    Dim Scollection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(CertificadosAssinatura, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Sistema Exemplo" & vbNewLine & "                                                                                Empresa Exemplo (00) 0000-0000", X509SelectionFlag.SingleSelection)
                    Linha = 20
                    If Scollection.Count = 0 Then
                        Linha = 21
                        x509.Reset()
                        Linha = 22
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Linha = 23
                        Exit Function
                    End If
                    Linha = 25
                    x509 = Scollection.Item(0)
                    Linha = 26
                    Linha = 27
                    Linha = 28

                Else

                    Linha = 29
                    ' Otherwise the name must match the subject distinguished name of a filtered
                    ' certificate, and the first match is used.
                    Dim Scollection As X509Certificate2Collection = CertificadosAssinatura.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    Linha = 30
                    If Scollection.Count = 0 Then
                        Linha = 31
                        MsgErro = "O Certificado informado: " & vbNewLine & "**//" & vbNewLine & NomeCertificado_A3 & vbNewLine & "**//" & vbNewLine & "É Inválido"
                        Linha = 32
                        x509.Reset()
                        Linha = 33
                        Assinar = False
                        Linha = 34
                        Exit Function
                    End If

                    Linha = 36
                    x509 = Scollection.Item(0)
                    Linha = 37
                    store.Close()
                    Linha = 38
                    Linha = 39
                    Linha = 40

                End If
                Linha = 41
                Linha = 42
            End If
            Linha = 43
            Linha = 44
            Dim StrTipoAss As String


            'Verifica qual tag de assinatura que será utilizada
            Linha = 45
            StrTipoAss = ""
            Linha = 46
            ' Each TipoUri value maps to the element name to sign, and infEventos maps to the
            ' singular infEvento. Any other value leaves StrTipoAss empty, and then no CNPJ is
            ' extracted.
            If TUri = TipoUri.infNFe Then StrTipoAss = "infNFe"
            Linha = 47
            If TUri = TipoUri.infCanc Then StrTipoAss = "infCanc"
            Linha = 48
            If TUri = TipoUri.infInut Then StrTipoAss = "infInut"
            Linha = 49
            If TUri = TipoUri.infDPEC Then StrTipoAss = "infDPEC"
            Linha = 491
            If TUri = TipoUri.infEventos Then StrTipoAss = "infEvento"

            Linha = 50
            'Abre o arquivo XML
            Linha = 51
            Dim objStreamReader As System.IO.StreamReader
            ' The raw text is read first because the CNPJ is found by plain string search before
            ' any XML parsing.
            objStreamReader = System.IO.File.OpenText(ArquivoXml)
            Linha = 52
            Dim StrStreamXML As String = objStreamReader.ReadToEnd()
            Linha = 53
            objStreamReader.Close()
            Linha = 541

            'Carrega a string com o conteúdo do XML

            Linha = 542
            ' Searches are case-insensitive and one-based, and Mid takes 14 characters. For infNFe
            ' a 40-character window starts at <emit>; if <CNPJ> opens at window position 7, the
            ' CNPJ is Mid(window, 13, 14). If <CNPJ> is not in the window, InStr gives 0 and the
            ' 14 characters from window position 6 are taken. A missing <emit> makes Mid start at
            ' 0, which throws.
            If StrTipoAss = "infNFe" Then
                Linha = 5421
                Dim StrConsulta = Mid(StrStreamXML, InStr(StrStreamXML, "<emit>", CompareMethod.Text), 40)
                Linha = 5422
                StrCNPJ = Mid(StrConsulta, InStr(StrConsulta, "<CNPJ>", CompareMethod.Text) + 6, 14)
                Linha = 5423
            ElseIf StrTipoAss = "infCanc" Then
                ' The value comes from inside the first <chNFe>: InStr points at its '<', and +13
                ' skips the 7-character tag plus the first 6 characters of its content.
                StrCNPJ = Mid(StrStreamXML, InStr(StrStreamXML, "<chNFe>", CompareMethod.Text) + 13, 14)
            ElseIf StrTipoAss = "infInut" Then
                ' Uses the first <CNPJ> anywhere in the file.
                StrCNPJ = Mid(StrStreamXML, InStr(StrStreamXML, "<CNPJ>", CompareMethod.Text) + 6, 14)
            ElseIf StrTipoAss = "infDPEC" Then
                Linha = 54212
                ' The window is 180 characters from <ideDec> and is searched the same way as the
                ' infNFe window.
                Dim StrConsulta = Mid(StrStreamXML, InStr(StrStreamXML, "<ideDec>", CompareMethod.Text), 180)
                Linha = 54222
                StrCNPJ = Mid(StrConsulta, InStr(StrConsulta, "<CNPJ>", CompareMethod.Text) + 6, 14)
                Linha = 54232
            ElseIf StrTipoAss = "infEvento" Then
                ' Extracted exactly as for a cancellation, from the first <chNFe>.
                StrCNPJ = Mid(StrStreamXML, InStr(StrStreamXML, "<chNFe>", CompareMethod.Text) + 13, 14)
            End If

            Linha = 543
            ' Compares against the value mdlGeral.CodigoLiberacao gives for the extracted text; a
            ' mismatch fails before the XML is parsed, so the file is untouched.
            If IDLiberacao <> mdlGeral.CodigoLiberacao(StrCNPJ) Then
                Linha = 544
                MsgErro = "Código de Liberação Inválido"
                Linha = 545
                Assinar = False
                Linha = 546
                Exit Function
            End If

            Linha = 55
            Linha = 56
            Linha = 57
            Linha = 58
            Linha = 59
            Linha = 60
            Linha = 61

            'Cria um objeto xml document
            Linha = 62
            Dim xmlDoc As New XmlDocument()
            ' With no resolver, DTDs or external entities the file refers to are not fetched
            ' during LoadXml.
            xmlDoc.XmlResolver = Nothing
            Linha = 63
            Linha = 64
            Linha = 65
            ' Insignificant whitespace is dropped on load, so the digest covers the same compact
            ' form that is later written back to the file.
            xmlDoc.PreserveWhitespace = False
            Linha = 66
            Linha = 67
            Linha = 68
            xmlDoc.LoadXml(StrStreamXML)



            Linha = 69
            Linha = 70
            Linha = 71
            ' The reference must point to exactly one element. When the tag occurs zero times or
            ' more than once, the message is set and nothing is signed.
            Dim Tag As Integer = xmlDoc.GetElementsByTagName(StrTipoAss).Count
            Linha = 72
            Linha = 73
            If Tag = 0 Then
                Linha = 74
                Linha = 75
                MsgErro = "A tag de assinatura " & StrTipoAss.Trim & " inexiste"
                Return False
                Linha = 76
                Linha = 77
                Linha = 78
            Else
                Linha = 79
                If Tag > 1 Then
                    Linha = 80
                    'Arquivo tem mais de uma tag de assinatura
                    Linha = 81
                    Linha = 82
                    MsgErro = "A tag de assinatura " & StrTipoAss.Trim & " não é unica"
                    Return False

                    Linha = 83
                    Linha = 84
                    Linha = 85
                    Linha = 86
                    Linha = 87
                    Linha = 88
                    Linha = 89
                Else
                    Linha = 90
                    'Cria o objeto de assinatura
                    Linha = 91

                    Linha = 92
                    ' Bound to xmlDoc so that the #Id reference is resolved against this document.
                    Dim signedXml As SignedXml = New SignedXml(xmlDoc)
                    Linha = 93

                    'associa a chave privada do certificado digital ao objeto de assinatura
                    Linha = 94
                    Linha = 95
                    ' PrivateKey is Nothing for a certificate without one, and ComputeSignature
                    ' then throws into the Catch.
                    signedXml.SigningKey = x509.PrivateKey
                    Linha = 96

                    'cria a referencia
                    Linha = 97
                    Linha = 98
                    Dim xmlReference As Reference = New Reference
                    Linha = 99

                    'obtem o URI
                    Linha = 100
                    Dim xmlAttributeCollection As XmlAttributeCollection
                    xmlAttributeCollection = xmlDoc.GetElementsByTagName(StrTipoAss).Item(0).Attributes
                    Linha = 101

                    'percorre todos os atributos para encontrar o id
                    Linha = 102
                    ' The name test is case-sensitive, and if the element has no Id attribute the
                    ' Uri is left unset. For Id="NFe123" the reference becomes #NFe123.
                    For Each objXmlAttribute As XmlAttribute In xmlAttributeCollection
                        Linha = 103
                        If objXmlAttribute.Name = "Id" Then
                            Linha = 104
                            xmlReference.Uri = "#" & objXmlAttribute.InnerText
                            Linha = 105
                        End If
                        Linha = 106
                    Next

                    'adiciona a primeira transformação
                    Linha = 107
                    Linha = 108
                    Linha = 109
                    ' Transforms run in the order they are added. The enveloped transform keeps
                    ' the Signature element out of the digest if it falls inside the referenced
                    ' content, and C14N then canonicalizes that content before hashing.
                    Dim envelope As XmlDsigEnvelopedSignatureTransform = New XmlDsigEnvelopedSignatureTransform
                    Linha = 110
                    xmlReference.AddTransform(envelope)
                    Linha = 111
                    'adiciona a sengunda transformação
                    Linha = 112
                    Dim canonicalization As XmlDsigC14NTransform = New XmlDsigC14NTransform
                    Linha = 113
                    xmlReference.AddTransform(canonicalization)

                    'adiciona a referencia para elemento a ser assinado
                    Linha = 114
                    Linha = 115
                    Linha = 116
                    ' RSA-SHA1 and SHA-1, as the services require; net48's defaults are SHA-256.
                    xmlReference.DigestMethod = System.Security.Cryptography.Xml.SignedXml.XmlDsigSHA1Url
                    signedXml.SignedInfo.SignatureMethod = System.Security.Cryptography.Xml.SignedXml.XmlDsigRSASHA1Url
                    signedXml.AddReference(xmlReference)

                    'adiciona as informações da chave publica do certificado digital
                    Linha = 117
                    Linha = 118
                    Linha = 119
                    Dim keyInfo As New KeyInfo
                    Linha = 120
                    Linha = 121
                    Linha = 122
                    Linha = 123
                    ' Embeds the signing certificate so a verifier can check the signature without
                    ' already holding the key.
                    keyInfo.AddClause(New KeyInfoX509Data(x509))
                    Linha = 124
                    Linha = 125

                    Linha = 126
                    signedXml.KeyInfo = keyInfo

                    'efetua assinatura
                    Linha = 127
                    Linha = 128
                    signedXml.ComputeSignature()

                    'recebe o elemento de assinatura
                    Linha = 129
                    Linha = 130
                    Linha = 131
                    Linha = 132
                    ' GetXml returns an element owned by another document, so it must be imported
                    ' into xmlDoc first; AppendChild would otherwise throw.
                    Dim xmlDigitalSignature As XmlElement = signedXml.GetXml

                    'adiciona a tag de assinatura no documento XML
                    Linha = 133
                    Linha = 134
                    Linha = 135
                    ' The Signature becomes the last child of the root element, after the signed
                    ' section.
                    xmlDoc.DocumentElement.AppendChild(xmlDoc.ImportNode(xmlDigitalSignature, True))

                    'Verifica Codigo Hash da NFe
                    Linha = 136
                    Linha = 137
                    Linha = 138
                    Linha = 139
                    Try
                        ' Takes the first DigestValue in the whole document, which is the new
                        ' signature's unless the file already held one earlier. Errors here are
                        ' ignored so that the signed file is still saved.
                        Dim DigestValues As XmlNodeList = xmlDoc.GetElementsByTagName("DigestValue")
                        DigVal = DigestValues(0).InnerText
                    Catch ex As Exception

                    End Try

                    'salva o resultado em um arquivo
                    Linha = 140
                    Linha = 141
                    Linha = 142
                    ' The original file is deleted and recreated at the trimmed path. CreateText
                    ' writes UTF-8, and InnerXml goes out as one unindented string.
                    System.IO.File.Delete(ArquivoXml)
                    Linha = 143
                    Linha = 144
                    Linha = 145
                    Dim sw As System.IO.StreamWriter = System.IO.File.CreateText(ArquivoXml.Trim)
                    Linha = 146
                    sw.Write(xmlDoc.InnerXml)
                    Linha = 147
                    sw.Close()
                    Linha = 148
                    Linha = 149
                    Linha = 150
                End If
                Linha = 151
                Linha = 152
            End If
            Linha = 153
            Linha = 154
            Assinar = True
            Linha = 155
            Linha = 156
        Catch ex As Exception
            Linha = 157
            Assinar = False
            Linha = 158
            Dim qtdline As Integer = 0
            Linha = 159
            ' Reads the text after the last "linha" in the full exception text and reports it if
            ' it is numeric, otherwise 0. For text ending "linha 42" it takes " 42" and reports
            ' 42. When "linha" is absent, LastIndexOf gives -1 and the substring starts at index
            ' 4. IIf evaluates both branches, so the substring is taken either way.
            qtdline = IIf(IsNumeric(ex.ToString.Substring(ex.ToString.LastIndexOf("linha") + 5)), ex.ToString.Substring(ex.ToString.LastIndexOf("linha") + 5), 0)
            Linha = 160
            Assinar = False
            Linha = 161
            MsgErro = ex.Message & vbNewLine & "Linha NF-e: " & qtdline
            Linha = 162
        End Try
    End Function
End Class
