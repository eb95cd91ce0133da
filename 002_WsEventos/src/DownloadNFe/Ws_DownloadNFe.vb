Imports Ws_Eventos.n_NFeDistribuicaoDFe
Imports Ws_Eventos.n_DownloadNFe
Imports System.Xml
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices

Namespace DownloadNFe

    ''' <summary>
    ''' Objeto De retorno do Serviço de Eventos
    ''' </summary>
    ''' 
    <ClassInterface(ClassInterfaceType.None)> _
    Public Class Ws_DownloadNFe : Implements Ws_Eventos.DownloadNFe.IDownloadNFe


        ''' <summary>
        ''' Downloads an NF-e document from a SEFAZ web service and exposes the parsed reply through
        ''' the IDownloadNFe properties. DownloadDFe checks a release code for the CNPJ, then gets a
        ''' client certificate from a file or from the current user's store. It sends a distDFeInt
        ''' query by access key, rewraps and parses the reply, and unpacks the docZip payload into
        ''' strDocXml. DownloadNFe follows the same path against a second download service, but it
        ''' raises straight into its error handler. Results reach callers only through the mvar
        ''' fields behind the properties, and a call overwrites them only where the reply supplies a
        ''' value.
        ''' </summary>
        Private mvarCstat_Lote As String
        Private mvarCstat_NFe As String
        Private mvarxMotivo_Lote As String
        Private mvarxMotivo_NFe As String
        Private mvarChNFe As String
        Private mvarMsgRetorno As String
        Private mvartpAmb As String
        Private mvarMsgErro As String
        Private mvardhResp As String
        Private mvarverAplic As String
        Private mvarNFeZip As String
        Private mvarProtNFe As String
        Private mvarstrDocXml As String
        ''' <summary>
        ''' DownloadDFe sets this to the enum's zero value (Nothing) before each parse, then to the
        ''' kind named by the docZip schema attribute. That value picks the message branch at the
        ''' end of the method.
        ''' </summary>
        Private mvarSchema As TP_RespostaDFe


#Region "Campos da Interface"

        ''' <summary>
        ''' A Private property that implements an interface member can be reached only through an
        ''' IDownloadNFe reference. With ClassInterfaceType.None, that interface is also the only
        ''' surface COM sees.
        ''' </summary>
        Private Property xMotivo_Lote() As String Implements [IDownloadNFe].xMotivo_Lote
            Get
                xMotivo_Lote = mvarxMotivo_Lote
            End Get
            Set(ByVal value As String)
                mvarxMotivo_Lote = value
            End Set
        End Property

        Private Property xMotivo_NFe() As String Implements [IDownloadNFe].xMotivo_NFe
            Get
                xMotivo_NFe = mvarxMotivo_NFe
            End Get
            Set(ByVal value As String)
                mvarxMotivo_NFe = value
            End Set
        End Property

        Public Property strDocXml() As String Implements [IDownloadNFe].strDocXml
            Get
                strDocXml = mvarstrDocXml
            End Get
            Set(ByVal value As String)
                mvarstrDocXml = value
            End Set
        End Property

        Public Property Schema() As TP_RespostaDFe Implements [IDownloadNFe].Schema
            Get
                Schema = mvarSchema
            End Get
            Set(ByVal value As TP_RespostaDFe)
                mvarSchema = value
            End Set
        End Property

        Private Property NFeZip() As String Implements [IDownloadNFe].NFeZip
            Get
                NFeZip = mvarNFeZip
            End Get
            Set(ByVal value As String)
                mvarNFeZip = value
            End Set
        End Property

        Private Property verAplic() As String Implements [IDownloadNFe].verAplic
            Get
                verAplic = mvarverAplic
            End Get
            Set(ByVal value As String)
                mvarverAplic = value
            End Set
        End Property

        Private Property MsgRetorno() As String Implements [IDownloadNFe].MsgRetorno
            Get
                MsgRetorno = mvarMsgRetorno
            End Get
            Set(ByVal value As String)
                mvarMsgRetorno = value
            End Set
        End Property

        Private Property MsgErro() As String Implements [IDownloadNFe].MsgErro
            Get
                MsgErro = mvarMsgErro
            End Get
            Set(ByVal value As String)
                mvarMsgErro = value
            End Set
        End Property

        ''' <summary>
        ''' 01 - Produção
        ''' 02 - Homologação
        ''' </summary>
        Public Property tpAmb() As String Implements [IDownloadNFe].tpAmb
            Get
                ' Filled from the reply's tpAmb element text, so it holds what the service
                ' returned, not the Ambiente value the caller passed in.
                tpAmb = mvartpAmb
            End Get
            Set(ByVal value As String)
                mvartpAmb = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the first cStat in the reply, while Cstat_NFe holds the second. Neither is cleared
        ''' between calls.
        ''' </summary>
        Public Property Cstat_Lote() As String Implements [IDownloadNFe].Cstat_Lote
            Get
                Cstat_Lote = mvarCstat_Lote
            End Get
            Set(ByVal value As String)
                mvarCstat_Lote = value
            End Set
        End Property

        Public Property Cstat_NFe() As String Implements [IDownloadNFe].Cstat_NFe
            Get
                Cstat_NFe = mvarCstat_NFe
            End Get
            Set(ByVal value As String)
                mvarCstat_NFe = value
            End Set
        End Property

        Public Property dhResp() As String Implements [IDownloadNFe].dhResp
            Get
                dhResp = mvardhResp
            End Get
            Set(ByVal value As String)
                mvardhResp = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Returns True whenever the request and parsing complete, even when the service's cStat
        ''' reports a rejection, so callers must read Cstat_Lote, Cstat_NFe and MsgErro. False means
        ''' the release code failed, no certificate was found, or an exception occurred.
        ''' </summary>
        Public Function DownloadDFe(ByVal UFDestinatario As C_UF_CCe, ByVal ChaveNFe As String, ByVal CNPJ As String, ByVal Ambiente As TP_Ambiente_CCe, _
                                    ByVal TpCertificado As TipoCertificado_CCe, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, _
                                    ByVal NomeCertificado_A3 As String, ByVal IdLiberacao As String) As Boolean Implements IDownloadNFe.DownloadDFe
            Dim xmlRetorno As System.Xml.XmlNode
            Dim xmlDados As New System.Xml.XmlDocument
            Dim strRetorno As String = ""
            Dim nfeDownload As New n_NFeDistribuicaoDFe.NFeDistribuicaoDFe
            Try
                '-----IMPORTANTE----
                'CASO O CÓDIGO Do CNPJ NÃO SEJA INFORMADO NO PARAMÊTRO IdLiberacao, ESTE CNPJ Não PODERÁ SER UTILIZADO
                'CASO SEJA DIGITADO EM NO ParAmetro IdLiberacao, O CÓDIGO 'CODIGO_LIBERACAO_MESTRE' PODERÁ SER UTILIZADO COM CÓDIGO DE LIBERAÇÃO MESTRE
                If IdLiberacao <> "CODIGO_LIBERACAO_MESTRE" Then
                    ' The master code skips this per-CNPJ check. Otherwise IdLiberacao must equal
                    ' what CodigoLiberacao_Manifestacao gives for this CNPJ, and a mismatch ends
                    ' the call before any certificate or network work.
                    If IdLiberacao <> CodigoLiberacao_Manifestacao(CNPJ) Then
                        MsgErro = "Código de Liberação Inválido Para o CNPJ: " & CNPJ
                        Return False
                    End If
                End If

                ' If TpCertificado is neither A1 nor A3, this empty certificate is the one
                ' attached to the request.
                Dim Certificado As New X509Certificate2
                If TpCertificado = TipoCertificado_CCe.A1 Then
                    ' Checks the path first so a missing file gives a readable MsgErro instead of
                    ' an exception from the X509Certificate2 constructor.
                    If Not System.IO.File.Exists(ArquivoCertificado_A1) Then
                        MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                        Return False
                    End If
                    'Leitura do Certificado Digital (Certificado A1)
                    Certificado = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
                ElseIf TpCertificado = TipoCertificado_CCe.A3 Then
                    'Leitura do Certificado Digital (Certificado A3)
                    Certificado = New X509Certificate2

                    Dim Store As New X509Store("MY", StoreLocation.CurrentUser)
                    Dim CertCollection As X509Certificate2Collection
                    Dim CerCollectionSel As X509Certificate2Collection
                    Dim CerCollectionFiltrada As X509Certificate2Collection
                    ' OpenExistingOnly makes Open fail rather than create the store. The two Find
                    ' passes keep only certificates valid at this moment and marked for digital
                    ' signature, and validOnly False means chain validation is not required.
                    Store.Open(OpenFlags.OpenExistingOnly)
                    CertCollection = Store.Certificates
                    CerCollectionSel = CertCollection.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                    CerCollectionFiltrada = CerCollectionSel.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                    ' An empty name opens an interactive, single-selection dialog; closing it
                    ' without a choice returns an empty collection.
                    If NomeCertificado_A3 = "" Then
                        'Apresenta a Lista de Certificados Válidos
                        Dim collection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(CerCollectionFiltrada, _
                                                                                                               "Certificado(s) Digital(is) disponível(is)", _
                                                                                                               "Selecione o Certificado Digital para uso no Vallerel" & vbCrLf & _
                                                                                                               "                                                                                Fornecedor Exemplo (00) 0000-0000", _
                                                                                                               X509SelectionFlag.SingleSelection)
                        If collection.Count = 0 Then
                            Certificado.Reset()
                            MsgErro = "Nenhum Certificado foi escolhido"
                            Return False
                        Else
                            Certificado = collection.Item(0)
                        End If
                    Else
                        'Certificados Filtrados Pelo Numero de Série
                        Dim collection As X509Certificate2Collection = CerCollectionFiltrada.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                        If collection.Count = 0 Then
                            MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                            Certificado.Reset()
                            Return False
                        Else
                            ' When several certificates match, the first one in the collection is
                            ' used.
                            Certificado = collection(0)
                            Store.Close()
                        End If
                    End If
                End If


                ''definir a url a ser usada
                If Ambiente = TP_Ambiente_CCe.Producao Then
                    nfeDownload.Url = "https://www1.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx"
                End If
                ' Any other Ambiente value leaves the proxy's Url as it already was.
                If Ambiente = TP_Ambiente_CCe.Homologacao Then
                    nfeDownload.Url = "https://hom.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx"
                End If

                'montar o xml de distribuição de DFe
                Dim xmlConsulta As String

                ' Values are concatenated without XML escaping, so an & or < in CNPJ or ChaveNFe
                ' makes LoadXml throw, and the outer Catch returns False.
                xmlConsulta = "<distDFeInt xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.01"">"
                ' Concatenating an enum writes its underlying number, so the TP_Ambiente_CCe and
                ' C_UF_CCe members must carry the numeric codes the service expects.
                xmlConsulta &= "<tpAmb>" & Ambiente & "</tpAmb>"
                xmlConsulta &= "<cUFAutor>" & UFDestinatario & "</cUFAutor>"
                xmlConsulta &= "<CNPJ>" & CNPJ & "</CNPJ>"
                xmlConsulta &= "<consChNFe>"
                xmlConsulta &= "<chNFe>" & ChaveNFe & "</chNFe>"
                xmlConsulta &= "</consChNFe>"
                xmlConsulta &= "</distDFeInt>"

                xmlDados.LoadXml(xmlConsulta)

                'adicionar o Certificado
                nfeDownload.ClientCertificates.Add(Certificado)

                xmlRetorno = nfeDownload.nfeDistDFeInteresse(xmlDados)

                ' InnerXml drops the returned node's own tag and keeps only its children. The
                ' repeated namespace declarations are then removed and a single root carrying that
                ' namespace is added, which gives LoadXml one root and puts every child back in
                ' the same default namespace.
                strRetorno = xmlRetorno.InnerXml
                strRetorno = strRetorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")

                strRetorno = "<retdistDFeInt versao=""1.01"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & strRetorno
                strRetorno = strRetorno & "</retdistDFeInt>"
                ' Keeps the full rewrapped reply so callers can read fields that are not parsed
                ' below.
                MsgRetorno = strRetorno

                Dim XmlRet As New System.Xml.XmlDocument
                Dim nList As XmlNodeList

                XmlRet.LoadXml(strRetorno)

                ' Each field is read in its own Try with an empty Catch, so a missing element
                ' skips only that field. The property then keeps its previous value, including one
                ' left by an earlier call.
                Try
                    nList = XmlRet.GetElementsByTagName("tpAmb")
                    tpAmb = nList(0).InnerText

                Catch ex As Exception

                End Try

                Try
                    nList = XmlRet.GetElementsByTagName("verAplic")
                    verAplic = nList(0).InnerText

                Catch ex As Exception

                End Try

                Try
                    nList = XmlRet.GetElementsByTagName("cStat")
                    Cstat_Lote = nList(0).InnerText

                Catch ex As Exception

                End Try

                Try
                    ' GetElementsByTagName returns matches in document order: the first cStat is
                    ' the batch status and the second the document status. A reply with a single
                    ' cStat makes index 1 throw, so Cstat_NFe keeps its old value.
                    nList = XmlRet.GetElementsByTagName("cStat")
                    Cstat_NFe = nList(1).InnerText

                Catch ex As Exception

                End Try

                Try
                    nList = XmlRet.GetElementsByTagName("xMotivo")
                    xMotivo_Lote = nList(0).InnerText

                Catch ex As Exception

                End Try

                Try
                    nList = XmlRet.GetElementsByTagName("xMotivo")
                    ' Follows the same first and second pairing as cStat; with only one xMotivo,
                    ' xMotivo_NFe is left unchanged.
                    xMotivo_NFe = nList(1).InnerText

                Catch ex As Exception

                End Try

                Try
                    nList = XmlRet.GetElementsByTagName("dhResp")
                    dhResp = nList(0).InnerText
                    ' Replaces every "T" so CDate can read the timestamp under the current
                    ' culture. If parsing fails, for example on a zone offset, the Catch leaves
                    ' dhResp holding the text with T already turned into a space.
                    dhResp = dhResp.Replace("T", " ")
                    dhResp = Format(CDate(dhResp), "dd/MM/yyyy HH:mm:ss")
                Catch ex As Exception

                End Try

                ' Cleared first so a reply without docZip cannot carry the payload or schema of a
                ' previous call forward.
                NFeZip = Nothing
                Schema = Nothing
                Try
                    nList = XmlRet.GetElementsByTagName("docZip")
                    NFeZip = nList.Item(0).InnerText

                Catch ex As Exception

                End Try

                Try
                    nList = XmlRet.GetElementsByTagName("docZip")
                    ' Reads the second attribute (index 1) of the first docZip and matches it
                    ' against three schema file names. Any other name, or fewer than two
                    ' attributes, leaves Schema at its cleared value.
                    Select Case nList.Item(0).Attributes.Item(1).Value
                        Case "resNFe_v1.00.xsd"
                            Schema = TP_RespostaDFe.resNFe

                        Case "procNFe_v3.10.xsd"
                            Schema = TP_RespostaDFe.procNFe

                        Case "resEvento_v1.00.xsd"
                            Schema = TP_RespostaDFe.resEvento

                    End Select

                Catch ex As Exception

                End Try

                ' Both branches unpack NFeZip with unzipResult. Only a result that is not procNFe
                ' (a summary, an event, or no docZip at all) also sets MsgErro, and the method
                ' still returns True.
                If Schema = TP_RespostaDFe.procNFe Then
                    strDocXml = unzipResult(NFeZip)
                Else
                    strDocXml = unzipResult(NFeZip)
                    MsgErro = "NFe sem Manifestação, impossível efetuar o Download"
                End If

                ''definição da resposta
                Return True
            Catch ex As Exception
                ' Returns False without writing MsgErro, so a message left by an earlier call may
                ' still be there.
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Takes the same inputs as DownloadDFe, minus the UF, and adds a SOAP header built from
        ''' the access key.
        ''' </summary>
        Public Function DownloadNFe(ByVal CNPJ As String, ByVal Chave As String, ByVal Ambiente As TP_Ambiente_CCe, ByVal TpCertificado As TipoCertificado_CCe, _
                                    ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String,
                                    ByVal IdLiberacao As String) As Boolean Implements IDownloadNFe.DownloadNFe

            Dim xmlRetorno As New System.Xml.XmlDocument
            Dim xmlDados As New System.Xml.XmlDocument
            Dim strRetorno As String = ""
            Dim nfeDownload As New NfeDownloadNF
            Dim NFeCabec As nfeCabecMsg

            Try
                ' The raise jumps straight to the Catch at the end, which copies this message into
                ' MsgErro and returns False. The string "999" is converted to the integer error
                ' number.
                Err.Raise("999", , "Serviço desativado pela Receita, Utilize a Função DownloadDFe")

                '-----IMPORTANTE----
                'CASO O CÓDIGO Do CNPJ NÃO SEJA INFORMADO NO PARAMÊTRO IdLiberacao, ESTE CNPJ Não PODERÁ SER UTILIZADO
                'CASO SEJA DIGITADO EM NO ParAmetro IdLiberacao, O CÓDIGO 'CODIGO_LIBERACAO_MESTRE' PODERÁ SER UTILIZADO COM CÓDIGO DE LIBERAÇÃO MESTRE
                If IdLiberacao <> "CODIGO_LIBERACAO_MESTRE" Then
                    ' Uses the same release-code rule as DownloadDFe: either the master code or
                    ' the code derived for this CNPJ.
                    If IdLiberacao <> CodigoLiberacao_Manifestacao(CNPJ) Then
                        MsgErro = "Código de Liberação Inválido Para o CNPJ: " & CNPJ
                        Return False
                    End If
                End If

                Dim Certificado As New X509Certificate2
                If TpCertificado = TipoCertificado_CCe.A1 Then
                    ' As in DownloadDFe, a missing A1 file is reported in MsgErro before the
                    ' constructor is reached.
                    If Not System.IO.File.Exists(ArquivoCertificado_A1) Then
                        MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                        Return False
                    End If
                    'Leitura do Certificado Digital (Certificado A1)
                    Certificado = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
                ElseIf TpCertificado = TipoCertificado_CCe.A3 Then
                    'Leitura do Certificado Digital (Certificado A3)
                    Certificado = New X509Certificate2

                    Dim Store As New X509Store("MY", StoreLocation.CurrentUser)
                    Dim CertCollection As X509Certificate2Collection
                    Dim CerCollectionSel As X509Certificate2Collection
                    Dim CerCollectionFiltrada As X509Certificate2Collection
                    ' Filters the store the same way as DownloadDFe: certificates valid now and
                    ' marked for digital signature.
                    Store.Open(OpenFlags.OpenExistingOnly)
                    CertCollection = Store.Certificates
                    CerCollectionSel = CertCollection.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                    CerCollectionFiltrada = CerCollectionSel.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                    If NomeCertificado_A3 = "" Then
                        'Apresenta a Lista de Certificados Válidos
                        Dim collection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(CerCollectionFiltrada, _
                                                                                                               "Certificado(s) Digital(is) disponível(is)", _
                                                                                                               "Selecione o Certificado Digital para uso no Vallerel" & vbCrLf & _
                                                                                                               "                                                                                Fornecedor Exemplo (00) 0000-0000", _
                                                                                                               X509SelectionFlag.SingleSelection)
                        If collection.Count = 0 Then
                            Certificado.Reset()
                            MsgErro = "Nenhum Certificado foi escolhido"
                            Return False
                        Else
                            Certificado = collection.Item(0)
                        End If
                    Else
                        'Certificados Filtrados Pelo Numero de Série
                        Dim collection As X509Certificate2Collection = CerCollectionFiltrada.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                        If collection.Count = 0 Then
                            MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                            Certificado.Reset()
                            Return False
                        Else
                            Certificado = collection(0)
                            Store.Close()
                        End If
                    End If
                End If

                ''definir a url a ser usada
                If Ambiente = TP_Ambiente_CCe.Producao Then
                    nfeDownload.Url = "https://www.nfe.fazenda.gov.br/NfeDownloadNF/NfeDownloadNF.asmx"
                End If
                ' Any other Ambiente value leaves the proxy's Url as it already was.
                If Ambiente = TP_Ambiente_CCe.Homologacao Then
                    nfeDownload.Url = "https://hom.nfe.fazenda.gov.br/NfeDownloadNF/NfeDownloadNF.asmx"
                End If

                ''criar o xml
                Dim xml As String

                NFeCabec = New nfeCabecMsg
                NFeCabec.versaoDados = "1.00"
                ' cUF is taken from the first two characters of the access key; a key starting
                ' "35" sends cUF "35".
                NFeCabec.cUF = Left(Chave, 2)
                nfeDownload.nfeCabecMsgValue = NFeCabec
                ' Only the local variable is cleared; the proxy still holds the header object
                ' through nfeCabecMsgValue.
                NFeCabec = Nothing

                ' Built by plain concatenation like the DownloadDFe request, so unescaped
                ' characters in CNPJ or Chave make LoadXml throw.
                xml = "<downloadNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.00"">"
                xml = xml & "<tpAmb>" & Ambiente & "</tpAmb>"
                xml = xml & "<xServ>DOWNLOAD NFE</xServ>"
                xml = xml & "<CNPJ>" & CNPJ & "</CNPJ>"
                xml = xml & "<chNFe>" & Chave & "</chNFe>"
                xml = xml & "</downloadNFe>"

                xmlDados.LoadXml(xml)
                ''adicionar o certificado
                nfeDownload.ClientCertificates.Add(Certificado)

                ''receber o retorno
                xmlRetorno = nfeDownload.nfeDownloadNF(xmlDados)

                strRetorno = xmlRetorno.InnerXml
                strRetorno = strRetorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
                ' Uses the same unwrap-and-rewrap step as DownloadDFe, with a retDownloadNFe root,
                ' so the namespace is declared once and LoadXml sees a single root.
                strRetorno = "<retDownloadNFe versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & strRetorno
                strRetorno = strRetorno & "</retDownloadNFe>"
                MsgRetorno = strRetorno

                Dim XmlRet As New System.Xml.XmlDocument
                Dim nList As XmlNodeList
                XmlRet.LoadXml(strRetorno)

                ' Uses the same per-field Try pattern, with the same document-order pairing of the
                ' first and second cStat and xMotivo.
                Try
                    nList = XmlRet.GetElementsByTagName("tpAmb")
                    tpAmb = nList(0).InnerText

                Catch ex As Exception

                End Try

                Try
                    nList = XmlRet.GetElementsByTagName("verAplic")
                    verAplic = nList(0).InnerText

                Catch ex As Exception

                End Try

                Try
                    nList = XmlRet.GetElementsByTagName("cStat")
                    Cstat_Lote = nList(0).InnerText

                Catch ex As Exception

                End Try

                Try
                    nList = XmlRet.GetElementsByTagName("cStat")
                    Cstat_NFe = nList(1).InnerText

                Catch ex As Exception

                End Try

                Try
                    nList = XmlRet.GetElementsByTagName("xMotivo")
                    xMotivo_Lote = nList(0).InnerText

                Catch ex As Exception

                End Try

                Try
                    nList = XmlRet.GetElementsByTagName("xMotivo")
                    xMotivo_NFe = nList(1).InnerText

                Catch ex As Exception

                End Try

                Try
                    nList = XmlRet.GetElementsByTagName("dhResp")
                    dhResp = nList(0).InnerText
                    dhResp = dhResp.Replace("T", " ")
                    dhResp = Format(CDate(dhResp), "dd/MM/yyyy HH:mm:ss")
                Catch ex As Exception

                End Try

                Try
                    ' NFeZip is not cleared in this method, so a reply without NFeZip leaves the
                    ' value from an earlier call.
                    nList = XmlRet.GetElementsByTagName("NFeZip")
                    NFeZip = nList(0).InnerText

                Catch ex As Exception

                End Try

                Try
                    nList = XmlRet.GetElementsByTagName("protNFeZip")

                Catch ex As Exception

                End Try

                Return True

            Catch ex As Exception
                ' Every failure here, including the raise at the top, is reported through MsgErro
                ' with a False return.
                MsgErro = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Cuts the text from the first opening nfeProc tag with version 2.00 or 3.10 up to, but
        ''' not including, the first "&lt;/procNFe&gt;", then adds the namespace to the opening tag.
        ''' If either marker is missing, Mid is handed a start of 0 or a negative length and throws,
        ''' so the function returns "".
        ''' </summary>
        Private Function Transforma_XML(ByVal texto As String) As String
            Dim i As Integer
            ' Defaults to 2, so text with neither version takes the 2.00 branch, where InStr gives
            ' 0 and Mid throws.
            Dim nPos As Integer = 2

            If InStr(texto, "<nfeProc versao=" & Chr(34) & "2.00" & Chr(34) & ">") > 0 Then
                nPos = 2
            ElseIf InStr(texto, "<nfeProc versao=" & Chr(34) & "3.10" & Chr(34) & ">") > 0 Then
                nPos = 3
            End If

            Try
                If nPos = 2 Then
                    'Atribui a i a posição da TAG de Abertura do Documento
                    i = InStr(texto, "<nfeProc versao=" & Chr(34) & "2.00" & Chr(34) & ">")
                    'Retira o Texto antes da TAG de Abertura
                    texto = Mid(texto, i, Len(texto))
                    'Atribui a i a posição da TAG de Encerramento do Documento
                    i = InStr(texto, "</procNFe>")
                    'Retira o Texto Depois da TAG de Encerramento
                    texto = Mid(texto, 1, i - 1)
                    'Inclui o namespace na TAG de Abertura
                    texto = texto.Replace("<nfeProc versao=" & Chr(34) & "2.00" & Chr(34) & ">", "<nfeProc versao=" & Chr(34) & "2.00" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">")
                ElseIf nPos = 3 Then
                    i = InStr(texto, "<nfeProc versao=" & Chr(34) & "3.10" & Chr(34) & ">")
                    ' Mid from position i drops everything before the opening tag; InStr is
                    ' 1-based, so a tag at the very start gives i = 1 and nothing is lost.
                    texto = Mid(texto, i, Len(texto))

                    i = InStr(texto, "</procNFe>")
                    ' For 'ab<nfeProc versao="3.10">X</procNFe>', the first cut leaves '<nfeProc
                    ' versao="3.10">X</procNFe>'. "</procNFe>" is then found at 25, and Mid(texto,
                    ' 1, 24) keeps '<nfeProc versao="3.10">X'.
                    texto = Mid(texto, 1, i - 1)

                    ' Replace changes every identical opening tag, not only the first, and adds
                    ' the namespace to each one.
                    texto = texto.Replace("<nfeProc versao=" & Chr(34) & "3.10" & Chr(34) & ">", "<nfeProc versao=" & Chr(34) & "3.10" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">")
                End If

                Return texto
            Catch ex As Exception
                Return ""
            End Try
        End Function

    End Class
End Namespace
