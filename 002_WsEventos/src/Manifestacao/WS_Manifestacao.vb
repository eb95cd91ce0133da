' Builds, signs and sends an NF-e event of one of the types 210200, 210210, 210220 or 210240, and
' stores the authority's answer in the object's own properties. A caller fills the event
' properties and calls Gerar_Evento, which writes an evento XML file and has Assinatura sign it.
' That file is then passed to Enviar_Evento, which wraps it in an envEvento batch under idLote,
' picks a certificate and a RecepcaoEvento endpoint, and posts it through the web service proxy.
' Both methods return False on failure and leave the reason in MsgErro. A True from Enviar_Evento
' only means a response arrived and parsed, so the outcome must be read from Cstat and Lote_Cstat.
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports Ws_Eventos.n_RecepcaoEvento
Imports System.Runtime.InteropServices


Namespace Manifestacao

    ''' <summary>
    ''' ClassInterfaceType.None gives COM clients no generated class interface, so they reach these
    ''' members only through IManifestacao.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.None)> _
Public Class Ws_Manifestacao
        Implements IManifestacao

#Region "Propriedades"
        ''' <summary>
        ''' Stored exactly as given; the padding is applied on read, so callers may set a short
        ''' numeric string.
        ''' </summary>
        Private mvaridLote As String
        Public Property idLote() As String Implements IManifestacao.idLote
            Get
                ' Zero-pads to 14 digits, so "123" reads back as "00000000000123". A value CLng
                ' cannot convert throws here, and inside Enviar_Evento that exception ends up in
                ' MsgErro.
                idLote = Format(CLng(mvaridLote), "00000000000000")
            End Get
            Set(ByVal value As String)
                mvaridLote = value
            End Set
        End Property

        ''' <summary>
        ''' Written into the evento element; the cOrgao that comes back in the response goes to
        ''' Lote_cOrgao instead.
        ''' </summary>
        Private mvarcOrgao As String
        Public Property cOrgao() As String Implements IManifestacao.cOrgao
            Get
                cOrgao = mvarcOrgao
            End Get
            Set(ByVal value As String)
                mvarcOrgao = value
            End Set
        End Property

        ''' <summary>
        ''' Written into the event, then overwritten by Enviar_Evento with the value taken from the
        ''' event-level part of the response.
        ''' </summary>
        Private mvartpAmb As String
        Public Property tpAmb() As String Implements IManifestacao.tpAmb
            Get
                tpAmb = mvartpAmb
            End Get
            Set(ByVal value As String)
                mvartpAmb = value
            End Set
        End Property

        Private mvarCNPJ As String
        Public Property CNPJ() As String Implements IManifestacao.CNPJ
            Get
                CNPJ = mvarCNPJ
            End Get
            Set(ByVal value As String)
                mvarCNPJ = value
            End Set
        End Property

        ''' <summary>
        ''' Used in the Id attribute, in its own element and in the output file name, so it must
        ''' also be valid as part of a file name.
        ''' </summary>
        Private mvarchNFe As String
        Public Property chNFe() As String Implements IManifestacao.chNFe
            Get
                chNFe = mvarchNFe
            End Get
            Set(ByVal value As String)
                mvarchNFe = value
            End Set
        End Property

        Private mvardhEvento As String
        Public Property dhEvento() As String Implements IManifestacao.dhEvento
            Get
                dhEvento = mvardhEvento
            End Get
            Set(ByVal value As String)
                mvardhEvento = value
            End Set
        End Property

        ''' <summary>
        ''' Only the four codes tested in Gerar_Evento get a descEvento text. Any other code leaves
        ''' descEvento empty, and only 210240 adds xJust.
        ''' </summary>
        Private mvartpEvento As String
        Public Property tpEvento() As String Implements IManifestacao.tpEvento
            Get
                tpEvento = mvartpEvento
            End Get
            Set(ByVal value As String)
                mvartpEvento = value
            End Set
        End Property

        Private mvarverEvento As String
        Public Property verEvento() As String Implements IManifestacao.verEvento
            Get
                verEvento = mvarverEvento
            End Get
            Set(ByVal value As String)
                mvarverEvento = value
            End Set
        End Property

        ''' <summary>
        ''' Written only when tpEvento is 210240, and escaped there; for the other event types it is
        ''' ignored even when set.
        ''' </summary>
        Private mvarxJust As String
        Public Property xJust() As String Implements IManifestacao.xJust
            Get
                xJust = mvarxJust
            End Get
            Set(ByVal value As String)
                mvarxJust = value
            End Set
        End Property

        ''' <summary>
        ''' Set on every False return and never cleared on success, so a message from an earlier
        ''' call can remain.
        ''' </summary>
        Private mvarMsgErro As String
        Public Property MsgErro() As String Implements IManifestacao.MsgErro
            Get
                MsgErro = mvarMsgErro
            End Get
            Set(ByVal value As String)
                mvarMsgErro = value
            End Set
        End Property

        ''' <summary>
        ''' Filled with the rewrapped response before any tag is read, so it holds the raw answer
        ''' even when parsing later fails.
        ''' </summary>
        Private mvarMsgRetorno As String
        Public Property MsgRetorno() As String Implements IManifestacao.MsgRetorno
            Get
                MsgRetorno = mvarMsgRetorno
            End Get
            Set(ByVal value As String)
                mvarMsgRetorno = value
            End Set
        End Property

        Private mvarverAplic As String
        Public Property verAplic() As String Implements IManifestacao.verAplic
            Get
                verAplic = mvarverAplic
            End Get
            Set(ByVal value As String)
                mvarverAplic = value
            End Set
        End Property

        Private mvardhRegEvento As String
        Public Property dhRegEvento() As String Implements IManifestacao.dhRegEvento
            Get
                dhRegEvento = mvardhRegEvento
            End Get
            Set(ByVal value As String)
                mvardhRegEvento = value
            End Set
        End Property

        Private mvarxMotivo As String
        Public Property xMotivo() As String Implements IManifestacao.xMotivo
            Get
                xMotivo = mvarxMotivo
            End Get
            Set(ByVal value As String)
                mvarxMotivo = value
            End Set
        End Property

        ''' <summary>
        ''' Per-event status taken from the response. Only the value 135 makes Enviar_Evento read
        ''' nProt.
        ''' </summary>
        Private mvarCstat As String
        Public Property Cstat() As String Implements IManifestacao.Cstat
            Get
                Cstat = mvarCstat
            End Get
            Set(ByVal value As String)
                mvarCstat = value
            End Set
        End Property

        ''' <summary>
        ''' Assigned the output path before the file is written, so it is already set even if
        ''' writing or signing then fails.
        ''' </summary>
        Private mvarXmlGerado As String
        Public Property XmlGerado() As String Implements IManifestacao.XmlGerado
            Get
                XmlGerado = mvarXmlGerado
            End Get
            Set(ByVal value As String)
                mvarXmlGerado = value
            End Set
        End Property

        ''' <summary>
        ''' The Lote_ properties take the first occurrence of each tag in the response. Cstat,
        ''' xMotivo, tpAmb and verAplic take the second occurrence.
        ''' </summary>
        Private mvarLote_cOrgao As String
        Public Property Lote_cOrgao() As String Implements IManifestacao.Lote_cOrgao
            Get
                Lote_cOrgao = mvarLote_cOrgao
            End Get
            Set(ByVal value As String)
                mvarLote_cOrgao = value
            End Set
        End Property

        Private mvarLote_Cstat As String
        Public Property Lote_Cstat() As String Implements IManifestacao.Lote_Cstat
            Get
                Lote_Cstat = mvarLote_Cstat
            End Get
            Set(ByVal value As String)
                mvarLote_Cstat = value
            End Set
        End Property

        Private mvarLote_xMotivo As String
        Public Property Lote_xMotivo() As String Implements IManifestacao.Lote_xMotivo
            Get
                Lote_xMotivo = mvarLote_xMotivo
            End Get
            Set(ByVal value As String)
                mvarLote_xMotivo = value
            End Set
        End Property

        ''' <summary>
        ''' Left empty unless Cstat is 135.
        ''' </summary>
        Private mvarnProt As String
        Public Property nProt() As String Implements IManifestacao.nProt
            Get
                nProt = mvarnProt
            End Get
            Set(ByVal value As String)
                mvarnProt = value
            End Set
        End Property

        Private mvarxEvento As String
        Public Property xEvento() As String Implements IManifestacao.xEvento
            Get
                xEvento = mvarxEvento
            End Get
            Set(ByVal value As String)
                mvarxEvento = value
            End Set
        End Property

