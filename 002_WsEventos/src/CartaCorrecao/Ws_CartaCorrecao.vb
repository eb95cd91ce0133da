Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema
Namespace CartaCorrecao
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class Ws_CartaCorrecao
    Implements ICartaCorrecao

#Region "Propriedades"
    ''' <summary>
    ''' The getter returns the stored text as a 14-digit zero-padded number, so "123" reads as
    ''' "00000000000123". Text that CLng cannot convert makes every read throw InvalidCastException,
    ''' which the calling methods catch and report through MsgErro.
    ''' </summary>
    Public Property idLote() As String Implements ICartaCorrecao.idLote
        Get
            idLote = Format(CLng(mvaridLote), "00000000000000")
        End Get
        Set(ByVal Value As String)
            ' The raw text is stored as given, and the padding happens only on read.
            mvaridLote = Value
        End Set
    End Property
    Private mvaridLote As String
    ''' <summary>
    ''' This issuing-body code is written into the event and, unchanged, into the retEvento that
    ''' Exportar_CCe builds. The body code from the response is kept separately in Lote_cOrgao.
    ''' </summary>
    Property cOrgao() As String Implements ICartaCorrecao.cOrgao
        Get
            cOrgao = mvarcOrgao
        End Get
        Set(ByVal Value As String)
            mvarcOrgao = Value
        End Set
    End Property
    Private mvarcOrgao As String
    Public Property Lote_cOrgao() As String Implements ICartaCorrecao.Lote_cOrgao
        Get
            Lote_cOrgao = mvarLote_cOrgao
        End Get
        Set(ByVal Value As String)
            mvarLote_cOrgao = Value
        End Set
    End Property
    Private mvarLote_cOrgao As String
    ''' <summary>
    ''' The caller sets this before Gerar_CCe. Enviar_Cce then overwrites it with the event-level
    ''' tpAmb from the response, so Exportar_CCe writes the value the service returned.
    ''' </summary>
    Public Property tpAmb() As String Implements ICartaCorrecao.tpAmb
        Get
            tpAmb = mvartpAmb
        End Get
        Set(ByVal Value As String)
            mvartpAmb = Value
        End Set
    End Property
    Private mvartpAmb As String
    Public Property CNPJ() As String Implements ICartaCorrecao.CNPJ
        Get
            CNPJ = mvarCNPJ
        End Get
        Set(ByVal Value As String)
            mvarCNPJ = Value
        End Set
    End Property
    Private mvarCNPJ As String
    ''' <summary>
    ''' The access key names the output file as chNFe &amp; "_CCe.xml" and is also part of the event
    ''' Id.
    ''' </summary>
    Public Property chNFe() As String Implements ICartaCorrecao.chNFe
        Get
            chNFe = mvarchNFe
        End Get
        Set(ByVal Value As String)
            mvarchNFe = Value
        End Set
    End Property
    Private mvarchNFe As String
    Public Property dhEvento() As String Implements ICartaCorrecao.dhEvento
        Get
            dhEvento = mvardhEvento
        End Get
        Set(ByVal Value As String)
            mvardhEvento = Value
        End Set
    End Property
    Private mvardhEvento As String
    Public Property tpEvento() As String Implements ICartaCorrecao.tpEvento
        Get
            tpEvento = mvartpEvento
        End Get
        Set(ByVal Value As String)
            mvartpEvento = Value
        End Set
    End Property
    Private mvartpEvento As String
    ''' <summary>
    ''' The getter pads to two digits, so "1" reads as "01". This padded form goes into the
    ''' infEvento Id, while the element bodies apply CInt to it and write a plain 1. Values of 100
    ''' or more are not cut and read as three digits.
    ''' </summary>
    Public Property nSeqEvento() As String Implements ICartaCorrecao.nSeqEvento
        Get
            nSeqEvento = Format(CLng(mvarnSeqEvento), "00")
        End Get
        Set(ByVal Value As String)
            mvarnSeqEvento = Value
        End Set
    End Property
    Private mvarnSeqEvento As String
    Public Property verEvento() As String Implements ICartaCorrecao.verEvento
        Get
            verEvento = mvarverEvento
        End Get
        Set(ByVal Value As String)
            mvarverEvento = Value
        End Set
    End Property
    Private mvarverEvento As String
    Private mvarxCondicaoUso As String
    Public Property xCorrecao() As String Implements ICartaCorrecao.xCorrecao
        Get
            xCorrecao = mvarxCorrecao
        End Get
        Set(ByVal Value As String)
            mvarxCorrecao = Value
        End Set
    End Property
    Private mvarxCorrecao As String
    ''' <summary>
    ''' Holds the reason for the last False result from any of the three methods. It is not cleared
    ''' on success, so it only means something after a False return.
    ''' </summary>
    Public Property MsgErro() As String Implements ICartaCorrecao.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal Value As String)
            mvarMsgErro = Value
        End Set
    End Property
    Private mvarMsgErro As String
    ''' <summary>
    ''' Receives the whole rebuilt retEnvEvento response text from Enviar_Cce.
    ''' </summary>
    Public Property MsgRetorno() As String Implements ICartaCorrecao.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal Value As String)
            mvarMsgRetorno = Value
        End Set
    End Property
    Private mvarMsgRetorno As String
    Property verAplic() As String Implements ICartaCorrecao.verAplic
        Get
            verAplic = mvarverAplic
        End Get
        Set(ByVal Value As String)
            mvarverAplic = Value
        End Set
    End Property
    Private mvarverAplic As String
    ''' <summary>
    ''' The registration timestamp is read from the response and copied into retEvento by
    ''' Exportar_CCe.
    ''' </summary>
    Property dhRegEvento() As String Implements ICartaCorrecao.dhRegEvento
        Get
            dhRegEvento = mvardhRegEvento
        End Get
        Set(ByVal Value As String)
            mvardhRegEvento = Value
        End Set
    End Property
    Private mvardhRegEvento As String
    Property xMotivo() As String Implements ICartaCorrecao.xMotivo
        Get
            xMotivo = mvarxMotivo
        End Get
        Set(ByVal Value As String)
            mvarxMotivo = Value
        End Set
    End Property
    Private mvarxMotivo As String
    ''' <summary>
    ''' The Lote_ properties hold the first occurrence of each element in the response (the lot
    ''' level). The matching unprefixed properties hold the second occurrence (the event level).
    ''' </summary>
    Public Property Lote_xMotivo() As String Implements ICartaCorrecao.Lote_xMotivo
        Get
            Lote_xMotivo = mvarLote_xMotivo
        End Get
        Set(ByVal Value As String)
            mvarLote_xMotivo = Value
        End Set
    End Property
    Private mvarLote_xMotivo As String
    ''' <summary>
    ''' "135" is the only value that makes Enviar_Cce read xEvento and nProt. Any other value clears
    ''' both.
    ''' </summary>
    Property Cstat() As String Implements ICartaCorrecao.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal Value As String)
            mvarCstat = Value
        End Set
    End Property
    Private mvarCstat As String
    Public Property Lote_Cstat() As String Implements ICartaCorrecao.Lote_Cstat
        Get
            Lote_Cstat = mvarLote_Cstat
        End Get
        Set(ByVal Value As String)
            mvarLote_Cstat = Value
        End Set
    End Property
    Private mvarLote_Cstat As String
    ''' <summary>
    ''' Gerar_CCe sets this to the event file path before signing, so it holds the path even when
    ''' signing or validation later fails.
    ''' </summary>
    Public Property XmlGerado() As String Implements ICartaCorrecao.XmlGerado
        Get
            XmlGerado = mvarXmlGerado
        End Get
        Set(ByVal Value As String)
            mvarXmlGerado = Value
        End Set
    End Property
    Private mvarXmlGerado As String
    ''' <summary>
    ''' The protocol number is empty whenever the event status was not "135".
    ''' </summary>
    Public Property nProt() As String Implements ICartaCorrecao.nProt
        Get
            nProt = mvarnProt
        End Get
        Set(ByVal Value As String)
            mvarnProt = Value
        End Set
    End Property
    Private mvarnProt As String
    Public Property xEvento() As String Implements ICartaCorrecao.xEvento
        Get
            xEvento = mvarxEvento
        End Get
        Set(ByVal Value As String)
            mvarxEvento = Value
        End Set
    End Property
    Private mvarxEvento As String
