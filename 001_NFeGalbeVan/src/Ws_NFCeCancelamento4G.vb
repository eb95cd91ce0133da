' Builds, sends and archives a cancellation event for an invoice, keeping every input and result
' as string properties on one instance. Gerar_XML_Cancelamento assembles an evento document from
' properties the caller sets, writes it to a file and has it signed. Enviar_XML_Cancelamento reads
' a signed event file, rewrites that same file as an envEvento batch, posts it with a client
' certificate, and stores both batch-level and event-level results. Exportar_XML_Cancelamento
' rereads that batch file and replaces it with a procEventoNFe built from the event and the
' results Enviar left in the properties, so it depends on Enviar having run on the same instance
' and file. Gerar and Enviar both refuse to run unless IDLiberacao matches a fixed literal or
' CodigoLiberacao(CNPJ).
Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography.X509Certificates

<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class Ws_NFCeCancelamento4G
    Implements INFCeCancelamento4G
    ''' <summary>
    ''' Stored as given; the idLote getter formats it only on read.
    ''' </summary>
    Dim mvaridLote As String
    Dim mvarcOrgao As String
    ''' <summary>
    ''' The Lote_ fields hold the batch-level answer of the reply, while Cstat, xMotivo, tpAmb and
    ''' verAplic receive the event-level answer.
    ''' </summary>
    Dim mvarLote_cOrgao As String
    Dim mvartpAmb As String
    Dim mvarCNPJ As String
    Dim mvarchNFe As String
    ''' <summary>
    ''' nAut is the protocol sent in the request's nProt element; nProt below is the protocol the
    ''' service returns for the event.
    ''' </summary>
    Dim mvarnAut As String
    Dim mvardhEvento As String
    Dim mvartpEvento As String
    Dim mvarnSeqEvento As String
    Dim mvarverEvento As String
    Dim mvarxCondicaoUso As String
    Dim mvarxJust As String
    Dim mvarMsgErro As String
    Dim mvarMsgRetorno As String
    Dim mvarverAplic As String
    Dim mvardhRegEvento As String
    Dim mvarxMotivo As String
    Dim mvarLote_xMotivo As String
    Dim mvarCstat As String
    Dim mvarLote_Cstat As String
    Dim mvarXmlGerado As String
    Dim mvarnProt As String
    Dim mvarxEvento As String
    Dim mvarExtra As String

    Public Property Extra() As String Implements INFCeCancelamento4G.Extra
        Get
            Extra = mvarExtra
        End Get

        Set(ByVal value As String)
            mvarExtra = value
        End Set
    End Property

    ''' <summary>
    ''' Pads the stored value to 14 digits, so "123" reads as "00000000000123"; text that CLng
    ''' cannot convert throws on every read.
    ''' </summary>
    Public Property idLote() As String Implements INFCeCancelamento4G.idLote
        Get
            idLote = Format(CLng(mvaridLote), "00000000000000")
        End Get

        Set(ByVal value As String)
            mvaridLote = value
        End Set
    End Property
    Public Property cOrgao() As String Implements INFCeCancelamento4G.cOrgao
        Get
            cOrgao = mvarcOrgao
        End Get
        Set(ByVal value As String)
            mvarcOrgao = value
        End Set
    End Property
    Public Property tpAmb() As String Implements INFCeCancelamento4G.tpAmb
        Get
            tpAmb = mvartpAmb
        End Get
        Set(ByVal value As String)
            mvartpAmb = value
        End Set
    End Property
    Public Property CNPJ() As String Implements INFCeCancelamento4G.CNPJ
        Get
            CNPJ = mvarCNPJ
        End Get
        Set(ByVal value As String)
            mvarCNPJ = value
        End Set
    End Property
    Public Property chNFe() As String Implements INFCeCancelamento4G.chNFe
        Get
            chNFe = mvarchNFe
        End Get
        Set(ByVal value As String)
            mvarchNFe = value
        End Set
    End Property
    Public Property dhEvento() As String Implements INFCeCancelamento4G.dhEvento
        Get
            dhEvento = mvardhEvento
        End Get
        Set(ByVal value As String)
            mvardhEvento = value
        End Set
    End Property
    Public Property tpEvento() As String Implements INFCeCancelamento4G.tpEvento
        Get
            tpEvento = mvartpEvento
        End Get
        Set(ByVal value As String)
            mvartpEvento = value
        End Set
    End Property
    ''' <summary>
    ''' Reads as two digits, so "1" becomes "01"; this padded form goes into the Id attribute, while
    ''' CInt turns it back to 1 for the nSeqEvento elements.
    ''' </summary>
    Public Property nSeqEvento() As String Implements INFCeCancelamento4G.nSeqEvento
        Get
            nSeqEvento = Format(CLng(mvarnSeqEvento), "00")
        End Get
        Set(ByVal value As String)
            mvarnSeqEvento = value
        End Set
    End Property
    Public Property verEvento() As String Implements INFCeCancelamento4G.verEvento
        Get
            verEvento = mvarverEvento
        End Get
        Set(ByVal value As String)
            mvarverEvento = value
        End Set
    End Property

    Public Property xJust() As String Implements INFCeCancelamento4G.xJust
        Get
            xJust = mvarxJust
        End Get
        Set(ByVal value As String)
            mvarxJust = value
        End Set
    End Property
    Public Property MsgErro() As String Implements INFCeCancelamento4G.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property
    Public Property MsgRetorno() As String Implements INFCeCancelamento4G.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property
    Public Property verAplic() As String Implements INFCeCancelamento4G.verAplic
        Get
            verAplic = mvarverAplic
        End Get

        Set(ByVal value As String)
            mvarverAplic = value
        End Set
    End Property
    Public Property dhRegEvento() As String Implements INFCeCancelamento4G.dhRegEvento
        Get
            dhRegEvento = mvardhRegEvento
        End Get
        Set(ByVal value As String)
            mvardhRegEvento = value
        End Set
    End Property
    Public Property xMotivo() As String Implements INFCeCancelamento4G.xMotivo
        Get
            xMotivo = mvarxMotivo
        End Get

        Set(ByVal value As String)
            mvarxMotivo = value
        End Set
    End Property
    Public Property Cstat() As String Implements INFCeCancelamento4G.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

    Public Property XmlGerado() As String Implements INFCeCancelamento4G.XmlGerado
        Get
            XmlGerado = mvarXmlGerado
        End Get
        Set(ByVal value As String)
            mvarXmlGerado = value
        End Set
    End Property
    Public Property Lote_cOrgao() As String Implements INFCeCancelamento4G.Lote_cOrgao
        Get
            Lote_cOrgao = mvarLote_cOrgao
        End Get
        Set(ByVal value As String)
            mvarLote_cOrgao = value
        End Set
    End Property

    Public Property Lote_Cstat() As String Implements INFCeCancelamento4G.Lote_Cstat
        Get
            Lote_Cstat = mvarLote_Cstat
        End Get
        Set(ByVal value As String)
            mvarLote_Cstat = value
        End Set
    End Property

    Public Property Lote_xMotivo() As String Implements INFCeCancelamento4G.Lote_xMotivo
        Get
            Lote_xMotivo = mvarLote_xMotivo
        End Get
        Set(ByVal value As String)
            mvarLote_xMotivo = value
        End Set
    End Property
    Public Property nAut() As String Implements INFCeCancelamento4G.nAut
        Get
            nAut = mvarnAut
        End Get
        Set(ByVal value As String)
            mvarnAut = value
        End Set
    End Property

    Public Property nProt() As String Implements INFCeCancelamento4G.nProt
        Get
            nProt = mvarnProt
        End Get
        Set(ByVal value As String)
            mvarnProt = value
        End Set
    End Property

    Public Property xEvento() As String Implements INFCeCancelamento4G.xEvento
        Get
            xEvento = mvarxEvento
        End Get
        Set(ByVal value As String)
            mvarxEvento = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True once the event file is written and signed. It returns False with MsgErro set
    ''' for a rejected liberation code, a signing failure or any exception.
    ''' PastaDestino\chNFe_Canc.xml is overwritten each time, and its path is left in XmlGerado for
    ''' the later steps.
    ''' </summary>
    Public Function Gerar_XML_Cancelamento(ByVal PastaDestino As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, ByVal UF As MyEnum.C_UF _
                    , ByVal Ambiente As Integer, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String _
                    , ByVal NomeCertificado_A3 As String, ByVal IDLiberacao As String) As Boolean Implements INFCeCancelamento4G.Gerar_XML_Cancelamento


        Try
            ' Checked before anything is written, so a wrong code leaves no file behind.
            If IDLiberacao <> "<CODIGO_LIBERACAO_MESTRE>" AndAlso IDLiberacao <> CodigoLiberacao(CNPJ) Then
                MsgErro = "Código de Liberação Inválido Para o CNPJ: " & CNPJ
                Return False
            End If
            Dim strXML As String = ""


            strXML = strXML & "<evento xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.00"">"
            ' The Id concatenates tpEvento, chNFe and the two-digit nSeqEvento after "ID"; the
            ' signature step receives TipoUri.infEventos, which refers to this element.
            strXML = strXML & "<infEvento Id=""ID" & System.Security.SecurityElement.Escape(tpEvento) & System.Security.SecurityElement.Escape(chNFe) & nSeqEvento & """>"
            strXML = strXML & "<cOrgao>" & System.Security.SecurityElement.Escape(cOrgao) & "</cOrgao>"
            strXML = strXML & "<tpAmb>" & System.Security.SecurityElement.Escape(tpAmb) & "</tpAmb>"
            strXML = strXML & "<CNPJ>" & System.Security.SecurityElement.Escape(CNPJ) & "</CNPJ>"
            strXML = strXML & "<chNFe>" & System.Security.SecurityElement.Escape(chNFe) & "</chNFe>"
            strXML = strXML & "<dhEvento>" & System.Security.SecurityElement.Escape(dhEvento) & "</dhEvento>"
            strXML = strXML & "<tpEvento>" & System.Security.SecurityElement.Escape(tpEvento) & "</tpEvento>"
            ' CInt drops the padding the property getter adds, so the element holds 1 rather than
            ' 01.
            strXML = strXML & "<nSeqEvento>" & CInt(nSeqEvento) & "</nSeqEvento>"
            strXML = strXML & "<verEvento>" & System.Security.SecurityElement.Escape(verEvento) & "</verEvento>"
            strXML = strXML & "<detEvento versao=""" & System.Security.SecurityElement.Escape(verEvento) & """>"
            strXML = strXML & "<descEvento>Cancelamento</descEvento>"
            strXML = strXML & "<nProt>" & System.Security.SecurityElement.Escape(nAut) & "</nProt>"
            strXML = strXML & "<xJust>" & System.Security.SecurityElement.Escape(xJust) & "</xJust>"
            strXML = strXML & "</detEvento>"
            strXML = strXML & "</infEvento>"
            strXML = strXML & "</evento>"
            ' The file name is built from the unescaped chNFe, so the key must be valid in a file
            ' name.
            Dim ArquivoGerado As String = PastaDestino & "\" & chNFe & "_Canc.xml"
            XmlGerado = ArquivoGerado
            If IO.File.Exists(ArquivoGerado) = True Then
                IO.File.Delete(ArquivoGerado)
            End If
            ' False means overwrite, which together with the delete above guarantees the file
            ' holds only this event.
            Dim GravaArq As New StreamWriter(ArquivoGerado, False)

            GravaArq.WriteLine(strXML)
            GravaArq.Close()
            Dim Nota As New NF_Eletronica
            ' Signing works on the file just written, so the file must be closed first; the result
            ' is expected in the same path.
            If Nota.Assinar(ArquivoGerado, TipoUri.infEventos, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, IDLiberacao) = False Then
                MsgErro = "Falha na Assinatura do Arquivo"

                ' The log is deleted before writing, so after a signing failure it holds only this
                ' one message.
                If File.Exists(CaminhoArquivoLog) Then
                    File.Delete(CaminhoArquivoLog)
                End If
                EscreveLog(MsgErro, CaminhoArquivoLog)

                Return False
            End If
            Return True
        Catch ex As Exception
            Gerar_XML_Cancelamento = False
            MsgErro = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Creates the log if it does not exist, otherwise appends; the writer is closed at once, so
    ''' each call opens and releases the file.
    ''' </summary>
    Private Sub EscreveLog(ByVal Texto As String, ByVal ArquivoLog As String)
        Dim Log As StreamWriter
        If Not File.Exists(ArquivoLog) Then
            Log = File.CreateText(ArquivoLog)
        Else
            Log = File.AppendText(ArquivoLog)
        End If
        Log.WriteLine(Texto)
        Log.Close()
    End Sub
    ''' <summary>
    ''' Expects ArquivoXml to be the signed event file from Gerar_XML_Cancelamento, and replaces its
    ''' content with the envEvento batch. It returns True once the reply parses, whatever cStat the
    ''' service reports. It returns False with MsgErro set for a bad liberation code, certificate
    ''' problems, an unsupported UF or any exception.
    ''' </summary>
    Public Function Enviar_XML_Cancelamento(ByVal ArquivoXml As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, ByVal UF As MyEnum.C_UF _
                    , ByVal Ambiente As Integer, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String _
                    , ByVal NomeCertificado_A3 As String, ByVal Contingencia As Boolean, ByVal IDLiberacao As String) As Boolean Implements INFCeCancelamento4G.Enviar_XML_Cancelamento
        Dim doc As New XmlDocument
        Dim strArquivo As String
        Dim strRetorno As String
        GetTipoProtocolo(UF)

        Dim WS As NFe_GalbeVan.NFCeRecepcaoEvento4G.NFeRecepcaoEvento4 = New NFe_GalbeVan.NFCeRecepcaoEvento4G.NFeRecepcaoEvento4
        Try
            ' DtdProcessing.Prohibit makes a document with a DTD throw instead of being processed.
            Dim LeitorEvento As New XmlTextReader(ArquivoXml)
            LeitorEvento.DtdProcessing = DtdProcessing.Prohibit
            Dim docEvento As New XmlDocument
            docEvento.Load(LeitorEvento)
            LeitorEvento.Close()

            strArquivo = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
            strArquivo = strArquivo & "<envEvento xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.00"">"
            strArquivo = strArquivo & "<idLote>" & idLote & "</idLote>"
            ' Embeds the signed event unchanged, so its signature still covers exactly the bytes
            ' Gerar signed.
            strArquivo = strArquivo & docEvento.InnerXml
            strArquivo = strArquivo & "</envEvento>"
            docEvento = Nothing


            ' Checked after the file is read but before it is rewritten, so a wrong code leaves
            ' the signed event file intact.
            If IDLiberacao <> "<CODIGO_LIBERACAO_MESTRE>" AndAlso IDLiberacao <> CodigoLiberacao(CNPJ) Then
                MsgErro = "Código de Liberação Inválido Para o CNPJ: " & CNPJ
                Return False
            End If


            'Grava o Arquivo
            If IO.File.Exists(ArquivoXml) = True Then
                ' From here the file holds the batch, not the bare event;
                ' Exportar_XML_Cancelamento relies on finding the evento element inside this
                ' batch.
                IO.File.Delete(ArquivoXml)
            End If
            Dim GravaArq As New StreamWriter(ArquivoXml, False)

            GravaArq.WriteLine(strArquivo)
            GravaArq.Close()

            ' Reloaded from disk so the document sent matches exactly what was written.
            Dim LeitorLote As New XmlTextReader(ArquivoXml)
            LeitorLote.DtdProcessing = DtdProcessing.Prohibit
            Dim docLote As New XmlDocument
            docLote.Load(LeitorLote)
            LeitorLote.Close()
            Dim cert As New Security.Cryptography.X509Certificates.X509Certificate2
            If TpCertificado = NFe_GalbeVan.TipoCertificado.A1 Then
                If Not IO.File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If
                cert = New Security.Cryptography.X509Certificates.X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = NFe_GalbeVan.TipoCertificado.A3 Then
                cert = New Security.Cryptography.X509Certificates.X509Certificate2

                Dim store As New Security.Cryptography.X509Certificates.X509Store("MY", Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
                store.Open(Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)

                Dim collection As Security.Cryptography.X509Certificates.X509Certificate2Collection = store.Certificates
                Dim validCertificates As Security.Cryptography.X509Certificates.X509Certificate2Collection = collection.Find(Security.Cryptography.X509Certificates.X509FindType.FindByTimeValid, Date.Now, False)
                ' Same filtering as in the status query: currently valid certificates that allow
                ' digital signature, with no chain validation required.
                Dim signingCertificates As Security.Cryptography.X509Certificates.X509Certificate2Collection = validCertificates.Find(Security.Cryptography.X509Certificates.X509FindType.FindByKeyUsage, Security.Cryptography.X509Certificates.X509KeyUsageFlags.DigitalSignature, False)
                If NomeCertificado_A3 = "" Then
                    Dim scollection As Security.Cryptography.X509Certificates.X509Certificate2Collection = Security.Cryptography.X509Certificates.X509Certificate2UI.SelectFromCollection(signingCertificates, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Vallerel" & vbCrLf & "                                                                                Exemplo Sistemas (00) 0000-0000", Security.Cryptography.X509Certificates.X509SelectionFlag.SingleSelection)
                    If scollection.Count = 0 Then
                        cert.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    Else
                        cert = scollection(0)
                    End If
                Else
                    Dim scollection As Security.Cryptography.X509Certificates.X509Certificate2Collection = signingCertificates.Find(Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If scollection.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        cert.Reset()
                        Return False
                    Else
                        cert = scollection(0)
                    End If
                    store.Close()
                End If
            End If

            ' An empty address means no endpoint for this UF. Err.Raise throws into the handler
            ' below, and because no numbered line has run yet, MsgErro starts with "Linha: 0".
            WS.Url = EnderecoWSNFCe.GetEnderecoWsNFCe(MyEnum.TpServico.TpRecepcaoEvento, Ambiente, UF, Contingencia)
            If WS.Url = "" Then
                Err.Raise(999, "DLL", "Atenção UF " & UF & " Não Suportada entre em Contato com o Desenvolvedor ")
            End If
            doc.LoadXml(docLote.InnerXml)

            WS.ClientCertificates.Add(cert)

            ' The reply node's InnerXml omits its own tag, so a retEnvEvento root with the
            ' namespace is rebuilt around the children after their own namespace declarations are
            ' stripped.
            strRetorno = WS.nfeRecepcaoEventoNF(doc).InnerXml

            strRetorno = strRetorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            strRetorno = "<retEnvEvento versao=""1.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & strRetorno

            strRetorno = strRetorno & "</retEnvEvento>"

            ' Kept before parsing, so MsgRetorno holds the reply even when a tag read below fails.
            MsgRetorno = strRetorno

            Dim xmlNFeRecepcaoLote As New XmlDocument
            Dim Lista As XmlNodeList


            ' The numbered lines that follow feed Err.Erl in the handler, so MsgErro names the
            ' read that failed. In document order, the batch's own cOrgao, cStat and xMotivo come
            ' before the nested event result, so index 0 gives the batch values and index 1 the
            ' event values. A reply without a second occurrence makes Lista(1) Nothing, and the
            ' read throws.
            xmlNFeRecepcaoLote.LoadXml(strRetorno)
91000:      Lista = xmlNFeRecepcaoLote.GetElementsByTagName("cOrgao")
91001:      Lote_cOrgao = Lista(0).InnerText
91002:      Lista = xmlNFeRecepcaoLote.GetElementsByTagName("cStat")
91003:      Lote_Cstat = Lista(0).InnerText

91004:
91005:      Lista = xmlNFeRecepcaoLote.GetElementsByTagName("xMotivo")

91006:      Lote_xMotivo = Lista(0).InnerText

91007:      Lista = xmlNFeRecepcaoLote.GetElementsByTagName("tpAmb")
91008:      tpAmb = Lista(1).InnerText
91009:      Lista = xmlNFeRecepcaoLote.GetElementsByTagName("verAplic")
91010:      verAplic = Lista(1).InnerText
91011:      Lista = xmlNFeRecepcaoLote.GetElementsByTagName("cStat")
91012:      Cstat = Lista(1).InnerText
91013:      Lista = xmlNFeRecepcaoLote.GetElementsByTagName("xMotivo")
91014:      xMotivo = Lista(1).InnerText

91015:      Lista = xmlNFeRecepcaoLote.GetElementsByTagName("dhRegEvento")
91016:      dhRegEvento = Lista(0).InnerText
91017:      If Cstat = "135" Then
                ' Under status 135 xEvento is optional and silently skipped, but nProt must exist
                ' or the outer handler returns False; any other status clears both so Exportar
                ' leaves xEvento out and writes an empty nProt.
                Try
91018:              Lista = xmlNFeRecepcaoLote.GetElementsByTagName("xEvento")
91019:              xEvento = Lista(0).InnerText

                Catch

                End Try
91020:          Lista = xmlNFeRecepcaoLote.GetElementsByTagName("nProt")
91021:          nProt = Lista(0).InnerText
            Else
91022:          xEvento = ""
91023:          nProt = ""
            End If
            xmlNFeRecepcaoLote = Nothing
            Return True
        Catch ex As Exception
            ' Err.Erl gives the label of the last numbered line reached, for example 91008 when
            ' the second tpAmb is missing; Err.Description carries the exception message.
            MsgErro = "Linha: " & Err.Erl & Err.Description

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Expects ArquivoXML to be the batch file left by Enviar_XML_Cancelamento and overwrites it
    ''' with the processed event. It uses the properties Enviar filled, so calling it on a fresh
    ''' instance writes empty or failing values. It returns False with MsgErro on any exception,
    ''' including a file with no evento element.
    ''' </summary>
    Public Function Exportar_XML_Cancelamento(ByVal ArquivoXML As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String) As Boolean Implements INFCeCancelamento4G.Exportar_XML_Cancelamento
        Try
            'Exportar
            Dim LeitorLote As New XmlTextReader(ArquivoXML)
            LeitorLote.DtdProcessing = DtdProcessing.Prohibit
            Dim docLote As New XmlDocument
            docLote.Load(LeitorLote)
            LeitorLote.Close()


            ' Only the signed evento is kept from the envEvento batch, without its declaration,
            ' idLote or envEvento wrapper.
            Dim strEnvEvento As String = docLote.GetElementsByTagName("evento")(0).OuterXml


            Dim strArquivo As String
            strArquivo = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
            strArquivo = strArquivo & "<procEventoNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.00"">"
            strArquivo = strArquivo & strEnvEvento
            strArquivo = strArquivo & "<retEvento versao=""1.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">"
            strArquivo = strArquivo & "<infEvento>"
            ' tpAmb here is the event-level value Enviar read from the reply, which replaced the
            ' value the caller set; cOrgao below is still the caller's request value, not
            ' Lote_cOrgao.
            strArquivo = strArquivo & "<tpAmb>" & System.Security.SecurityElement.Escape(tpAmb) & "</tpAmb>"
            strArquivo = strArquivo & "<verAplic>" & System.Security.SecurityElement.Escape(verAplic) & "</verAplic>"
            strArquivo = strArquivo & "<cOrgao>" & System.Security.SecurityElement.Escape(cOrgao) & "</cOrgao>"
            strArquivo = strArquivo & "<cStat>" & System.Security.SecurityElement.Escape(Cstat) & "</cStat>"
            strArquivo = strArquivo & "<xMotivo>" & System.Security.SecurityElement.Escape(xMotivo) & "</xMotivo>"
            strArquivo = strArquivo & "<chNFe>" & System.Security.SecurityElement.Escape(chNFe) & "</chNFe>"
            strArquivo = strArquivo & "<tpEvento>" & System.Security.SecurityElement.Escape(tpEvento) & "</tpEvento>"
            ' An empty xEvento, left by any status other than 135 or by a reply without that tag,
            ' omits the element entirely.
            If xEvento <> "" Then
                strArquivo = strArquivo & "<xEvento>" & System.Security.SecurityElement.Escape(xEvento) & "</xEvento>"
            End If
            ' CInt throws if nSeqEvento is not numeric, which aborts the export before the file is
            ' touched.
            strArquivo = strArquivo & "<nSeqEvento>" & CInt(nSeqEvento) & "</nSeqEvento>"
            strArquivo = strArquivo & "<dhRegEvento>" & System.Security.SecurityElement.Escape(dhRegEvento) & "</dhRegEvento>"
            strArquivo = strArquivo & "<nProt>" & System.Security.SecurityElement.Escape(nProt) & "</nProt>"
            strArquivo = strArquivo & "</infEvento>"
            strArquivo = strArquivo & "</retEvento>"

            strArquivo = strArquivo & "</procEventoNFe>"

            'Grava o Arquivo
            If IO.File.Exists(ArquivoXML) = True Then
                ' The batch file is replaced only after the whole document is built, so a failure
                ' above leaves the batch file as it was.
                IO.File.Delete(ArquivoXML)
            End If
            Dim GravaArq As New StreamWriter(ArquivoXML, False)

            GravaArq.WriteLine(strArquivo)
            GravaArq.Close()
            Return True
        Catch ex As Exception
            Exportar_XML_Cancelamento = False
            MsgErro = ex.Message
        End Try
    End Function




End Class
