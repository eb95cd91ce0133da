Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml


Namespace CartaCorrecaoCTe
    ''' <summary>
    ''' Holds the data of one correction-letter event for a CT-e and drives it through three steps:
    ''' Gerar_CCe builds and signs the event file, Enviar_Cce sends a file to the reception service
    ''' and copies the reply into this object's properties, and Exportar_CCe merges a sent file with
    ''' those reply properties. Exportar_CCe reads Cstat, nProt, dhRegEvento and the other reply
    ''' fields, so it only gives meaningful output after Enviar_Cce has run on the same instance.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.None)> _
    Public Class Ws_CartaCorrecaoCTE
        Implements ICartaCorrecaoCTe
#Region "Propriedades"
        ''' <summary>
        ''' Kept as the caller's raw text; the idLote getter pads it on every read.
        ''' </summary>
        Dim mvaridLote As String
        Dim mvarcOrgao As String
        ''' <summary>
        ''' Set by the caller for the request, then replaced by Enviar_Cce with the tpAmb found in
        ''' the service reply.
        ''' </summary>
        Dim mvartpAmb As String
        Dim mvarCNPJ As String
        Dim mvarchCTe As String
        Dim mvardhEvento As String
        Dim mvartpEvento As String
        Dim mvarnSeqEvento As String
        Dim mvarverEvento As String
        Dim mvarxCondicaoUso As String
        Dim mvarxCorrecao As String
        ''' <summary>
        ''' Every failure path writes a message here. No method resets it on success, so it can
        ''' still hold text from an earlier failed call.
        ''' </summary>
        Dim mvarMsgErro As String
        Dim mvarMsgRetorno As String
        Dim mvarverAplic As String
        Dim mvardhRegEvento As String
        Dim mvarxMotivo As String
        Dim mvarCstat As String
        ''' <summary>
        ''' Holds the path of the file Gerar_CCe wrote, not the XML text itself.
        ''' </summary>
        Dim mvarXmlGerado As String
        Dim mvarnProt As String
        ''' <summary>
        ''' Created with the instance, so Campos can be read before a caller assigns one. Gerar_CCe
        ''' reads it by index from 1 to Count.
        ''' </summary>
        Dim mvarCampos As New Campos_CTe
#End Region