#End Region

    ''' <summary>
    ''' Builds the event XML from the properties and writes it under PastaDestino. It then has
    ''' Assinatura sign that file and validates it against the correction-letter event schema. The
    ''' event goes to disk first because both Assinar and ValidaXml take a file path, not a string.
    ''' The result is True only when the release code, signing, schema validation and idLote check
    ''' all pass.
    ''' </summary>
    Public Function Gerar_CCe(ByVal PastaDestino As String, ByVal PastaSchema As String, _
                            ByVal CaminhoArquivoLog As String, _
                            ByVal UF As C_UF_CCe, ByVal Ambiente As Integer, ByVal TpCertificado As TipoCertificado_CCe, ByVal ArquivoCertificado_A1 As String, _
                            ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, _
                            ByVal IDLiberacao As String) As Boolean Implements ICartaCorrecao.Gerar_CCe
        Try
            ' The fixed literal passes for any CNPJ. Otherwise IDLiberacao must equal what
            ' CodigoLiberacao returns for the current CNPJ. The check runs before any file is
            ' touched.
            If IDLiberacao <> "CODIGO_LIBERACAO_MESTRE" AndAlso IDLiberacao <> CodigoLiberacao(CNPJ) Then
                MsgErro = "Código de Liberação Inválido Para o CNPJ: " & CNPJ
                Return False
            End If


            ' This fixed conditions-of-use text is inserted into xCondUso without escaping, so it
            ' must stay free of XML special characters.
            Dim xCondUso As String = "A Carta de Correcao e disciplinada pelo paragrafo 1o-A do art. 7o do Convenio S/N, " & _
                            "de 15 de dezembro de 1970 e pode ser utilizada para regularizacao de erro ocorrido na emissao de documento fiscal, desde que o erro nao esteja relacionado com: " & _
                            "I - as variaveis que determinam o valor do imposto tais como: base de calculo, aliquota, diferenca de preco, quantidade, valor da operacao ou da prestacao; " & _
                            "II - a correcao de dados cadastrais que implique mudanca do remetente ou do destinatario; " & _
                            "III - a data de emissao ou de saida."

            Dim msg As String
            msg = ""
            ' The XML is built by plain concatenation. Only xCorrecao is escaped, so the other
            ' properties must already be XML-safe text. No XML declaration is written before the
            ' root.
            msg = msg & "<evento xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.00"">"
            ' The Id is "ID" followed by tpEvento, chNFe and the two-digit nSeqEvento. For
            ' example, a sequence of "1" contributes "01" here, while the nSeqEvento element
            ' receives 1.
            msg = msg & "<infEvento Id=""ID" & tpEvento & chNFe & nSeqEvento & """>"
            msg = msg & "<cOrgao>" & cOrgao & "</cOrgao>"
            msg = msg & "<tpAmb>" & tpAmb & "</tpAmb>"
            msg = msg & "<CNPJ>" & CNPJ & "</CNPJ>"
            msg = msg & "<chNFe>" & chNFe & "</chNFe>"
            msg = msg & "<dhEvento>" & dhEvento & "</dhEvento>"
            msg = msg & "<tpEvento>" & tpEvento & "</tpEvento>"
            msg = msg & "<nSeqEvento>" & CInt(nSeqEvento) & "</nSeqEvento>"
            msg = msg & "<verEvento>" & verEvento & "</verEvento>"
            msg = msg & "<detEvento versao=""" & verEvento & """>"
            msg = msg & "<descEvento>Carta de Correcao</descEvento>"
            ' SecurityElement.Escape turns <, >, &, " and ' into entities, so free text in the
            ' correction cannot break the document.
            msg = msg & "<xCorrecao>" & System.Security.SecurityElement.Escape(xCorrecao) & "</xCorrecao>"
            msg = msg & "<xCondUso>" & xCondUso & "</xCondUso>"
            msg = msg & "</detEvento>"
            msg = msg & "</infEvento>"
            msg = msg & "</evento>"
            ' Any existing file with the same name is deleted and replaced, so a new correction
            ' for the same access key overwrites the previous file.
            Dim caminhoArquivo As String = PastaDestino & "\" & chNFe & "_CCe.xml"
            XmlGerado = caminhoArquivo
            If File.Exists(caminhoArquivo) Then
                Call File.Delete(caminhoArquivo)
            End If
            ' Close flushes the writer, so the signer that follows reads the complete file.
            Dim oWrite As New StreamWriter(caminhoArquivo, False)
            oWrite.WriteLine(msg)
            oWrite.Close()
            'Realiza a Assinatura do Arquivo
            Dim ass As New Assinatura
            ' Assinar receives the path together with the A1 file and password or the A3 name,
            ' chosen by TpCertificado. Validation afterwards reads the same path.
            If Not ass.Assinar(caminhoArquivo, TipoUri.Carta_Correcao, TpCertificado, _
                ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3 _
                , IDLiberacao) Then
                MsgErro = "Falha na Assinatura do Arquivo"
                ' The earlier log is deleted so that the log holds only this failure message.
                If File.Exists(CaminhoArquivoLog) Then
                    Call File.Delete(CaminhoArquivoLog)
                End If
                Call EscreveLog(MsgErro, CaminhoArquivoLog)
                Return False
            End If
            'Realiza a Validação do Arquivo XML
            Dim val As New ValidacaoXml
            ' Or does not short-circuit, so ValidaXml runs even when idLote is zero, and an idLote
            ' that cannot be converted throws into the Catch. For example, an idLote of "0" reads
            ' as "00000000000000", CLng gives 0, and the run fails.
            If Not val.ValidaXml(caminhoArquivo, PastaSchema, CaminhoArquivoLog, TP_Validacao.CCe_NFe) Or CLng(idLote) = 0 Then
                ' For a zero idLote, the log that ValidaXml wrote is discarded and replaced with
                ' the idLote message alone.
                If CLng(idLote) = 0 Then
                    If File.Exists(CaminhoArquivoLog) Then
                        Call File.Delete(CaminhoArquivoLog)
                    End If
                    Call EscreveLog("Campo idLote Inválido", CaminhoArquivoLog)
                End If
                MsgErro = "Falha na Validação"
                Return False
            End If
            Return True
        Catch ex As System.Exception
            ' Any exception, including one from converting idLote, ends as False with the
            ' exception text in MsgErro.
            Gerar_CCe = False
            MsgErro = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Expects ArquivoXml to be the signed event left by Gerar_CCe. It wraps that event in an
    ''' envEvento lot carrying idLote, overwrites the same file with the lot and validates it. It
    ''' then picks a certificate and chooses the endpoint from Ambiente, UF and Contingencia.
    ''' Finally it sends the lot and parses the reply into the Lote_ and event-level properties that
    ''' Exportar_CCe later writes out.
    ''' </summary>
    Public Function Enviar_Cce(ByVal ArquivoXml As String, ByVal PastaSchema As String, _
                           ByVal CaminhoArquivoLog As String, _
                            ByVal UF As C_UF_CCe, ByVal Ambiente As Integer, ByVal TpCertificado As TipoCertificado_CCe, ByVal ArquivoCertificado_A1 As String, _
                           ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contingencia As Boolean, _
                           ByVal IDLiberacao As String) As Boolean Implements ICartaCorrecao.Enviar_Cce
        Dim Ws As New Ws_Eventos.n_RecepcaoEvento.RecepcaoEvento
        Dim XmlNFE As New XmlDocument
        Try
            ''Instancia o XML para Realizar a Leitura do arquivo
            Dim xmlReader As XmlTextReader = New XmlTextReader(ArquivoXml)
            ' With XmlResolver set to Nothing, loading never fetches external DTDs or entities.
            xmlReader.XmlResolver = Nothing
            ''Instancia o XML para Manipulação
            Dim XmlEnvio As New XmlDocument
            XmlEnvio.Load(xmlReader)
            xmlReader.Close()
            Dim msg As String
            msg = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
            msg += "<envEvento xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.00"">"
            msg += "<idLote>" & idLote & "</idLote>"
            ' InnerXml places the whole signed event, signature included, inside envEvento. The
            ' idLote before it is in its padded 14-digit form.
            msg += XmlEnvio.InnerXml
            msg += "</envEvento>"
            XmlEnvio = Nothing
            ' This is the same release-code rule as in Gerar_CCe. It runs after the file is read
            ' but before it is overwritten, so a rejected code leaves the file as it was.
            If IDLiberacao <> "CODIGO_LIBERACAO_MESTRE" AndAlso IDLiberacao <> CodigoLiberacao(CNPJ) Then
                MsgErro = "Código de Liberação Inválido Para o CNPJ: " & CNPJ
                Return False
            End If

            ' The event file is replaced by the lot. From here on the file holds envEvento, which
            ' is the shape Exportar_CCe later strips back.
            If File.Exists(ArquivoXml) Then
                Call File.Delete(ArquivoXml)
            End If
            Dim oWrite As New StreamWriter(ArquivoXml, False)
            oWrite.WriteLine(msg)
            oWrite.Close()

            Dim val As New ValidacaoXml
            ' The lot is validated against the lot schema. The zero-idLote check and the log
            ' handling match Gerar_CCe.
            If Not val.ValidaXml(ArquivoXml, PastaSchema, CaminhoArquivoLog, TP_Validacao.Lote_CCe) Or CLng(idLote) = 0 Then

                If CLng(idLote) = 0 Then
                    If File.Exists(CaminhoArquivoLog) Then
                        Call File.Delete(CaminhoArquivoLog)
                    End If
                    Call EscreveLog("Campo idLote Inválido", CaminhoArquivoLog)
                End If
                MsgErro = "Falha na Validação"
                Return False
            End If
            ''Instancia novamente o XML para Realizar a Leitura do arquivo
            Dim xmlReaderLote As XmlTextReader = New XmlTextReader(ArquivoXml)
            xmlReaderLote.XmlResolver = Nothing

            ''Instancia o XML para Manipulação
            Dim _xml As New XmlDocument
            _xml.Load(xmlReaderLote)
            xmlReaderLote.Close()


            'Escolhe o Certificado Digital
            Dim Certificado As New X509Certificate2
            ' For A1, the certificate is loaded from the file with its password. A missing file is
            ' reported through MsgErro instead of throwing.
            If TpCertificado = TipoCertificado_CCe.A1 Then
                If Not File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If
                Certificado = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado_CCe.A3 Then
                Certificado = New X509Certificate2()
                ' For A3, the current user's personal store is searched. Certificates valid now
                ' are kept, then those with the digital-signature key usage. Passing False to Find
                ' means the certificate chain is not checked.
                Dim store As X509Store = New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim scollection As X509Certificate2Collection = store.Certificates
                Dim CertsValidos As X509Certificate2Collection = scollection.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                Dim CertsAssinatura As X509Certificate2Collection = CertsValidos.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                ' With no name given, a single-selection dialog is shown, so this branch needs an
                ' interactive session. Cancelling leaves an empty collection, and the method
                ' returns False.
                If NomeCertificado_A3 = "" Then
                    Dim CertsSelecionados As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(CertsAssinatura, "Certificado(s) Digital(is) disponível(is)", "Selecione o " _
                    & "Certificado Digital para uso no Vallerel" & vbCrLf & "                                                                                Empresa Exemplo (00) 0000-0000", X509SelectionFlag.SingleSelection)
                    If CertsSelecionados.Count = 0 Then
                        Certificado.Reset()
                        MsgErro = ("Nenhum Certificado foi escolhido")
                        Return False
                    Else
                        Certificado = CertsSelecionados.Item(0)
                    End If
                Else
                    ' With a name given, it must match the subject distinguished name, and the
                    ' first match is used.
                    Dim CertsEncontrados As X509Certificate2Collection = CertsAssinatura.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If CertsEncontrados.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        Certificado.Reset()
                        Return False
                    Else
                        Certificado = CertsEncontrados.Item(0)
                    End If
                    store.Close()
                End If
            End If
            ' Each UF value maps to one URL per environment, and several UFs share the SVAN or
            ' SVRS services. When Contingencia is True, its URL replaces whatever the UF chose,
            ' because it is assigned last.
            If Ambiente = TP_Ambiente_CCe.Homologacao Then
                If UF = C_UF_CCe.AM Then
                    Ws.Url = "https://homnfe.sefaz.am.gov.br/services2/services/RecepcaoEvento"
                End If
                If UF = C_UF_CCe.BA Then
                    Ws.Url = "https://hnfe.sefaz.ba.gov.br/webservices/sre/recepcaoevento.asmx"
                End If
                '-------------------------------------------
                If UF = C_UF_CCe.CE Then
                    Ws.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/RecepcaoEvento"
                End If
                '-------------------------------------------
                If UF = C_UF_CCe.GO Then
                    Ws.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/RecepcaoEvento?wsdl"
                End If
                '-------------------------------------------
                If UF = C_UF_CCe.MT Then
                    Ws.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/RecepcaoEvento?wsdl"
                End If
                '-------------------------------------------
                If UF = C_UF_CCe.MS Then
                    Ws.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services2/RecepcaoEvento?wsdl"
                End If
                '-------------------------------------------
                If UF = C_UF_CCe.MG Then
                    Ws.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeRecepcaoEvento"
                End If
                '-------------------------------------------
                If UF = C_UF_CCe.PR Then
                    Ws.Url = "https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeRecepcaoEvento?wsdl"
                End If
                '-------------------------------------------
                If UF = C_UF_CCe.PE Then
                    Ws.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/RecepcaoEvento"
                End If
                '-------------------------------------------
                If UF = C_UF_CCe.RS Then
                    Ws.Url = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.SP Then
                    Ws.Url = "https://homologacao.nfe.fazenda.sp.gov.br/ws/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.RN_SVAN Then
                    Ws.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                End If
                If UF = C_UF_CCe.PA_SVAN Then
                    Ws.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                End If
                If UF = C_UF_CCe.MA_SVAN Then
                    Ws.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                End If
                '--------------------------------
                If UF = C_UF_CCe.AC_SVRS Then
                    Ws.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.AP_SVRS Then
                    Ws.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.ES_SVRS Then
                    Ws.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.DF_SVRS Then
                    Ws.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.PB_SVRS Then
                    Ws.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.RJ_SVRS Then
                    Ws.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.SC_SVRS Then
                    Ws.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.RO_SVRS Then
                    Ws.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                '--------------------------------
                If Contingencia Then
                    Ws.Url = "https://hom.nfe.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                End If
            End If
            If Ambiente = TP_Ambiente_CCe.Producao Then
                If UF = C_UF_CCe.AM Then
                    Ws.Url = "https://nfe.sefaz.am.gov.br/services2/services/RecepcaoEvento"
                End If
                If UF = C_UF_CCe.BA Then
                    Ws.Url = "https://nfe.sefaz.ba.gov.br/webservices/sre/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.CE Then
                    Ws.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/RecepcaoEvento"
                End If
                If UF = C_UF_CCe.GO Then
                    Ws.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/RecepcaoEvento?wsdl"
                End If
                If UF = C_UF_CCe.MT Then
                    Ws.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/RecepcaoEvento?wsdl"
                End If
                If UF = C_UF_CCe.MS Then
                    Ws.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/RecepcaoEvento?wsdl"
                End If
                If UF = C_UF_CCe.MG Then
                    Ws.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/NfeRecepcaoEvento"
                End If
                If UF = C_UF_CCe.PR Then
                    Ws.Url = "https://nfe.fazenda.pr.gov.br/nfe/NFeRecepcaoEvento?wsdl"
                End If
                If UF = C_UF_CCe.PE Then
                    Ws.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/RecepcaoEvento"
                End If
                If UF = C_UF_CCe.RS Then
                    Ws.Url = "https://nfe.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.SP Then
                    Ws.Url = "https://nfe.fazenda.sp.gov.br/ws/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.RN_SVAN Then
                    Ws.Url = "https://www.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                End If
                If UF = C_UF_CCe.PA_SVAN Then
                    Ws.Url = "https://www.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                End If
                If UF = C_UF_CCe.MA_SVAN Then
                    Ws.Url = "https://www.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                End If
                '-------------------------------------------
                If UF = C_UF_CCe.AC_SVRS Then
                    Ws.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.AP_SVRS Then
                    Ws.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.ES_SVRS Then
                    Ws.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.DF_SVRS Then
                    Ws.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.PB_SVRS Then
                    Ws.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.RJ_SVRS Then
                    Ws.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.SC_SVRS Then
                    Ws.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                If UF = C_UF_CCe.RO_SVRS Then
                    Ws.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                End If
                '-------------------------------------------
                If Contingencia Then
                    Ws.Url = "https://www.nfe.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                End If
            End If
            ' If the URL is still empty here, Err.Raise throws error 999 with the UF value, and
            ' this method's Catch turns it into False.
            If Ws.Url = "" Then
                Err.Raise(999, "DLL", "Atenção UF " & UF & " Não Suportada entre em Contato com o Desenvolvedor ")
            End If

            ' The SOAP header carries the data version and, as cUF, the numeric value of the UF
            ' enum.
            Dim nfeCab As New Ws_Eventos.n_RecepcaoEvento.nfeCabecMsg
            nfeCab.versaoDados = "1.00"
            nfeCab.cUF = UF
            Ws.nfeCabecMsgValue = nfeCab
            nfeCab = Nothing

            ' The validated lot is copied into XmlNFE, the document passed to the service call.
            ' The chosen certificate is attached to the client before the call.
            XmlNFE.LoadXml(_xml.InnerXml)
            Ws.ClientCertificates.Add(Certificado)
            Dim _retorno As String = Ws.nfeRecepcaoEvento(XmlNFE).InnerXml
            ' The returned node's children each carry the namespace declaration. These are removed
            ' and one retEnvEvento root with that namespace is added, giving a complete document
            ' to parse.
            _retorno = _retorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            _retorno = "<retEnvEvento versao=""1.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & _retorno
            _retorno = _retorno & "</retEnvEvento>"
            'retorno do lote 
            MsgRetorno = _retorno

            Dim retorno As New XmlDocument
            ' The resolver is switched off again, so parsing the reply resolves no external
            ' resources.
            retorno.XmlResolver = Nothing
            retorno.LoadXml(_retorno)
            ' GetElementsByTagName returns matches in document order, so index 0 is the lot-level
            ' element and index 1 is the one inside the event reply. For example, with two cStat
            ' elements, the first goes to Lote_Cstat and the second to Cstat. dhRegEvento occurs
            ' only once, so it uses index 0. An absent element makes its read throw, which ends in
            ' the Catch.
            Dim elemRec As XmlNodeList