#End Region

#Region "Métodos"
        ''' <summary>
        ''' Returns True only after the evento file is written and signed. The file goes to
        ''' PastaDestino\&lt;chNFe&gt;_Evn.xml and replaces any earlier file for the same key.
        ''' </summary>
        Public Function Gerar_Evento(ByVal PastaDestino As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, ByVal UF As C_UF_CCe, ByVal Ambiente As Integer, _
                                     ByVal TpCertificado As TipoCertificado_CCe, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, _
                                     ByVal NomeCertificado_A3 As String, ByVal IDLiberacao As String) As Boolean Implements IManifestacao.Gerar_Evento
            Dim XmlCCe As String
            Dim Arquivo_Destino As String
            Dim Sequencia_Evento As String
            Dim Tag_EventoNFe As String
            ' The sequence is fixed at "01" for the Id attribute; CInt turns it into 1 for
            ' nSeqEvento.
            Sequencia_Evento = "01"
            Tag_EventoNFe = ""
            ' The codes are distinct, so at most one of these If statements matches, and its text
            ' becomes descEvento.
            If tpEvento = "210200" Then Tag_EventoNFe = "Confirmacao da Operacao"
            If tpEvento = "210210" Then Tag_EventoNFe = "Ciencia da Operacao"
            If tpEvento = "210220" Then Tag_EventoNFe = "Desconhecimento da Operacao"
            If tpEvento = "210240" Then Tag_EventoNFe = "Operacao nao Realizada"

            Try
                ' The fixed literal compared first skips the per-CNPJ check. Any other value must
                ' equal what CodigoLiberacao_Manifestacao returns for CNPJ, otherwise the method
                ' stops before anything is written.
                If IDLiberacao <> "CODIGO_LIBERACAO_MESTRE" Then
                    If IDLiberacao <> CodigoLiberacao_Manifestacao(CNPJ) Then
                        MsgErro = "Código de Liberação Inválido Para o CNPJ: " & CNPJ
                        Return False
                    End If
                End If

                Dim FS As System.IO.StreamWriter

                XmlCCe = ""
                ' Values other than xJust are concatenated without XML escaping, so those fields must
                ' not contain <, > or &, or the file handed to the signer is not well-formed.
                XmlCCe = XmlCCe & "<evento xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "1.00" & Chr(34) & ">"
                ' The Id is "ID" followed by tpEvento, chNFe and the sequence, with no separators.
                ' For tpEvento 210210, for example, it starts with ID210210 and ends with 01.
                XmlCCe = XmlCCe & "<infEvento Id=" & Chr(34) & "ID" & tpEvento & chNFe & Sequencia_Evento & Chr(34) & ">"

                XmlCCe = XmlCCe & "<cOrgao>" & cOrgao & "</cOrgao>"
                XmlCCe = XmlCCe & "<tpAmb>" & tpAmb & "</tpAmb>"
                XmlCCe = XmlCCe & "<CNPJ>" & CNPJ & "</CNPJ>"
                XmlCCe = XmlCCe & "<chNFe>" & chNFe & "</chNFe>"
                XmlCCe = XmlCCe & "<dhEvento>" & dhEvento & "</dhEvento>"
                XmlCCe = XmlCCe & "<tpEvento>" & tpEvento & "</tpEvento>"
                ' CInt("01") gives 1, so this element carries 1 while the Id keeps the two-digit
                ' form.
                XmlCCe = XmlCCe & "<nSeqEvento>" & CInt(Sequencia_Evento) & "</nSeqEvento>"
                XmlCCe = XmlCCe & "<verEvento>" & verEvento & "</verEvento>"
                ' The versao attribute repeats verEvento, so verEvento must be set before the call
                ' or both places are left empty.
                XmlCCe = XmlCCe & "<detEvento versao=" & Chr(34) & verEvento & Chr(34) & ">"
                XmlCCe = XmlCCe & "<descEvento>" & Tag_EventoNFe & "</descEvento>"
                ' Escape replaces the XML special characters in the justification, so free text
                ' cannot break the markup.
                If tpEvento = "210240" Then XmlCCe = XmlCCe & "<xJust>" & System.Security.SecurityElement.Escape(xJust) & "</xJust>"
                XmlCCe = XmlCCe & "</detEvento>"
                XmlCCe = XmlCCe & "</infEvento>"
                XmlCCe = XmlCCe & "</evento>"

                Arquivo_Destino = ""
                Arquivo_Destino = PastaDestino & "\" & chNFe & "_Evn.xml"
                XmlGerado = Arquivo_Destino
                ' Removes the previous file for this key before the unsigned one is written in its
                ' place.
                If System.IO.File.Exists(Arquivo_Destino) = True Then
                    System.IO.File.Delete(Arquivo_Destino)
                End If
                FS = New System.IO.StreamWriter(Arquivo_Destino, False)
                FS.WriteLine(XmlCCe)
                ' Closed before signing because Assinatura is given the path and reads the file
                ' from disk, not this string.
                FS.Close()

                'Realiza a Assinatura do Arquivo
                Dim Assinar As Assinatura
                Assinar = New Assinatura
                ' A False return from the signer takes the logging path below; an exception thrown
                ' inside it goes to the Catch instead.
                If Assinar.Assinar(Arquivo_Destino, TipoUri.Carta_Correcao, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, IDLiberacao) = False Then
                    MsgErro = "Falha na Assinatura do Arquivo"
                    ' The log file is deleted first, so the log starts empty before EscreveLog
                    ' writes this message.
                    If System.IO.File.Exists(CaminhoArquivoLog) = True Then
                        System.IO.File.Delete(CaminhoArquivoLog)
                    End If
                    EscreveLog(MsgErro, CaminhoArquivoLog)
                    Return False
                End If
                Return True
            Catch ex As Exception
                ' Any exception from building, writing or signing becomes a False return with its
                ' message in MsgErro. A file that was already written stays on disk.
                MsgErro = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Expects ArquivoXml to be the signed evento from Gerar_Evento. The file is overwritten
        ''' with the envEvento batch, so calling again on the same file would wrap the batch a
        ''' second time; regenerate before resending.
        ''' </summary>
        Public Function Enviar_Evento(ByVal ArquivoXml As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, ByVal UF As C_UF_CCe, ByVal Ambiente As Integer, _
                                      ByVal TpCertificado As TipoCertificado_CCe, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, _
                                      ByVal NomeCertificado_A3 As String, ByVal Contingencia As Boolean, ByVal IDLiberacao As String) As Boolean Implements IManifestacao.Enviar_Evento

            Dim objCCe As n_RecepcaoEvento.RecepcaoEvento = New n_RecepcaoEvento.RecepcaoEvento()
            'Ambiente 1 - Produção / 2 - Homologação
            Dim loadDocLote As New XmlDocument
            Dim xmlLote As String
            Dim cabecCCe As n_RecepcaoEvento.nfeCabecMsg
            Dim retorno As String
            Dim xmlEnvio As XmlDocument = New XmlDocument

            Try
                'Realiza a montagem do Xml de Envio
                Dim xmlLoadLote As New XmlTextReader(ArquivoXml)
                ' InnerXml serialises the whole loaded document, so the signed evento goes into
                ' the batch as markup.
                loadDocLote.Load(xmlLoadLote)
                xmlLoadLote.Close()

                xmlLote = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>"
                xmlLote = xmlLote & "<envEvento xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "1.00" & Chr(34) & ">"
                ' Read through the property, so the batch always carries idLote zero-padded to 14
                ' digits.
                xmlLote = xmlLote & "<idLote>" & idLote & "</idLote>"
                xmlLote = xmlLote & loadDocLote.InnerXml
                xmlLote = xmlLote & "</envEvento>"
                loadDocLote = Nothing

                ' The release check runs after the file is read but before it is overwritten, so a
                ' rejected code leaves the signed file as it was.
                If IDLiberacao <> "CODIGO_LIBERACAO_MESTRE" Then
                    If IDLiberacao <> CodigoLiberacao_Manifestacao(CNPJ) Then
                        MsgErro = "Código de Liberação Inválido Para o CNPJ: " & CNPJ
                        Return False
                    End If
                End If

                'Salva o Arquivo do Xml de Envio
                Dim FS As System.IO.StreamWriter
                If System.IO.File.Exists(ArquivoXml) = True Then
                    System.IO.File.Delete(ArquivoXml)
                End If
                FS = New System.IO.StreamWriter(ArquivoXml, False)
                FS.WriteLine(xmlLote)
                FS.Close()

                ' The batch is read back from disk rather than from xmlLote, so malformed batch
                ' markup fails here and is reported through MsgErro.
                Dim xmlLoad_Envio As New XmlTextReader(ArquivoXml)
                Dim loadDoc_Envio As New XmlDocument
                loadDoc_Envio.Load(xmlLoad_Envio)
                xmlLoad_Envio.Close()

                'Faz Leitura do Certificado Digital
                Dim X509Cert_CCe As New X509Certificate2
                If TpCertificado = TipoCertificado_CCe.A1 Then
                    ' Missing A1 files are reported by path before any certificate object is
                    ' opened.
                    If System.IO.File.Exists(ArquivoCertificado_A1) = False Then
                        MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                        Return False
                    End If
                    ' For A1, the certificate and its key come from the file, opened with the
                    ' given password.
                    X509Cert_CCe = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
                ElseIf TpCertificado = TipoCertificado_CCe.A3 Then
                    X509Cert_CCe = New X509Certificate2

                    ' For A3, the CurrentUser personal store is searched and narrowed first to
                    ' certificates valid now, then to those with the DigitalSignature key usage.
                    Dim X509Store_CCe As New X509Store("MY", StoreLocation.CurrentUser)
                    X509Store_CCe.Open(OpenFlags.OpenExistingOnly)
                    Dim CertCollection_CCe As X509Certificate2Collection = X509Store_CCe.Certificates
                    Dim CertCollectionTime_CCe As X509Certificate2Collection = CertCollection_CCe.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                    Dim CertCollectionKey_CCe As X509Certificate2Collection = CertCollectionTime_CCe.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                    ' An empty name opens the Windows selection dialog, so this branch needs an
                    ' interactive session. Cancelling gives an empty collection and a False
                    ' return.
                    If NomeCertificado_A3 = "" Then
                        Dim CertCollectionSel_CCe As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(CertCollectionKey_CCe, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Vallerel" & vbCrLf & "                                                                                Exemplo Sistemas (00) 0000-0000", X509SelectionFlag.SingleSelection)
                        If CertCollectionSel_CCe.Count = 0 Then
                            X509Cert_CCe.Reset()
                            MsgErro = "Nenhum Certificado foi escolhido"
                            Return False
                        End If
                        X509Cert_CCe = CertCollectionSel_CCe.Item(0)
                    Else
                        ' A non-empty name is matched against the subject distinguished name of
                        ' the filtered certificates, and the first match is used.
                        Dim CertCollection_SN_CCe As X509Certificate2Collection = CertCollectionKey_CCe.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                        If CertCollection_SN_CCe.Count = 0 Then
                            MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                            X509Cert_CCe.Reset()
                            Return False
                        End If
                        X509Cert_CCe = CertCollection_SN_CCe.Item(0)
                        X509Store_CCe.Close()
                    End If
                End If

                ' The environment and UF pick the endpoint; several UFs share the same virtual
                ' authority address.
                If Ambiente = TP_Ambiente_CCe.Homologacao Then
                    ' Homologação [Disponiveis]
                    If UF = C_UF_CCe.AM Then objCCe.Url = "https://homnfe.sefaz.am.gov.br/services2/services/RecepcaoEvento"
                    If UF = C_UF_CCe.BA Then objCCe.Url = "https://hnfe.sefaz.ba.gov.br/webservices/sre/recepcaoevento.asmx"
                    If UF = C_UF_CCe.CE Then objCCe.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/RecepcaoEvento"
                    If UF = C_UF_CCe.GO Then objCCe.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/RecepcaoEvento?wsdl"
                    If UF = C_UF_CCe.MT Then objCCe.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/RecepcaoEvento?wsdl"
                    ' MS has no homologation address, so unless Contingencia is set it reaches the
                    ' unsupported-UF error below.
                    If UF = C_UF_CCe.MS Then objCCe.Url = ""
                    If UF = C_UF_CCe.MG Then objCCe.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeRecepcaoEvento"
                    If UF = C_UF_CCe.PR Then objCCe.Url = "https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeRecepcaoEvento?wsdl"
                    If UF = C_UF_CCe.PE Then objCCe.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/RecepcaoEvento"

                    If UF = C_UF_CCe.RS Then objCCe.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                    If UF = C_UF_CCe.SP Then objCCe.Url = "https://homologacao.nfe.fazenda.sp.gov.br/eventosWEB/services/RecepcaoEvento.asmx"

                    If UF = C_UF_CCe.RN_SVAN Then objCCe.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                    If UF = C_UF_CCe.ES_SVRS Then objCCe.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                    If UF = C_UF_CCe.DF_SVRS Then objCCe.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                    If UF = C_UF_CCe.PB_SVRS Then objCCe.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                    If UF = C_UF_CCe.RJ_SVRS Then objCCe.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                    If UF = C_UF_CCe.SC_SVRS Then objCCe.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                    If UF = C_UF_CCe.RO_SVRS Then objCCe.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"

                    ' Contingencia overrides whatever the UF chose and sends every UF to the
                    ' single national endpoint for that environment.
                    If Contingencia = True Then
                        objCCe.Url = "https://hom.nfe.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                    End If
                End If

                If Ambiente = TP_Ambiente_CCe.Producao Then
                    ' Produção [Disponiveis]
                    If UF = C_UF_CCe.AM Then objCCe.Url = "https://nfe.sefaz.am.gov.br/services2/services/RecepcaoEvento"
                    If UF = C_UF_CCe.BA Then objCCe.Url = "https://nfe.sefaz.ba.gov.br/webservices/sre/recepcaoevento.asmx"
                    If UF = C_UF_CCe.CE Then objCCe.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/RecepcaoEvento"
                    If UF = C_UF_CCe.GO Then objCCe.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/RecepcaoEvento?wsdl"
                    If UF = C_UF_CCe.MT Then objCCe.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/RecepcaoEvento?wsdl"
                    If UF = C_UF_CCe.MS Then objCCe.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/NfeRecepcaoEvento"
                    If UF = C_UF_CCe.MG Then objCCe.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/NfeRecepcaoEvento"
                    If UF = C_UF_CCe.PR Then objCCe.Url = "https://nfe2.fazenda.pr.gov.br/nfe-evento/NFeRecepcaoEvento"
                    If UF = C_UF_CCe.PE Then objCCe.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/RecepcaoEvento"

                    If UF = C_UF_CCe.RS Then objCCe.Url = "https://nfe.sefaz.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                    If UF = C_UF_CCe.SP Then objCCe.Url = "https://nfe.fazenda.sp.gov.br/eventosWEB/services/RecepcaoEvento.asmx"

                    If UF = C_UF_CCe.RN_SVAN Then objCCe.Url = "https://www.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                    If UF = C_UF_CCe.ES_SVRS Then objCCe.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                    If UF = C_UF_CCe.DF_SVRS Then objCCe.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                    If UF = C_UF_CCe.PB_SVRS Then objCCe.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                    If UF = C_UF_CCe.RJ_SVRS Then objCCe.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                    If UF = C_UF_CCe.SC_SVRS Then objCCe.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                    If UF = C_UF_CCe.RO_SVRS Then objCCe.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"

                    If Contingencia = True Then
                        objCCe.Url = "https://www.nfe.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                    End If
                End If

                ' Err.Raise throws, and the Catch below turns that into MsgErro and False. An
                ' empty Url at this point, as for MS in homologation, stops the send before any
                ' request is made.
                If objCCe.Url = "" Then Err.Raise(999, "DLL", "Atenção UF " & UF & " Não Suportada entre em Contato com o Desenvolvedor ")

                ' The header carries the message version and the UF and is attached to the proxy
                ' before the call.
                cabecCCe = New n_RecepcaoEvento.nfeCabecMsg
                cabecCCe.versaoDados = "1.00"
                cabecCCe.cUF = UF
                objCCe.nfeCabecMsgValue = cabecCCe
                cabecCCe = Nothing


                ' A fresh XmlDocument is built from the batch markup and passed to the proxy as
                ' the request body.
                xmlEnvio.LoadXml(loadDoc_Envio.InnerXml)

                ' The chosen certificate is attached as a client certificate for the TLS
                ' connection to the endpoint.
                objCCe.ClientCertificates.Add(X509Cert_CCe)
                retorno = objCCe.nfeRecepcaoEvento(xmlEnvio).InnerXml
                ' The namespace attribute is stripped from the returned children and put once on a
                ' new retEnvEvento root. GetElementsByTagName matches by name, so the lookups
                ' below find the tags either way.
                retorno = retorno.Replace(" xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34), "")
                retorno = "<retEnvEvento" & " versao=" & Chr(34) & "1.00" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">" & retorno
                retorno = retorno & "</retEnvEvento>"
                MsgRetorno = retorno

                Dim objRet As New XmlDocument
                objRet.LoadXml(retorno)

                ' Each tag is read by position: index 0 is its first occurrence in the response
                ' and index 1 its second. A missing tag makes Item return Nothing, InnerText then
                ' throws, and the method returns False after MsgRetorno and some properties have
                ' already been updated.
                Dim Gravar_Dados As XmlNodeList = objRet.GetElementsByTagName("cOrgao")
                Me.Lote_cOrgao = Gravar_Dados.Item(0).InnerText
                Gravar_Dados = objRet.GetElementsByTagName("cStat")
                Me.Lote_Cstat = Gravar_Dados.Item(0).InnerText
                Gravar_Dados = objRet.GetElementsByTagName("xMotivo")
                Me.Lote_xMotivo = Gravar_Dados.Item(0).InnerText
                Gravar_Dados = objRet.GetElementsByTagName("tpAmb")
                ' tpAmb and verAplic take index 1 and overwrite what the caller set before the
                ' send.
                Me.tpAmb = Gravar_Dados.Item(1).InnerText
                Gravar_Dados = objRet.GetElementsByTagName("verAplic")
                Me.verAplic = Gravar_Dados.Item(1).InnerText
                Gravar_Dados = objRet.GetElementsByTagName("cStat")
                Me.Cstat = Gravar_Dados.Item(1).InnerText
                Gravar_Dados = objRet.GetElementsByTagName("xMotivo")
                Me.xMotivo = Gravar_Dados.Item(1).InnerText
                ' dhRegEvento and nProt use index 0, their first occurrence anywhere in the
                ' response.
                Gravar_Dados = objRet.GetElementsByTagName("dhRegEvento")
                Me.dhRegEvento = Gravar_Dados.Item(0).InnerText
                ' nProt is read only for status 135. Any other status clears nProt, so a protocol
                ' from an earlier call cannot remain.
                If Me.Cstat = "135" Then
                    Gravar_Dados = objRet.GetElementsByTagName("nProt")
                    Me.nProt = Gravar_Dados.Item(0).InnerText
                Else
                    Me.nProt = ""
                End If

                ' True means the service answered and the answer parsed. A rejected event still
                ' returns True, so callers must decide by Cstat and Lote_Cstat.
                Return True
            Catch ex As Exception
                ' Exceptions from reading files, opening certificates, the web call or parsing all
                ' end here with their message in MsgErro.
                MsgErro = ex.Message
                Return False
            End Try
        End Function
#End Region

    End Class
End Namespace