#Region "Métodos"

        ''' <summary>
        ''' The setter replaces the whole collection rather than adding items to it.
        ''' </summary>
        Public Property Campos As Campos_CTe Implements ICartaCorrecaoCTe.Campos
            Get
                Return mvarCampos
            End Get
            Set(ByVal value As Campos_CTe)
                mvarCampos = value
            End Set
        End Property


        ''' <summary>
        ''' The getter parses the stored text as Long and pads it to 14 digits, so "123" reads as
        ''' "00000000000123". An unset value reads as zero, which both Gerar_CCe and Enviar_Cce
        ''' reject. Non-numeric text makes the conversion throw.
        ''' </summary>
        Public Property idLote() As String Implements ICartaCorrecaoCTe.idLote
            Get
                Return Format(CLng(Me.mvaridLote), "00000000000000")
            End Get
            Set(ByVal value As String)
                Me.mvaridLote = value
            End Set
        End Property

        ''' <summary>
        ''' Sent in the event as typed. Enviar_Cce then overwrites it with the cOrgao in the reply,
        ''' and Exportar_CCe writes that reply value.
        ''' </summary>
        Public Property cOrgao() As String Implements ICartaCorrecaoCTe.cOrgao
            Get
                Return Me.mvarcOrgao
            End Get
            Set(ByVal value As String)
                Me.mvarcOrgao = value
            End Set
        End Property

        Public Property tpAmb() As String Implements ICartaCorrecaoCTe.tpAmb
            Get
                Return Me.mvartpAmb
            End Get
            Set(ByVal value As String)
                Me.mvartpAmb = value
            End Set
        End Property

        Public Property CNPJ() As String Implements ICartaCorrecaoCTe.CNPJ
            Get
                Return Me.mvarCNPJ
            End Get
            Set(ByVal value As String)
                Me.mvarCNPJ = value
            End Set
        End Property

        Public Property chCTe() As String Implements ICartaCorrecaoCTe.chCTe
            Get
                Return Me.mvarchCTe
            End Get
            Set(ByVal value As String)
                Me.mvarchCTe = value
            End Set
        End Property

        Public Property dhEvento() As String Implements ICartaCorrecaoCTe.dhEvento
            Get
                Return Me.mvardhEvento
            End Get
            Set(ByVal value As String)
                Me.mvardhEvento = value
            End Set
        End Property

        Public Property tpEvento() As String Implements ICartaCorrecaoCTe.tpEvento
            Get
                Return Me.mvartpEvento
            End Get
            Set(ByVal value As String)
                Me.mvartpEvento = value
            End Set
        End Property

        ''' <summary>
        ''' The getter pads to two digits, so "3" reads as "03". That padded form goes into the Id
        ''' attribute, while the nSeqEvento elements use CInt and get "3". Values of 100 or more
        ''' keep all their digits, because the format does not truncate. Non-numeric text throws.
        ''' </summary>
        Public Property nSeqEvento() As String Implements ICartaCorrecaoCTe.nSeqEvento
            Get
                Return Format(CLng(Me.mvarnSeqEvento), "00")
            End Get
            Set(ByVal value As String)
                Me.mvarnSeqEvento = value
            End Set
        End Property
        Public Property verEvento() As String Implements ICartaCorrecaoCTe.verEvento
            Get
                Return Me.mvarverEvento
            End Get
            Set(ByVal value As String)
                Me.mvarverEvento = value
            End Set
        End Property


        Public Property xCorrecao() As String Implements ICartaCorrecaoCTe.xCorrecao
            Get
                Return Me.mvarxCorrecao
            End Get
            Set(ByVal value As String)
                Me.mvarxCorrecao = value
            End Set
        End Property

        ''' <summary>
        ''' Read by the caller after any method returns False.
        ''' </summary>
        Public Property MsgErro() As String Implements ICartaCorrecaoCTe.MsgErro
            Get
                Return Me.mvarMsgErro
            End Get
            Set(ByVal value As String)
                Me.mvarMsgErro = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the full reply after Enviar_Cce rewraps it in a retEventoCTe root with the portal
        ''' namespace.
        ''' </summary>
        Public Property MsgRetorno() As String Implements ICartaCorrecaoCTe.MsgRetorno
            Get
                Return Me.mvarMsgRetorno
            End Get
            Set(ByVal value As String)
                Me.mvarMsgRetorno = value
            End Set
        End Property
        ''' <summary>
        ''' Filled from the reply by Enviar_Cce. Exportar_CCe escapes it when writing, because it is
        ''' free text.
        ''' </summary>
        Public Property verAplic() As String Implements ICartaCorrecaoCTe.verAplic
            Get
                Return Me.mvarverAplic
            End Get
            Set(ByVal value As String)
                Me.mvarverAplic = value
            End Set
        End Property

        Public Property dhRegEvento() As String Implements ICartaCorrecaoCTe.dhRegEvento
            Get
                Return Me.mvardhRegEvento
            End Get
            Set(ByVal value As String)
                Me.mvardhRegEvento = value
            End Set
        End Property

        Public Property xMotivo() As String Implements ICartaCorrecaoCTe.xMotivo
            Get
                Return Me.mvarxMotivo
            End Get
            Set(ByVal value As String)
                Me.mvarxMotivo = value
            End Set
        End Property

        ''' <summary>
        ''' Filled from the reply's first cStat element. Only the value "135" makes Enviar_Cce read
        ''' nProt.
        ''' </summary>
        Public Property Cstat() As String Implements ICartaCorrecaoCTe.Cstat
            Get
                Return Me.mvarCstat
            End Get
            Set(ByVal value As String)
                Me.mvarCstat = value
            End Set
        End Property


        Public Property XmlGerado() As String Implements ICartaCorrecaoCTe.XmlGerado
            Get
                Return Me.mvarXmlGerado
            End Get
            Set(ByVal value As String)
                Me.mvarXmlGerado = value
            End Set
        End Property

        ''' <summary>
        ''' Empty unless the last Enviar_Cce call received cStat "135". Exportar_CCe writes whatever
        ''' is here, including an empty value.
        ''' </summary>
        Public Property nProt() As String Implements ICartaCorrecaoCTe.nProt
            Get
                Return Me.mvarnProt
            End Get
            Set(ByVal value As String)
                Me.mvarnProt = value
            End Set
        End Property

        ''' <summary>
        ''' Checks the release code, builds the eventoCTe text from the properties and Campos,
        ''' writes it to PastaDestino, signs that file through Assinatura, and validates it against
        ''' the CCe_CTe schema. It returns True only if signing and validation pass and idLote is
        ''' nonzero. Any exception is caught, leaving the message in MsgErro.
        ''' </summary>
        Public Function Gerar_CCe(ByVal PastaDestino As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, ByVal UF As C_UF_CCe, ByVal Ambiente As Integer, ByVal TpCertificado As TipoCertificado_CCe, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal IDLiberacao As String) As Boolean Implements ICartaCorrecaoCTe.Gerar_CCe
            Dim x As Integer
            Dim raiz As String
            Dim xCondUso As String
            Dim ArquivoXml As String
            Dim sw As StreamWriter

            Try
                ' COD LIB
                If IDLiberacao <> "CODIGO_LIBERACAO_MESTRE" Then
                    If IDLiberacao <> CodigoLiberacao(Me.CNPJ) Then
                        MsgErro = "Código de Liberação Inválido Para o CNPJ: " & Me.CNPJ
                        Return False
                    End If
                End If

                ' Fixed legal text inserted without escaping. It holds no <, > or & characters, so
                ' it stays well-formed.
                xCondUso = "A Carta de Correcao e disciplinada pelo Art. 58-B do CONVENIO/SINIEF 06/89: " & _
                 "Fica permitida a utilizacao de carta de correcao, para regularizacao de erro ocorrido " & _
                 "na emissao de documentos fiscais relativos a prestacao de servico de transporte, desde " & _
                 "que o erro nao esteja relacionado com: I - as variaveis que determinam o valor do imposto " & _
                 "tais como: base de calculo, aliquota, diferenca de preco, quantidade, valor da prestacao;II - a " & _
                 "correcao de dados cadastrais que implique mudanca do emitente, tomador, remetente ou do " & _
                 "destinatario;III - a data de emissao ou de saida."

                raiz = ""
                raiz += "<eventoCTe xmlns=""http://www.portalfiscal.inf.br/cte"" versao=""2.00"">"
                ' The Id is "ID" followed by tpEvento, chCTe and the two-digit nSeqEvento. With
                ' nSeqEvento "3", the Id ends in chCTe & "03". The header values are concatenated
                ' unescaped, so they must not contain XML markup characters.
                raiz += "<infEvento Id=""ID" & Me.tpEvento & Me.chCTe & Me.nSeqEvento & """>"
                raiz += "<cOrgao>" & Me.cOrgao & "</cOrgao>"
                raiz += "<tpAmb>" & Me.tpAmb & "</tpAmb>"
                raiz += "<CNPJ>" & Me.CNPJ & "</CNPJ>"
                raiz += "<chCTe>" & Me.chCTe & "</chCTe>"
                raiz += "<dhEvento>" & Me.dhEvento & "</dhEvento>"
                raiz += "<tpEvento>" & Me.tpEvento & "</tpEvento>"
                ' CInt removes the padding the property getter adds, giving "3" rather than "03"
                ' here.
                raiz += "<nSeqEvento>" & CInt(Me.nSeqEvento) & "</nSeqEvento>"
                raiz += "<detEvento versaoEvento=""" & verEvento & """>"
                raiz += "<evCCeCTe>"
                raiz += "<descEvento>Carta de Correcao</descEvento>"

                ' Indexes Campos from 1 through Count. An empty collection produces no infCorrecao
                ' elements at all.
                For x = 1 To mvarCampos.Count
                    raiz += "<infCorrecao>"
                    ' SecurityElement.Escape turns <, >, &, quotes and apostrophes into entities,
                    ' so user-typed values cannot break the document.
                    raiz += "<grupoAlterado>" & System.Security.SecurityElement.Escape(mvarCampos(x).Grupo) & "</grupoAlterado>"
                    raiz += "<campoAlterado>" & System.Security.SecurityElement.Escape(mvarCampos(x).Campo) & "</campoAlterado>"
                    raiz += "<valorAlterado>" & System.Security.SecurityElement.Escape(mvarCampos(x).Valor) & "</valorAlterado>"
                    raiz += "<nroItemAlterado>" & System.Security.SecurityElement.Escape(mvarCampos(x).nItem) & "</nroItemAlterado>"
                    raiz += "</infCorrecao>"
                Next

                raiz += "<xCondUso>" & xCondUso & "</xCondUso>"
                raiz += "</evCCeCTe>"
                raiz += "</detEvento>"
                raiz += "</infEvento>"
                raiz += "</eventoCTe>"


                ' Example: PastaDestino "C:\cce" gives "C:\cce\" & chCTe & "_CCe.xml". A later
                ' call for the same key overwrites the earlier file.
                ArquivoXml = PastaDestino & "\" & Me.chCTe & "_CCe.xml"
                ' Set before signing and validation, so it names the file even when a later step
                ' fails.
                XmlGerado = ArquivoXml

                If File.Exists(ArquivoXml) Then File.Delete(ArquivoXml)

                ' Written without an XML declaration. Enviar_Cce adds one when it rewrites the
                ' file.
                sw = New StreamWriter(ArquivoXml, False)
                sw.WriteLine(raiz)
                sw.Close()


                Dim oAss As Assinatura = New Assinatura

                ' Assinar receives the file path plus the certificate choice. On failure, the log
                ' file is deleted first, so it ends up holding only this message.
                If oAss.Assinar(ArquivoXml, TipoUri.Carta_Correcao, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, IDLiberacao) = False Then
                    MsgErro = "Falha na Assinatura do Arquivo"
                    If File.Exists(CaminhoArquivoLog) Then File.Delete(CaminhoArquivoLog)
                    EscreveLog(MsgErro, CaminhoArquivoLog)
                    Return False
                End If

                Dim Validacao As ValidacaoXml = New ValidacaoXml

                ' Or, unlike OrElse, evaluates both sides. ValidaXml always runs, and CLng(idLote)
                ' runs even after a validation failure. An idLote that cannot convert throws into
                ' the Catch.
                If Validacao.ValidaXml(ArquivoXml, PastaSchema, CaminhoArquivoLog, TP_Validacao.CCe_CTe) = False Or CLng(idLote) = 0 Then

                    ' A zero idLote deletes whatever is at CaminhoArquivoLog and replaces it with
                    ' this single message, even when ValidaXml also failed.
                    If CLng(idLote) = 0 Then
                        If File.Exists(CaminhoArquivoLog) Then File.Delete(CaminhoArquivoLog)
                        EscreveLog("Campo idLote Inválido", CaminhoArquivoLog)
                    End If

                    MsgErro = "Falha na Validação"
                    Return False
                End If

                Return True

            Catch ex As Exception
                ' Returns False through the function-name variable, with the exception text as
                ' MsgErro.
                Gerar_CCe = False
                MsgErro = ex.Message
            End Try

        End Function

        ''' <summary>
        ''' Loads the signed event at ArquivoXml, rewrites it in place with a UTF-8 declaration, and
        ''' validates it as a batch. It then picks a certificate and the service address from
        ''' Ambiente, UF and Contingencia, and calls the reception service. The rewrapped reply goes
        ''' to MsgRetorno, and individual reply fields go into the properties. True means only that
        ''' the call completed and the reply parsed; acceptance must be judged from Cstat.
        ''' </summary>
        Public Function Enviar_Cce(ByVal ArquivoXml As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String, ByVal UF As C_UF_CCe, ByVal Ambiente As Integer, ByVal TpCertificado As TipoCertificado_CCe, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contingencia As Boolean, ByVal IDLiberacao As String) As Boolean Implements ICartaCorrecaoCTe.Enviar_Cce
            Dim myEnv As New c_RecepcaoEvento.CteRecepcaoEvento
            Dim xmlDoc As New XmlDocument
            Try

                Dim Lote As String
                Dim cabec As c_RecepcaoEvento.cteCabecMsg
                Dim nodes As XmlNodeList
                Dim XmlStr As String
                Dim sw As StreamWriter

                Dim xmlReader As New XmlTextReader(ArquivoXml)
                ' Clearing the resolver stops the reader from fetching external DTDs or entities
                ' named in the file.
                xmlReader.XmlResolver = Nothing
                Dim xmlevento As New XmlDocument
                xmlevento.Load(xmlReader)
                xmlReader.Close()
                ' The loaded document is expected to lack its own declaration, as Gerar_CCe writes
                ' it, because InnerXml would carry any existing declaration along.
                Lote = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
                Lote += xmlevento.InnerXml
                xmlevento = Nothing

                ' Same release-code rule as Gerar_CCe. Here it runs after the file has been read,
                ' so a missing or malformed file fails first with the load exception.
                If IDLiberacao <> "CODIGO_LIBERACAO_MESTRE" Then
                    If IDLiberacao <> CodigoLiberacao(Me.CNPJ) Then
                        MsgErro = "Código de Liberação Inválido Para o CNPJ: " & Me.CNPJ
                        Return False
                    End If
                End If

                ' Replaces the input file, so the file on disk becomes the declared version that
                ' is validated and sent.
                If File.Exists(ArquivoXml) Then File.Delete(ArquivoXml)
                sw = New StreamWriter(ArquivoXml, False)
                sw.WriteLine(Lote)
                sw.Close()

                Dim Validacao As ValidacaoXml = New ValidacaoXml()

                ' Same combined check as in Gerar_CCe, but against the Lote_CCe_CTe schema. Both
                ' sides are always evaluated.
                If Validacao.ValidaXml(ArquivoXml, PastaSchema, CaminhoArquivoLog, TP_Validacao.Lote_CCe_CTe) = False Or CLng(idLote) = 0 Then

                    If CLng(idLote) = 0 Then
                        If File.Exists(CaminhoArquivoLog) Then File.Delete(CaminhoArquivoLog)
                        EscreveLog("Campo idLote Inválido", CaminhoArquivoLog)
                    End If

                    MsgErro = "Falha na Validação"
                    Return False
                End If

                Dim Reader As New XmlTextReader(ArquivoXml)
                Reader.XmlResolver = Nothing
                Dim xmlArquivo As New XmlDocument()
                xmlArquivo.Load(Reader)
                Reader.Close()

                ' Starts as an empty certificate. If TpCertificado is neither A1 nor A3, that
                ' empty certificate is the one attached to the request.
                Dim cer As X509Certificate2 = New X509Certificate2
                If TpCertificado = TipoCertificado_CCe.A1 Then

                    ' The file must exist before it is opened. The password constructor then loads
                    ' the certificate and its key from that file.
                    If Not File.Exists(ArquivoCertificado_A1) Then
                        MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                        Return False

                    End If

                    cer = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)

                ElseIf TpCertificado = TipoCertificado_CCe.A3 Then
                    cer = New X509Certificate2
                    ' A3 uses the current user's personal ("MY") store. It keeps only certificates
                    ' whose validity period includes now, then only those with the
                    ' DigitalSignature key usage. Passing False means the chain itself is not
                    ' validated.
                    Dim st As X509Store = New X509Store("MY", StoreLocation.CurrentUser)
                    st.Open(OpenFlags.OpenExistingOnly)
                    Dim certificados As X509Certificate2Collection = st.Certificates
                    Dim validos As X509Certificate2Collection = certificados.Find(X509FindType.FindByTimeValid, DateTime.Now, False)

                    Dim filtrados As X509Certificate2Collection = validos.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                    Dim encontrados As X509Certificate2Collection


                    ' An empty name opens the interactive selection dialog, which needs a desktop
                    ' session. Cancelling it returns an empty collection and fails the call.
                    If NomeCertificado_A3 = "" Then
                        encontrados = X509Certificate2UI.SelectFromCollection(filtrados, "Certificado(s) Digital(is) disponível(is)", _
                            "Selecione o Certificado Digital para uso no Vallerel" & vbCrLf & "                                                                                Fornecedor Exemplo (00) 5555-0100", _
                            X509SelectionFlag.SingleSelection)

                        If encontrados.Count = 0 Then
                            cer.Reset()
                            MsgErro = "Nenhum Certificado foi escolhido"
                            Return False
                        End If

                        cer = encontrados(0)
                    Else

                        ' The given text must match a filtered certificate's subject distinguished
                        ' name. The first match is used.
                        encontrados = filtrados.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)

                        If encontrados.Count = 0 Then
                            MsgErro = "O Certificado informado: " & vbCrLf & _
                                "**//" & vbCrLf & _
                                NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                            cer.Reset()
                            Return False
                        End If

                        cer = encontrados(0)
                        st.Close()
                    End If
                End If

                ' Each matching If overwrites Url, and several UF values share one address, as the
                ' SVRS members do. In homologation, Contingencia clears Url, which makes the check
                ' below fail. An Ambiente equal to neither enum value leaves Url as the proxy
                ' already had it.
                If Ambiente = TP_Ambiente_CCe.Homologacao Then
                    If UF = C_UF_CCe.MT Then myEnv.Url = "https://homologacao.sefaz.mt.gov.br/ctews2/services/CteRecepcaoEvento?wsdl"
                    If UF = C_UF_CCe.MS Then myEnv.Url = "https://homologacao.cte.ms.gov.br/cteWEB/CteRecepcaoEvento.asmx"
                    If UF = C_UF_CCe.MG Then myEnv.Url = "https://hcte.fazenda.mg.gov.br/cte/services/RecepcaoEvento"
                    If UF = C_UF_CCe.PR Then myEnv.Url = "https://homologacao.cte.fazenda.pr.gov.br/cte/CteRecepcaoEvento"
                    If UF = C_UF_CCe.RS Then myEnv.Url = "https://cte-homologacao.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.SP Then myEnv.Url = "https://homologacao.nfe.fazenda.sp.gov.br/cteweb/services/cteRecepcaoEvento.asmx"
                    If UF = C_UF_CCe.PE Then myEnv.Url = "https://homologacao.nfe.fazenda.sp.gov.br/cteweb/services/cteRecepcaoEvento.asmx"
                    If UF = C_UF_CCe.AM Then myEnv.Url = "https://cte-homologacao.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.BA Then myEnv.Url = "https://cte-homologacao.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.CE Then myEnv.Url = "https://cte-homologacao.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.GO Then myEnv.Url = "https://cte-homologacao.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"


                    If UF = C_UF_CCe.ES_SVRS Then myEnv.Url = "https://homologacao.cte.sefaz.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.DF_SVRS Then myEnv.Url = "https://homologacao.cte.sefaz.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.PB_SVRS Then myEnv.Url = "https://homologacao.cte.sefaz.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.RJ_SVRS Then myEnv.Url = "https://homologacao.cte.sefaz.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.RO_SVRS Then myEnv.Url = "https://homologacao.cte.sefaz.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.SC_SVRS Then myEnv.Url = "https://homologacao.cte.sefaz.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"

                    If Contingencia = True Then
                        myEnv.Url = ""
                    End If
                End If

                'Producao
                If Ambiente = TP_Ambiente_CCe.Producao Then
                    ' In production, Contingencia replaces whatever the UF chose with one fixed
                    ' address, whichever UF was given.
                    If UF = C_UF_CCe.MT Then myEnv.Url = "https://cte.sefaz.mt.gov.br/ctews2/services/CteRecepcaoEvento?wsdl"
                    If UF = C_UF_CCe.MS Then myEnv.Url = "https://producao.cte.ms.gov.br/cteWEB/CteRecepcaoEvento.asmx"
                    If UF = C_UF_CCe.MG Then myEnv.Url = "https://cte.fazenda.mg.gov.br/cte/services/RecepcaoEvento"
                    If UF = C_UF_CCe.PR Then myEnv.Url = "https://cte.fazenda.pr.gov.br/cte/CteRecepcaoEvento"
                    If UF = C_UF_CCe.PE Then myEnv.Url = "https://nfe.fazenda.sp.gov.br/cteweb/services/cteRecepcaoEvento.asmx"
                    If UF = C_UF_CCe.RS Then myEnv.Url = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.SP Then myEnv.Url = "https://nfe.fazenda.sp.gov.br/cteweb/services/cteRecepcaoEvento.asmx"

                    If UF = C_UF_CCe.ES_SVRS Then myEnv.Url = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.AM Then myEnv.Url = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.BA Then myEnv.Url = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.CE Then myEnv.Url = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.GO Then myEnv.Url = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"

                    If UF = C_UF_CCe.DF_SVRS Then myEnv.Url = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.PB_SVRS Then myEnv.Url = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.RJ_SVRS Then myEnv.Url = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.RO_SVRS Then myEnv.Url = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If UF = C_UF_CCe.SC_SVRS Then myEnv.Url = "https://cte.svrs.rs.gov.br/ws/cterecepcaoevento/cterecepcaoevento.asmx"
                    If Contingencia = True Then
                        myEnv.Url = "https://nfe.fazenda.sp.gov.br/cteweb/services/cteRecepcaoEvento.asmx"
                    End If
                End If

                ' Err.Raise throws, so the outer Catch turns this into MsgErro and a False return.
                ' The message shows the UF enum as its numeric value.
                If myEnv.Url = "" Then
                    Err.Raise(999, "DLL", "Atenção UF " & UF & " Não Suportada entre em Contato com o Desenvolvedor ")
                End If

                ' The header states batch version 2.00 and carries the UF enum value as cUF, so
                ' that value has to be the state code the service expects.
                cabec = New c_RecepcaoEvento.cteCabecMsg()
                cabec.versaoDados = "2.00"
                cabec.cUF = UF
                myEnv.cteCabecMsgValue = cabec
                cabec = Nothing
                xmlDoc.LoadXml(xmlArquivo.InnerXml)
                ' Attaching the certificate lets the HTTPS client authenticate with it during the
                ' call.
                myEnv.ClientCertificates.Add(cer)

                ' Takes only the inner markup of the returned node, dropping its outer element.
                XmlStr = myEnv.cteRecepcaoEvento(xmlDoc).InnerXml

                ' The children carry the portal namespace each; stripping it and declaring it once
                ' on the new retEventoCTe root keeps the elements in the same namespace. For
                ' example, <cStat xmlns="..."> becomes <cStat> under a root that declares that
                ' namespace.
                XmlStr = XmlStr.Replace(" xmlns=""http://www.portalfiscal.inf.br/cte""", "")

                XmlStr = "<retEventoCTe versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/cte"">" & XmlStr
                XmlStr += "</retEventoCTe>"

                MsgRetorno = XmlStr

                Dim xmlRet As New XmlDocument
                xmlRet.LoadXml(XmlStr)

                ' Each field takes its first element of that name, each inside its own Try. A
                ' missing element makes Item(0) return Nothing, and the resulting exception is
                ' swallowed, so the property keeps its earlier value. After these blocks, cStat
                ' "135" reads nProt, and any other status clears it.
                Try