25464:      elemRec = retorno.GetElementsByTagName("cOrgao") 'Recupera o cOrgao
25465:      Lote_cOrgao = elemRec(0).InnerText

25466:      elemRec = retorno.GetElementsByTagName("cStat") 'Recupera o cStat
25467:      Lote_Cstat = elemRec(0).InnerText


            'retorno do Evento

25468:
25469:      elemRec = retorno.GetElementsByTagName("xMotivo") 'Recupera o xMotivo
25470:      Lote_xMotivo = elemRec(0).InnerText

25471:      elemRec = retorno.GetElementsByTagName("tpAmb") 'Recupera o Tipo Ambiente
25472:      tpAmb = elemRec(1).InnerText

25473:      elemRec = retorno.GetElementsByTagName("verAplic") 'Recupera o Versao
25474:      verAplic = elemRec(1).InnerText

25475:      elemRec = retorno.GetElementsByTagName("cStat") 'Recupera o cStat
25476:      Cstat = elemRec(1).InnerText


25477:      elemRec = retorno.GetElementsByTagName("xMotivo") 'Recupera o xMotivo
25478:      xMotivo = elemRec(1).InnerText

25479:      elemRec = retorno.GetElementsByTagName("dhRegEvento") 'Recupera o dhRegEvento
25480:      dhRegEvento = elemRec(0).InnerText


