' Builds, signs, sends and packages a cancellation event for one electronic invoice (NF-e). The
' caller first fills the input properties. Gerar_XML_Cancelamento then writes and signs the evento
' file, and Enviar_XML_Cancelamento wraps that same file in an envEvento lot, overwrites it, sends
' it over a certificate-authenticated web service and copies the reply into the result properties.
' Exportar_XML_Cancelamento reads the lot file and rewrites it as procEventoNFe, taking the
' retEvento part from those result properties. The calls must run in that order, on the same
' instance and the same file path, because each step reads what the previous one left in the file
' or in the fields.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.IO

Namespace Cancelamento_Evento
''' <summary>
''' With ClassInterfaceType.None, COM generates no class interface, so COM clients reach these
''' members only through ICancelamento_Evento.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class Ws_Cancelamento_Evento
    Implements ICancelamento_Evento

    Private mvaridLote As String 'Obrigatório 15 Caracteres
    Private mvarcOrgao As String 'Obrigatório 2 Caracteres
    Private mvarLote_cOrgao As String 'Obrigatório 2 Caracteres
    Private mvartpAmb As String 'Obrigatório 1 Caractere
    Private mvarCNPJ As String 'Obrigatório 14 Caracteres
    Private mvarchNFe As String 'Obrigatório 44 Caracteres
    ''' <summary>
    ''' Holds the authorization protocol of the invoice being cancelled. It is written into the
    ''' request's nProt element, separately from mvarnProt, which receives the protocol returned for
    ''' the event.
    ''' </summary>
    Private mvarnAut As String 'Obrigatório 15 Caracteres --- Alterado para 15 Conforme home agin versão 1.1
    Private mvardhEvento As String 'Obrigatório DHO00-0200-2005-03-21T14:33:22-02:00
    Private mvartpEvento As String 'Obrigatório 6 Caracteres
    Private mvarnSeqEvento As String 'Obrigatório 1 Caracteres
    Private mvarverEvento As String 'Obrigatório 1 Caracteres
    Private mvarxCondicaoUso As String 'Obrigatório 1 Caracteres
    Private mvarxJust As String 'Opcional 255 Caracteres
    Private mvarMsgErro As String
    Private mvarMsgRetorno As String
    Private mvarverAplic As String
    ''' <summary>
    ''' The result fields from here down are filled by Enviar_XML_Cancelamento from the service
    ''' reply and read back by Exportar_XML_Cancelamento. The Lote_ fields hold the lot-level
    ''' values; the others hold the values of the first event.
    ''' </summary>
    Private mvardhRegEvento As String
    Private mvarxMotivo As String
    Private mvarLote_xMotivo As String
    Private mvarCstat As String
    Private mvarLote_Cstat As String
    ''' <summary>
    ''' Path of the file written by Gerar_XML_Cancelamento, exposed so the caller can pass it on to
    ''' the send and export steps.
    ''' </summary>
    Private mvarXmlGerado As String
    ''' <summary>
    ''' Protocol returned for the event, set only when the event status is 135 and cleared
    ''' otherwise; unrelated to mvarnAut.
    ''' </summary>
    Private mvarnProt As String
    Private mvarxEvento As String
    ''' <summary>
    ''' Opaque pass-through value that no method in this class reads or writes.
    ''' </summary>
    Private mvarExtra As String

    ''' <summary>
    ''' Builds the unsigned evento XML from the current properties, writes it to
    ''' PastaDestino\&lt;chNFe&gt;_Canc.xml and signs that file in place through
    ''' NF_Eletronica.Assinar. Returns True only when signing succeeds; otherwise MsgErro explains
    ''' the failure. PastaSchema, UF and Ambiente are accepted but not used here.
    ''' </summary>
    Public Function Gerar_XML_Cancelamento(ByVal PastaDestino As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, _
                                           UF As MyEnum.C_UF, Ambiente As Integer, TpCertificado As TipoCertificado, ArquivoCertificado_A1 As String, _
                                           SenhaCertificado_A1 As String, NomeCertificado_A3 As String, IDLiberacao As String) As Boolean Implements ICancelamento_Evento.Gerar_XML_Cancelamento
        ' The release-code check runs before anything is built or written, so a rejected code
        ' leaves no file behind.
        Try
            'Não Permite Gerar XML Com Dados Preenchidos de Forma Incorreta'
            '------------------------------------------------------------
            If IDLiberacao <> "CODIGO_LIBERACAO_MESTRE_AQUI" Then
                ' Unless the fixed literal above is supplied, the code must equal the one
                ' CodigoLiberacao derives from the CNPJ property.
                If IDLiberacao <> CodigoLiberacao(Me.CNPJ) Then
                    MsgErro = "Código de Liberação Inválido Para o CNPJ: " & Me.CNPJ
                    Return False
                End If
            End If

            '------------------------------------------------------------
            'Monta a String XML
            Dim STRXML As String = ""
            ' Values other than the free-text xJust are joined as raw text with no escaping. Such a
            ' value containing < or & produces a file that the later Load calls cannot parse.
            STRXML = STRXML & "<evento xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "1.00" & Chr(34) & ">"
            ' The Id attribute is "ID" + tpEvento + chNFe + the zero-padded sequence. For example,
            ' tpEvento 110111, a 44-character key and nSeqEvento "1" give "ID110111", then the
            ' key, then "01": 54 characters in all.
            STRXML = STRXML & "<infEvento Id=" & Chr(34) & "ID" & tpEvento & chNFe & nSeqEvento & Chr(34) & ">" 'Obrigatório
            STRXML = STRXML & "<cOrgao>" & cOrgao & "</cOrgao>" 'Obrigatório
            STRXML = STRXML & "<tpAmb>" & tpAmb & "</tpAmb>" 'Obrigatório
            '-------------------------------------------------
            STRXML = STRXML & "<CNPJ>" & Me.CNPJ & "</CNPJ>" 'Obrigatório
            '-------------------------------------------------
            STRXML = STRXML & "<chNFe>" & chNFe & "</chNFe>" 'Obrigatório
            '------------------------------------------------------------------------------------
            'Data do evento fornecido pelo WEB Service da SEFAZ - INSERIDA NA APROVAÇÃO DA NOTA '
            '------------------------------------------------------------------------------------
            STRXML = STRXML & "<dhEvento>" & dhEvento & "</dhEvento>" 'Obrigatório DHO00-0200-2005-03-21T14:33:22-02:00
            '-----------------------------------------------------------------------------------
            'Código do Evento de Cancelamento
            'Descrição do Evento de Cancelamento
            '-----------------------------------------------------------------------------------
            STRXML = STRXML & "<tpEvento>" & tpEvento & "</tpEvento>" 'Obrigatório 110111-Formato de Código Númerico'
            ' CInt strips the padding the nSeqEvento getter adds, so this element holds 1 while
            ' the Id above holds "01".
            STRXML = STRXML & "<nSeqEvento>" & CInt(nSeqEvento) & "</nSeqEvento>" 'Obrigatório
            STRXML = STRXML & "<verEvento>" & verEvento & "</verEvento>" 'Obrigatório
            ' The detEvento versao attribute repeats verEvento, so both must carry the same value.
            STRXML = STRXML & "<detEvento versao=" & Chr(34) & verEvento & Chr(34) & ">"
            STRXML = STRXML & "<descEvento>Cancelamento</descEvento>" 'Obrigatório
            '-------------------------------
            'PROTOCOLO RECEBIDO na aprovação'
            '-------------------------------
            STRXML = STRXML & "<nProt>" & nAut & "</nProt>" 'Obrigatório
            ' SecurityElement.Escape turns <, >, &, quotes and apostrophes into entities, so any
            ' free text can be used for the justification.
            STRXML = STRXML & "<xJust>" & System.Security.SecurityElement.Escape(xJust) & "</xJust>" 'Obrigatório
            STRXML = STRXML & "</detEvento>"
            STRXML = STRXML & "</infEvento>"
            STRXML = STRXML & "</evento>"
            '----------------------------------------'
            'Grava o Arquivo XML da NFE na Nota 
            'Só Grava um a Um. Por Enquanto.
            '----------------------------------------'
            Dim STRXMLNOMEARQUIVO As String = PastaDestino & "\" & chNFe & "_Canc.xml"
            ' The path is recorded before the write, so XmlGerado is set even if the write or the
            ' signing later fails.
            XmlGerado = STRXMLNOMEARQUIVO
            If File.Exists(STRXMLNOMEARQUIVO) Then
                File.Delete(STRXMLNOMEARQUIVO)
            End If
            Dim arquivo As StreamWriter
            ' StreamWriter without an explicit encoding writes UTF-8. WriteLine appends a trailing
            ' newline, which the later XmlDocument loads accept.
            arquivo = New StreamWriter(STRXMLNOMEARQUIVO, False)
            arquivo.WriteLine(STRXML)
            arquivo.Close()
            '-------------------------------------------------------------------------------
            Dim NFE As New NF_Eletronica
            ' Signing works on the file path, so whatever Assinar leaves in that file is what
            ' Enviar_XML_Cancelamento later reads. TipoUri.infEventos selects the event reference
            ' for the signature.
            If NFE.Assinar(STRXMLNOMEARQUIVO, TipoUri.infEventos, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, IDLiberacao) = False Then
                MsgErro = "Falha na Assinatura do Arquivo"
                ' The log file is deleted first, so after a signing failure it holds only this one
                ' message.
                If File.Exists(CaminhoArquivoLog) Then
                    File.Delete(CaminhoArquivoLog)
                End If
                EscreveLog(MsgErro, CaminhoArquivoLog)
                Return False
            End If
            Return True
        Catch ex As Exception
            MsgErro = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends the signed event file as a one-event lot and fills the result properties from the
    ''' reply. The file at ArquivoXml is rewritten as envEvento, which is the form
    ''' Exportar_XML_Cancelamento expects. Returns True once a reply has been parsed, even if the
    ''' service rejected the event; callers must check Cstat and Lote_Cstat.
    ''' </summary>
    Public Function Enviar_XML_Cancelamento(ByVal ArquivoXml As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, _
                                            UF As MyEnum.C_UF, Ambiente As Integer, TpCertificado As TipoCertificado, ArquivoCertificado_A1 As String, _
                                            SenhaCertificado_A1 As String, NomeCertificado_A3 As String, Contingencia As Boolean, IDLiberacao As String) As Boolean Implements ICancelamento_Evento.Enviar_XML_Cancelamento
        ' The web service proxy's Url, header and client certificates are all set further down,
        ' before the single call.
        Dim WebNFE As New NFe_GalbeVan.n_RecepcaoEvento.RecepcaoEvento
        Dim XmlDoc As New XmlDocument()
        Try
            ' The signed evento is read before the release-code check, so a bad code returns False
            ' without touching the file.
            Dim rdXml As New XmlTextReader(ArquivoXml)
            Dim XmlParcial As New XmlDocument()
            XmlParcial.Load(rdXml)
            rdXml.Close()
            ' The XML declaration and the envEvento root are added here. The loaded document's
            ' InnerXml provides the signed evento, and idLote (padded by its getter) comes just
            ' before it.
            Dim STRXML As String = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>"
            STRXML = STRXML & "<envEvento xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "1.00" & Chr(34) & ">" 'Obrigatório
            STRXML = STRXML & "<idLote>" & idLote & "</idLote>"
            STRXML = STRXML & XmlParcial.InnerXml
            STRXML = STRXML & "</envEvento>" 'Obrigatório
            XmlParcial = Nothing
            '----------------------------------------'
            'Só Grava um a Um. Por Enquanto.
            '----------------------------------------'
            '----------------------------------------'
            'Não Permite Enviar Dados Preenchidos de Forma Incorreta'
            '------------------------------------------------------------
            If IDLiberacao <> "CODIGO_LIBERACAO_MESTRE_AQUI" Then
                If IDLiberacao <> CodigoLiberacao(Me.CNPJ) Then
                    MsgErro = "Código de Liberação Inválido Para o CNPJ: " & Me.CNPJ
                    Return False
                End If
            End If
            '------------------------------------------------------------
            If File.Exists(ArquivoXml) Then
                File.Delete(ArquivoXml)
            End If
            Dim arquivo As StreamWriter
            arquivo = New StreamWriter(ArquivoXml, False)
            arquivo.WriteLine(STRXML)
            arquivo.Close()
            ' Reloading the file checks that the lot is well-formed before any certificate or
            ' network work starts.
            Dim rdXmlLote As New XmlTextReader(ArquivoXml)
            Dim XmlLote As New XmlDocument()
            XmlLote.Load(rdXmlLote)
            rdXmlLote.Close()
            Dim cert As New X509Certificate2
            ' A1 loads a certificate file protected by a password. A3 searches the current user's
            ' personal store. With any other type, the certificate stays empty.
            If TpCertificado = TipoCertificado.A1 Then
                If File.Exists(ArquivoCertificado_A1) = False Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If
                cert = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                cert = New X509Certificate2
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim Certificados As X509Certificate2Collection = store.Certificates
                ' Narrows the store to certificates valid at this moment and then to those marked
                ' for digital signature, so expired or encryption-only certificates are never
                ' offered.
                Certificados = Certificados.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                Dim Selecionado As X509Certificate2Collection = Certificados.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                ' An empty name opens an interactive single-selection dialog, which needs a
                ' desktop session. A non-empty name must exactly match a certificate's subject
                ' distinguished name.
                If NomeCertificado_A3 = "" Then
                    Dim Certificado As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(Selecionado, "Certificado(s) Digital(is) disponível(is)", _
                        "Selecione o Certificado Digital para uso no Vallerel" & vbNewLine & _
                        "                                                                                Sistemas Exemplo (00) 5555-0100", X509SelectionFlag.SingleSelection)
                    If Certificado.Count = 0 Then
                        cert.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    Else
                        cert = Certificado.Item(0)
                    End If
                Else
                    Dim TempCert As X509Certificate2Collection = Selecionado.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If TempCert.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbNewLine & "**//" & vbNewLine & NomeCertificado_A3 & vbNewLine & "**//" & vbNewLine & "É Inválido"
                        cert.Reset()
                        Return False
                    Else
                        cert = TempCert.Item(0)
                        store.Close()
                    End If
                End If
            End If
            ' Test-environment endpoints, chosen by UF. Several states share one virtual-authority
            ' endpoint. A UF with no line here keeps whatever Url the proxy already had.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                If UF = MyEnum.C_UF.AM Then _
                    WebNFE.Url = "https://homnfe.sefaz.am.gov.br/services2/services/RecepcaoEvento"
                If UF = MyEnum.C_UF.BA Then _
                    WebNFE.Url = "https://hnfe.sefaz.ba.gov.br/webservices/sre/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.CE Then _
                    WebNFE.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/RecepcaoEvento"
                If UF = MyEnum.C_UF.GO Then _
                    WebNFE.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/RecepcaoEvento?wsdl"
                If UF = MyEnum.C_UF.MT Then _
                    WebNFE.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/RecepcaoEvento?wsdl"
                If UF = MyEnum.C_UF.MS Then _
                    WebNFE.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services2/RecepcaoEvento"
                If UF = MyEnum.C_UF.MG Then _
                    WebNFE.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/RecepcaoEvento"
                If UF = MyEnum.C_UF.PR Then _
                    WebNFE.Url = "https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeRecepcaoEvento?wsdl"
                If UF = MyEnum.C_UF.PE Then _
                    WebNFE.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/RecepcaoEvento?wsdl"
                If UF = MyEnum.C_UF.RS Then _
                    WebNFE.Url = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.SP Then _
                    WebNFE.Url = "https://homologacao.nfe.fazenda.sp.gov.br/ws/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.RN_SVRS Then _
                    WebNFE.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                If UF = MyEnum.C_UF.PA Then _
                    WebNFE.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                If UF = MyEnum.C_UF.MA_SVAN Then _
                    WebNFE.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                If UF = MyEnum.C_UF.PI_SRVS Then _
                    WebNFE.Url = "https://hom.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                If UF = MyEnum.C_UF.AC_SVRS Then _
                    WebNFE.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.AP_SVRS Then _
                    WebNFE.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.ES Then _
                    WebNFE.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.DF_SVRS Then _
                    WebNFE.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.PB_SVRS Then _
                    WebNFE.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.RJ_SVRS Then _
                    WebNFE.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.SC_SVRS Then _
                    WebNFE.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.SE_SVRS Then _
                    WebNFE.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.RO_SVRS Then _
                    WebNFE.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.TO_SVRS Then _
                    WebNFE.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                ' Contingency overrides the UF choice. The default contingency endpoint is
                ' replaced when Sefaz_Contigencia maps the UF to "AN" or "RS"; any other answer
                ' keeps the default.
                If Contingencia = True Then
                    WebNFE.Url = "https://hom.nfe.fazenda.gov.br/SCAN/RecepcaoEvento/RecepcaoEvento.asmx"
                    If Sefaz_Contigencia(UF) = "AN" Then
                        WebNFE.Url = "https://hom.svc.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                    ElseIf Sefaz_Contigencia(UF) = "RS" Then
                        WebNFE.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                    End If
                End If
            End If
            ' Production endpoints, following the same pattern as the test branch. If Ambiente
            ' matches neither enum value, no URL is assigned at all.
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                If UF = MyEnum.C_UF.AM Then _
                    WebNFE.Url = "https://nfe.sefaz.am.gov.br/services2/services/RecepcaoEvento"
                If UF = MyEnum.C_UF.BA Then _
                    WebNFE.Url = "https://nfe.sefaz.ba.gov.br/webservices/sre/RecepcaoEvento.asmx"
                If UF = MyEnum.C_UF.CE Then _
                    WebNFE.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/RecepcaoEvento"
                If UF = MyEnum.C_UF.GO Then _
                    WebNFE.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/RecepcaoEvento?wsdl"
                If UF = MyEnum.C_UF.MT Then _
                    WebNFE.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/RecepcaoEvento?wsdl"
                If UF = MyEnum.C_UF.MS Then _
                    WebNFE.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/RecepcaoEvento"
                If UF = MyEnum.C_UF.MG Then _
                    WebNFE.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/RecepcaoEvento"
                If UF = MyEnum.C_UF.PR Then _
                    WebNFE.Url = "https://nfe.fazenda.pr.gov.br/nfe/NFeRecepcaoEvento?wsdl"
                If UF = MyEnum.C_UF.PE Then _
                    WebNFE.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/RecepcaoEvento"
                If UF = MyEnum.C_UF.RS Then _
                    WebNFE.Url = "https://nfe.sefazrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.SP Then _
                    WebNFE.Url = "https://nfe.fazenda.sp.gov.br/ws/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.RN_SVRS Then _
                   WebNFE.Url = "https://www.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                If UF = MyEnum.C_UF.PA Then _
                    WebNFE.Url = "https://www.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                If UF = MyEnum.C_UF.PI_SRVS Then _
                    WebNFE.Url = "https://www.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                If UF = MyEnum.C_UF.MA_SVAN Then _
                         WebNFE.Url = "https://www.sefazvirtual.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                If UF = MyEnum.C_UF.AC_SVRS Then _
                    WebNFE.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.AP_SVRS Then _
                    WebNFE.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.ES Then _
                    WebNFE.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.DF_SVRS Then _
                    WebNFE.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.PB_SVRS Then _
                    WebNFE.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.RJ_SVRS Then _
                    WebNFE.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.SC_SVRS Then _
                    WebNFE.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.SE_SVRS Then _
                    WebNFE.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.RO_SVRS Then _
                    WebNFE.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If UF = MyEnum.C_UF.TO_SVRS Then _
                    WebNFE.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                If Contingencia = True Then
                    WebNFE.Url = "https://www.scan.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                    If Sefaz_Contigencia(UF) = "AN" Then
                        WebNFE.Url = "https://www.svc.fazenda.gov.br/RecepcaoEvento/RecepcaoEvento.asmx"
                    ElseIf Sefaz_Contigencia(UF) = "RS" Then
                        WebNFE.Url = "https://nfe.svrs.rs.gov.br/ws/recepcaoevento/recepcaoevento.asmx"
                    End If
                End If
            End If

            ' An empty Url raises error 999. The outer Catch turns it into a False return, with
            ' "Linha:" and the description in MsgErro.
            If WebNFE.Url = "" Then
                Err.Raise(999, "DLL", "Atenção UF " & UF & " Não Suportada entre em Contato com o Desenvolvedor ")
            End If
            ' The SOAP header declares data version 1.00 and the numeric value of the UF enum as
            ' the state code.
            Dim Cabecalho As New NFe_GalbeVan.n_RecepcaoEvento.nfeCabecMsg
            Cabecalho.versaoDados = "1.00"
            Cabecalho.cUF = UF
            WebNFE.nfeCabecMsgValue = Cabecalho
            Cabecalho = Nothing

            ' The request body is a fresh parse of the lot file's content, so the service receives
            ' exactly what was written to disk.
            XmlDoc.LoadXml(XmlLote.InnerXml)
            WebNFE.ClientCertificates.Add(cert)
            ' Only the inner XML of the returned node is kept, meaning its children without the
            ' node itself.
            Dim RetornoWSString As String = WebNFE.nfeRecepcaoEvento(XmlDoc).InnerXml

            ' The namespace is removed from the child elements and declared once on a new
            ' retEnvEvento root, so the string parses as a single document in which every element
            ' inherits that namespace.
            RetornoWSString = RetornoWSString.Replace(" xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & "", "")
            RetornoWSString = "<retEnvEvento versao=" & Chr(34) & "1.00" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">" & RetornoWSString
            RetornoWSString = RetornoWSString & "</retEnvEvento>"
            ' MsgRetorno keeps the rebuilt reply text for the caller to inspect or log.
            MsgRetorno = RetornoWSString
            Dim xmlRetorno As New XmlDocument
            xmlRetorno.LoadXml(RetornoWSString)
            ' GetElementsByTagName returns matches in document order. Index 0 is the lot-level
            ' element, and index 1 is the one inside the first retEvento. For example, a lot cStat
            ' of 128 followed by an event cStat of 135 sets Lote_Cstat to 128 and Cstat to 135.
            ' Each read sits in its own Try, so a missing element leaves the previous property
            ' value in place.
            Dim nodeList As XmlNodeList
            '---------------------------------------------
            Try
91000:          nodeList = xmlRetorno.GetElementsByTagName("cOrgao")
91001:          Lote_cOrgao = nodeList(0).InnerText
            Catch ex As Exception

            End Try
            '---------------------------------------------
            Try
91002:          nodeList = xmlRetorno.GetElementsByTagName("cStat")
91003:          Lote_Cstat = nodeList(0).InnerText
            Catch ex As Exception

            End Try
            ' Lot-level reason text. The tpAmb read that follows takes index 1, so tpAmb is
            ' overwritten with the environment reported for the event, and that value is later
            ' exported.
            Try
91005:          nodeList = xmlRetorno.GetElementsByTagName("xMotivo")
91006:          Lote_xMotivo = nodeList(0).InnerText
            Catch ex As Exception

            End Try
            '---------------------------------------------
            Try
91007:          nodeList = xmlRetorno.GetElementsByTagName("tpAmb")
91008:          tpAmb = nodeList(1).InnerText
            Catch ex As Exception

            End Try
            ' verAplic uses index 1, the event's value rather than the lot's.
            Try
91009:          nodeList = xmlRetorno.GetElementsByTagName("verAplic")
91010:          verAplic = nodeList(1).InnerText
            Catch ex As Exception

            End Try
            '---------------------------------------------
            Try
91011:          nodeList = xmlRetorno.GetElementsByTagName("cStat")
91012:          Cstat = nodeList(1).InnerText
            Catch ex As Exception

            End Try
            ' Event-level reason text; if the reply holds no event, xMotivo keeps its earlier
            ' value.
            Try
91013:          nodeList = xmlRetorno.GetElementsByTagName("xMotivo")
91014:          xMotivo = nodeList(1).InnerText
            Catch ex As Exception

            End Try
            ' Index 0 is used because only the event block carries dhRegEvento.
            Try
91015:          nodeList = xmlRetorno.GetElementsByTagName("dhRegEvento")
91016:          dhRegEvento = nodeList(0).InnerText
            Catch ex As Exception

            End Try
91017:      If Cstat = "135" Then
                ' xEvento and nProt are read only when the event status is 135. The nProt read has
                ' no inner Try, so a 135 reply without nProt falls to the outer Catch. In every
                ' other status both fields are cleared.
                Try
91018:              nodeList = xmlRetorno.GetElementsByTagName("xEvento")
91019:              xEvento = nodeList(0).InnerText
                Catch ex As Exception

                End Try
91020:          nodeList = xmlRetorno.GetElementsByTagName("nProt")
91021:          nProt = nodeList(0).InnerText
            Else
91022:          xEvento = ""
91023:          nProt = ""
            End If
            '--------------------------------------
            xmlRetorno = Nothing
            '--------------------------------------
            Return True

        Catch ex As Exception
            ' Err.Erl reports the last numbered label that ran. For a failure while reading nProt,
            ' MsgErro starts with "Linha: 91020" or "Linha: 91021". A failure before the labeled
            ' section reports 0.
            MsgErro = "Linha: " & Err.Erl & Err.Description
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns the lot file written by Enviar_XML_Cancelamento into a procEventoNFe document holding
    ''' the signed evento plus a retEvento built from this instance's result properties, overwriting
    ''' ArquivoXML. It must run on the same instance after the send, or the retEvento values are
    ''' empty or stale. PastaSchema and CaminhoArquivoLog are not used.
    ''' </summary>
    Public Function Exportar_XML_Cancelamento(ByVal ArquivoXML As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String) As Boolean Implements ICancelamento_Evento.Exportar_XML_Cancelamento
        Try
            Dim StrXML As String
            Dim StrProcEvento As String

            Dim rdXml As New XmlTextReader(ArquivoXML)
            Dim XmlParcial As New XmlDocument()
            XmlParcial.Load(rdXml)
            rdXml.Close()

            ' Only the signed evento is kept from the envEvento file that Enviar_XML_Cancelamento
            ' wrote, without its declaration, idLote or envEvento wrapper.
            StrXML = XmlParcial.GetElementsByTagName("evento")(0).OuterXml
            ' The retEvento is rebuilt from stored fields rather than copied from the reply, so
            ' its cOrgao is the request's cOrgao property, not Lote_cOrgao.
            StrProcEvento = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>"
            StrProcEvento = StrProcEvento & "<procEventoNFe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "1.00" & Chr(34) & ">"
            StrProcEvento = StrProcEvento & StrXML
            StrProcEvento = StrProcEvento & "<retEvento versao=" & Chr(34) & "1.00" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">"
            StrProcEvento = StrProcEvento & "<infEvento>"
            ' tpAmb here is the value read back from the reply, because Enviar_XML_Cancelamento
            ' replaced the one that was set for the request.
            StrProcEvento = StrProcEvento & "<tpAmb>" & tpAmb & "</tpAmb>"
            StrProcEvento = StrProcEvento & "<verAplic>" & verAplic & "</verAplic>"
            StrProcEvento = StrProcEvento & "<cOrgao>" & cOrgao & "</cOrgao>"
            StrProcEvento = StrProcEvento & "<cStat>" & Cstat & "</cStat>"
            StrProcEvento = StrProcEvento & "<xMotivo>" & xMotivo & "</xMotivo>"
            StrProcEvento = StrProcEvento & "<chNFe>" & chNFe & "</chNFe>"
            StrProcEvento = StrProcEvento & "<tpEvento>" & tpEvento & "</tpEvento>"
            ' xEvento is empty whenever the event status was not 135, and in that case the element
            ' is left out instead of being written empty.
            If xEvento <> "" Then
                StrProcEvento = StrProcEvento & "<xEvento>" & xEvento & "</xEvento>"
            End If
            ' As in the request, CInt turns the padded sequence "01" back into 1.
            StrProcEvento = StrProcEvento & "<nSeqEvento>" & CInt(nSeqEvento) & "</nSeqEvento>"
            StrProcEvento = StrProcEvento & "<dhRegEvento>" & dhRegEvento & "</dhRegEvento>"
            StrProcEvento = StrProcEvento & "<nProt>" & nProt & "</nProt>"
            StrProcEvento = StrProcEvento & "</infEvento>"
            StrProcEvento = StrProcEvento & "</retEvento>"
            StrProcEvento = StrProcEvento & "</procEventoNFe>"

            ' The lot file is replaced by the final document, so the envEvento form no longer
            ' exists afterward.
            If File.Exists(ArquivoXML) Then
                File.Delete(ArquivoXML)
            End If
            Dim arquivo As StreamWriter
            arquivo = New StreamWriter(ArquivoXML, False)
            arquivo.WriteLine(StrProcEvento)
            arquivo.Close()

            Return True
        Catch ex As Exception
            MsgErro = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Creates the log file when it is missing and appends otherwise. Each call adds one line and
    ''' closes the file.
    ''' </summary>
    Private Sub EscreveLog(ByVal Texto As String, ByVal ArquivoLog As String)
        Dim Gravador As StreamWriter
        If Not File.Exists(ArquivoLog) Then
            Gravador = File.CreateText(ArquivoLog)
        Else
            Gravador = File.AppendText(ArquivoLog)
        End If
        Gravador.WriteLine(Texto)
        Gravador.Close()
    End Sub

    ''' <summary>
    ''' Plain storage, not read by any method in this class.
    ''' </summary>
    Public Property Extra() As String Implements ICancelamento_Evento.Extra
        Get
            Extra = mvarExtra
        End Get
        Set(value As String)
            mvarExtra = value
        End Set
    End Property

    Public Property idLote() As String Implements ICancelamento_Evento.idLote
        Get
            ' The stored text is parsed as Long and padded to 14 digits, so "123" becomes
            ' "00000000000123". A value that is empty or not numeric makes CLng throw when the
            ' property is read.
            idLote = Format(CLng(mvaridLote), "00000000000000")
        End Get
        Set(value As String)
            mvaridLote = value
        End Set
    End Property

    Public Property cOrgao() As String Implements ICancelamento_Evento.cOrgao
        Get
            cOrgao = mvarcOrgao
        End Get
        Set(value As String)
            mvarcOrgao = value
        End Set
    End Property

    ''' <summary>
    ''' Set by the caller for the request, then overwritten by Enviar_XML_Cancelamento with the
    ''' value from the reply.
    ''' </summary>
    Public Property tpAmb() As String Implements ICancelamento_Evento.tpAmb
        Get
            tpAmb = mvartpAmb
        End Get
        Set(value As String)
            mvartpAmb = value
        End Set
    End Property

    Public Property CNPJ() As String Implements ICancelamento_Evento.CNPJ
        Get
            CNPJ = mvarCNPJ
        End Get
        Set(value As String)
            mvarCNPJ = value
        End Set
    End Property

    Public Property chNFe() As String Implements ICancelamento_Evento.chNFe
        Get
            chNFe = mvarchNFe
        End Get
        Set(value As String)
            mvarchNFe = value
        End Set
    End Property

    Public Property dhEvento() As String Implements ICancelamento_Evento.dhEvento
        Get
            dhEvento = mvardhEvento
        End Get
        Set(value As String)
            mvardhEvento = value
        End Set
    End Property

    Public Property tpEvento() As String Implements ICancelamento_Evento.tpEvento
        Get
            tpEvento = mvartpEvento
        End Get
        Set(value As String)
            mvartpEvento = value
        End Set
    End Property

    ''' <summary>
    ''' Reads always return the number padded to two digits: "1" becomes "01". A stored value that
    ''' is empty or not numeric makes the getter throw.
    ''' </summary>
    Public Property nSeqEvento() As String Implements ICancelamento_Evento.nSeqEvento
        Get
            nSeqEvento = mvarnSeqEvento
            nSeqEvento = Format(CLng(nSeqEvento), "00")
        End Get
        Set(value As String)
            mvarnSeqEvento = value
        End Set
    End Property

    Public Property verEvento() As String Implements ICancelamento_Evento.verEvento
        Get
            verEvento = mvarverEvento
        End Get
        Set(value As String)
            mvarverEvento = value
        End Set
    End Property

    Public Property xJust() As String Implements ICancelamento_Evento.xJust
        Get
            xJust = mvarxJust
        End Get
        Set(value As String)
            mvarxJust = value
        End Set
    End Property

    ''' <summary>
    ''' Set only by failing paths; a successful call does not clear an earlier message.
    ''' </summary>
    Public Property MsgErro() As String Implements ICancelamento_Evento.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(value As String)
            mvarMsgErro = value
        End Set
    End Property

    Public Property MsgRetorno() As String Implements ICancelamento_Evento.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Public Property verAplic() As String Implements ICancelamento_Evento.verAplic
        Get
            verAplic = mvarverAplic
        End Get
        Set(value As String)
            mvarverAplic = value
        End Set
    End Property

    Public Property dhRegEvento() As String Implements ICancelamento_Evento.dhRegEvento
        Get
            dhRegEvento = mvardhRegEvento
        End Get
        Set(value As String)
            mvardhRegEvento = value
        End Set
    End Property

    Public Property xMotivo() As String Implements ICancelamento_Evento.xMotivo
        Get
            xMotivo = mvarxMotivo
        End Get
        Set(value As String)
            mvarxMotivo = value
        End Set
    End Property

    ''' <summary>
    ''' Event-level status from the reply. Enviar_XML_Cancelamento compares it with 135 to decide
    ''' whether xEvento and nProt are read.
    ''' </summary>
    Public Property Cstat() As String Implements ICancelamento_Evento.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(value As String)
            mvarCstat = value
        End Set
    End Property

    Public Property XmlGerado() As String Implements ICancelamento_Evento.XmlGerado
        Get
            XmlGerado = mvarXmlGerado
        End Get
        Set(value As String)
            mvarXmlGerado = value
        End Set
    End Property

    Public Property Lote_cOrgao() As String Implements ICancelamento_Evento.Lote_cOrgao
        Get
            Lote_cOrgao = mvarLote_cOrgao
        End Get
        Set(value As String)
            mvarLote_cOrgao = value
        End Set
    End Property

    ''' <summary>
    ''' Lot-level status from the reply, separate from the event's own Cstat.
    ''' </summary>
    Public Property Lote_Cstat() As String Implements ICancelamento_Evento.Lote_Cstat
        Get
            Lote_Cstat = mvarLote_Cstat
        End Get
        Set(value As String)
            mvarLote_Cstat = value
        End Set
    End Property

    Public Property Lote_xMotivo() As String Implements ICancelamento_Evento.Lote_xMotivo
        Get
            Lote_xMotivo = mvarLote_xMotivo
        End Get
        Set(value As String)
            mvarLote_xMotivo = value
        End Set
    End Property

    ''' <summary>
    ''' Input protocol of the invoice, sent in the request's nProt element.
    ''' </summary>
    Public Property nAut() As String Implements ICancelamento_Evento.nAut
        Get
            nAut = mvarnAut
        End Get
        Set(value As String)
            mvarnAut = value
        End Set
    End Property

    ''' <summary>
    ''' Output protocol for the event, filled only on status 135 and cleared otherwise.
    ''' </summary>
    Public Property nProt() As String Implements ICancelamento_Evento.nProt
        Get
            nProt = mvarnProt
        End Get
        Set(value As String)
            mvarnProt = value
        End Set
    End Property

    ''' <summary>
    ''' Event description from the reply, filled only on status 135. When empty,
    ''' Exportar_XML_Cancelamento omits the xEvento element.
    ''' </summary>
    Public Property xEvento() As String Implements ICancelamento_Evento.xEvento
        Get
            xEvento = mvarxEvento
        End Get
        Set(value As String)
            mvarxEvento = value
        End Set
    End Property
End Class
End Namespace