25464:              nodes = xmlRet.GetElementsByTagName("cOrgao")
25465:              cOrgao = nodes.Item(0).InnerText
                Catch ex As Exception
                End Try

                Try
25466:              nodes = xmlRet.GetElementsByTagName("cStat")
25467:              Cstat = nodes.Item(0).InnerText
                Catch ex As Exception
                End Try

                Try
25469:              nodes = xmlRet.GetElementsByTagName("xMotivo")
25470:              xMotivo = nodes.Item(0).InnerText
                Catch ex As Exception
                End Try

                Try
25471:              nodes = xmlRet.GetElementsByTagName("tpAmb")
25472:              tpAmb = nodes.Item(0).InnerText
                Catch ex As Exception
                End Try

                Try
25473:              nodes = xmlRet.GetElementsByTagName("verAplic")
25474:              verAplic = nodes.Item(0).InnerText
                Catch ex As Exception
                End Try

                Try
25479:              nodes = xmlRet.GetElementsByTagName("dhRegEvento")
25480:              dhRegEvento = nodes.Item(0).InnerText
                Catch ex As Exception
                End Try

25481:          If Cstat = "135" Then
25484:              nodes = xmlRet.GetElementsByTagName("nProt")
25485:              nProt = nodes.Item(0).InnerText
                Else