25481:      If Cstat = "135" Then
                ' xEvento is optional in the reply. The empty Catch tolerates its absence and
                ' leaves xEvento with any earlier value, while nProt is still read as required.
                Try
25482:              elemRec = retorno.GetElementsByTagName("xEvento") 'Recupera o xEvento
25483:              xEvento = elemRec(0).InnerText
                Catch
                End Try
25484:          elemRec = retorno.GetElementsByTagName("nProt") 'Recupera o nProt
25485:          nProt = elemRec(0).InnerText

            Else
25486:          xEvento = ""
25487:          nProt = ""
            End If

            ' True means the service answered and the reply was parsed, not that the event was
            ' accepted. Callers must check Cstat.
            Return True

        Catch ex As System.Exception
            ' Err.Erl gives the numeric label of the last labelled statement executed, so a
            ' parsing failure reports which response read failed. For failures before those
            ' statements it is 0.
            MsgErro = "Linha: " & Err.Erl & Err.Description
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Turns the lot file left by Enviar_Cce into a procEventoNFe document. It strips the envEvento
    ''' wrapper, the declaration and idLote to recover the signed event, then appends a retEvento
    ''' rebuilt from the properties Enviar_Cce filled. It overwrites the same file and validates it
    ''' against the processed-event schema. It must run on the same instance after Enviar_Cce, since
    ''' the reply values exist only in that instance's properties.
    ''' </summary>
    Public Function Exportar_CCe(ByVal ArquivoXML As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String) As Boolean Implements ICartaCorrecao.Exportar_CCe
        Try


            'Instancia o XML para Realizar a Leitura do arquivo
            Dim xmlReader As XmlTextReader = New XmlTextReader(ArquivoXML)
            xmlReader.XmlResolver = Nothing
            'Instancia o XML para Manipulação
            Dim _xml As New XmlDocument()
            _xml.Load(xmlReader)
            xmlReader.Close()

            ' The wrapper is removed by exact text matching, which covers the namespaced and bare
            ' envEvento tags and both spacings of the UTF-8 declaration.
            Dim xmlEnv As String = _xml.InnerXml.Replace("<envEvento xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.00"">", "")
            xmlEnv = xmlEnv.Replace("<?xml version=""1.0"" encoding=""UTF-8"" ?>", "")
            xmlEnv = xmlEnv.Replace("<?xml version=""1.0"" encoding=""UTF-8""?>", "")
            xmlEnv = xmlEnv.Replace("<envEvento>", "")
            xmlEnv = xmlEnv.Replace("</envEvento>", "")
            ' The lazy pattern removes just the idLote element, so
            ' "<idLote>00000000000123</idLote>" disappears and only the evento element remains.
            xmlEnv = RegularExpressions.Regex.Replace(xmlEnv, "<idLote>.*?</idLote>", "")


            Dim msg As String

            msg = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
            msg += "<procEventoNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.00"">"
            msg += xmlEnv
            ' cOrgao, chNFe, tpEvento and nSeqEvento come from the values set before sending.
            ' tpAmb, verAplic, Cstat, xMotivo, dhRegEvento, nProt and xEvento come from the
            ' event-level part of the reply.
            msg += "<retEvento versao=""1.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">"
            msg += "<infEvento>"
            msg += "<tpAmb>" & tpAmb & "</tpAmb>"
            msg += "<verAplic>" & verAplic & "</verAplic>"
            msg += "<cOrgao>" & cOrgao & "</cOrgao>"
            msg += "<cStat>" & Cstat & "</cStat>"
            msg += "<xMotivo>" & xMotivo & "</xMotivo>"
            msg += "<chNFe>" & chNFe & "</chNFe>"
            msg += "<tpEvento>" & tpEvento & "</tpEvento>"
            ' xEvento is written only when it is non-empty, because Enviar_Cce clears it for any
            ' status other than "135".
            If xEvento <> "" Then
                msg += "<xEvento>" & xEvento & "</xEvento>"
            End If
            ' CInt of the padded getter writes the plain sequence, so "01" becomes 1.
            msg += "<nSeqEvento>" & CInt(nSeqEvento) & "</nSeqEvento>"
            msg += "<dhRegEvento>" & dhRegEvento & "</dhRegEvento>"
            ' nProt is empty when the status was not "135", and the element is still written.
            msg += "<nProt>" & nProt & "</nProt>"
            msg += "</infEvento>"
            msg += "</retEvento>"
            msg += "</procEventoNFe>"

            If File.Exists(ArquivoXML) Then
                Call File.Delete(ArquivoXML)
            End If
            Dim oWrite As New StreamWriter(ArquivoXML, False)
            oWrite.WriteLine(msg)
            oWrite.Close()
            'Realiza a Validação do Arquivo XML 
            Dim val As New ValidacaoXml
            ' The result depends only on schema validation. The file has already been overwritten,
            ' so a False result still leaves the processed document on disk.
            If Not val.ValidaXml(ArquivoXML, PastaSchema, CaminhoArquivoLog, TP_Validacao.Proc_Evento) Then
                MsgErro = "Erro de Validação"
                Exportar_CCe = False
            Else
                Exportar_CCe = True
            End If

            val = Nothing


        Catch ex As Exception
            ' Any exception, such as a missing file or an nSeqEvento that cannot be converted,
            ' returns False with its message in MsgErro.
            Exportar_CCe = False
            MsgErro = ex.Message
        End Try
    End Function

End Class
End Namespace