25487:              nProt = ""
                End If

                ' A "135" reply without an nProt element throws at that point and reaches the
                ' outer Catch instead of this return.
                Return True
            Catch ex As Exception
                ' The Catch sets the Err object, so Err.Description carries the exception text. It
                ' is appended right after Err.Erl with no separator.
                MsgErro = "Linha: " & Err.Erl & Err.Description
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Turns a sent batch file into a procEventoCTe document. It strips the envEvento wrapper
        ''' and any declaration by literal text replacement, then appends a retEventoCTe built from
        ''' the reply properties that Enviar_Cce filled. The result overwrites the same file and is
        ''' validated against the Proc_Evento_CTe schema.
        ''' </summary>
        Public Function Exportar_CCe(ByVal ArquivoXML As String, ByVal PastaSchema As String, ByVal CaminhoArquivoLog As String) As Boolean Implements ICartaCorrecaoCTe.Exportar_CCe
            Try

                Dim Reader As New XmlTextReader(ArquivoXML)
                Reader.XmlResolver = Nothing
                Dim xmlEnvioLote As New XmlDocument
                xmlEnvioLote.Load(Reader)
                Reader.Close()

                Dim xmlEvento As String
                Dim XmlProcEvento As String
                Dim sw As StreamWriter

                xmlEvento = xmlEnvioLote.InnerXml
                ' These replacements are exact text matches, so only the spellings shown are
                ' removed. A wrapper or declaration written with different spacing, attribute
                ' order or version stays in the output.
                xmlEvento = xmlEvento.Replace("<envEvento xmlns=""http://www.portalfiscal.inf.br/cte"" versao=""1.00"">", "")
                xmlEvento = xmlEvento.Replace("<?xml version=""1.0"" encoding=""UTF-8"" ?>", "")
                xmlEvento = xmlEvento.Replace("<?xml version=""1.0"" encoding=""UTF-8""?>", "")
                xmlEvento = xmlEvento.Replace("<envEvento>", "")
                xmlEvento = xmlEvento.Replace("</envEvento>", "")

                XmlProcEvento = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
                XmlProcEvento += "<procEventoCTe versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/cte"">"
                XmlProcEvento += xmlEvento

                ' No xmlns here, so this retEventoCTe inherits the namespace declared on
                ' procEventoCTe.
                XmlProcEvento += "<retEventoCTe versao=""2.00"">"
                XmlProcEvento += "<infEvento>"

                ' tpAmb, cOrgao, Cstat, chCTe, dhRegEvento and nProt are written unescaped, while
                ' verAplic and xMotivo, which are free text, are escaped.
                XmlProcEvento += "<tpAmb>" & tpAmb & "</tpAmb>"
                XmlProcEvento += "<verAplic>" & System.Security.SecurityElement.Escape(verAplic) & "</verAplic>"
                XmlProcEvento += "<cOrgao>" & cOrgao & "</cOrgao>"
                XmlProcEvento += "<cStat>" & Cstat & "</cStat>"
                XmlProcEvento += "<xMotivo>" & System.Security.SecurityElement.Escape(xMotivo) & "</xMotivo>"
                XmlProcEvento += "<chCTe>" & chCTe & "</chCTe>"

                XmlProcEvento += "<tpEvento>" & tpEvento & "</tpEvento>"
                XmlProcEvento += "<xEvento>Carta de Correção</xEvento>"
                ' CInt strips the padding again, as in Gerar_CCe, so "03" is written as 3.
                XmlProcEvento += "<nSeqEvento>" & CInt(nSeqEvento) & "</nSeqEvento>"
                XmlProcEvento += "<dhRegEvento>" & dhRegEvento & "</dhRegEvento>"
                XmlProcEvento += "<nProt>" & nProt & "</nProt>"
                XmlProcEvento += "</infEvento>"
                XmlProcEvento += "</retEventoCTe>"
                XmlProcEvento += "</procEventoCTe>"

                ' The input file is replaced by its procEventoCTe form. Running this again on the
                ' result would wrap the already-wrapped document a second time.
                If File.Exists(ArquivoXML) Then File.Delete(ArquivoXML)

                sw = New StreamWriter(ArquivoXML, False)
                sw.WriteLine(XmlProcEvento)
                sw.Close()

                Dim Validacao As New ValidacaoXml
                ' The schema check alone decides the return value. The file stays on disk even
                ' when validation fails.
                If Validacao.ValidaXml(ArquivoXML, PastaSchema, CaminhoArquivoLog, TP_Validacao.Proc_Evento_CTe) = False Then
                    MsgErro = "Erro de Validação"
                    Exportar_CCe = False
                Else
                    Exportar_CCe = True
                End If
                Validacao = Nothing
            Catch ex As Exception
                Exportar_CCe = False
                MsgErro = ex.Message
            End Try
        End Function


#End Region

    End Class
End Namespace
