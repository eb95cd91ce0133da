''' <summary>
''' Queries the status of an electronic invoice by its access key against a tax authority web
''' service and exposes the answer through string properties. Consulta picks a client certificate,
''' either from a certificate file with its password (A1) or from the current user's personal store
''' (A3, by subject name or through a selection dialog). It then resolves the service address, posts
''' a consSitNFe request and parses the reply. The full reply is kept in MsgRetorno, any event block
''' is cut out into Evento_Retorno, and status, reason, environment and event fields are read from
''' the first matching tags. The properties only wrap backing fields, so results stay on the
''' instance until the next call overwrites them, and MsgErro is written only on failure paths and
''' never cleared.
''' </summary>
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WS_Consulta_NFCe4G
    Implements IConsultaNFCe4G
    Dim mvarCstat As String
    Dim mvarMsgRetorno As String
    Dim mvarAmbiente As String
    Dim mvarMsgErro As String
    Dim mvarMotivo As String
    ''' <summary>
    ''' Holds a raw XML fragment cut from the reply text, not a parsed value; it is empty when the
    ''' reply carries no complete event block.
    ''' </summary>
    Dim mvarEvento_Retorno As String
    Dim mvarEvento_cOrgao As String
    Dim mvarEvento_DataHora As String
    Dim mvarEvento_Tipo As String
    Dim mvarEvento_Sequencial As String
    Dim mvarEvento_Descricao As String
    Dim mvarEvento_Correcao As String
    Dim mvarEvento_nAutorizacao As String
    Dim mvarEvento_Versao As String
    Public Property Evento_Versao() As String Implements IConsultaNFCe4G.Evento_Versao
        Get
            Evento_Versao = mvarEvento_Versao
        End Get

        Set(ByVal value As String)
            mvarEvento_Versao = value
        End Set
    End Property

    Public Property Evento_NAutorizacao() As String Implements IConsultaNFCe4G.Evento_NAutorizacao
        Get
            Evento_NAutorizacao = mvarEvento_nAutorizacao
        End Get

        Set(ByVal value As String)
            mvarEvento_nAutorizacao = value
        End Set
    End Property

    Public Property Evento_Correcao() As String Implements IConsultaNFCe4G.Evento_Correcao
        Get
            Evento_Correcao = mvarEvento_Correcao
        End Get

        Set(ByVal value As String)
            mvarEvento_Correcao = value
        End Set
    End Property
    Public Property Evento_Descricao() As String Implements IConsultaNFCe4G.Evento_Descricao
        Get

            Evento_Descricao = mvarEvento_Descricao
        End Get

        Set(ByVal value As String)
            mvarEvento_Descricao = value
        End Set
    End Property

    Public Property Evento_Sequencial() As String Implements IConsultaNFCe4G.Evento_Sequencial
        Get
            Evento_Sequencial = mvarEvento_Sequencial
        End Get
        Set(ByVal value As String)
            mvarEvento_Sequencial = value
        End Set
    End Property

    Public Property Evento_Tipo() As String Implements IConsultaNFCe4G.Evento_Tipo
        Get
            Evento_Tipo = mvarEvento_Tipo
        End Get

        Set(ByVal value As String)
            mvarEvento_Tipo = value
        End Set
    End Property

    Public Property Evento_DataHora() As String Implements IConsultaNFCe4G.Evento_DataHora
        Get
            Evento_DataHora = mvarEvento_DataHora
        End Get

        Set(ByVal value As String)
            mvarEvento_DataHora = value
        End Set
    End Property

    Public Property Evento_cOrgao() As String Implements IConsultaNFCe4G.Evento_cOrgao
        Get
            Evento_cOrgao = mvarEvento_cOrgao
        End Get

        Set(ByVal value As String)
            mvarEvento_cOrgao = value
        End Set
    End Property

    Public Property Evento_Retorno() As String Implements IConsultaNFCe4G.Evento_Retorno
        Get

            Evento_Retorno = mvarEvento_Retorno
        End Get

        Set(ByVal value As String)
            mvarEvento_Retorno = value
        End Set
    End Property

    Public Property Motivo() As String Implements IConsultaNFCe4G.Motivo
        Get
            Motivo = mvarMotivo
        End Get
        Set(ByVal value As String)
            mvarMotivo = value
        End Set
    End Property

    Public Property MsgErro() As String Implements IConsultaNFCe4G.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property

    ''' <summary>
    ''' Filled from the tpAmb the service echoes back, which need not match the Ambiente passed to
    ''' Consulta.
    ''' </summary>
    Public Property strAmbiente() As String Implements IConsultaNFCe4G.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property
    Public Property MsgRetorno() As String Implements IConsultaNFCe4G.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get

        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Public Property Cstat() As String Implements IConsultaNFCe4G.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property
    ''' <summary>
    ''' Returns True once the reply parses and its xMotivo, tpAmb and cStat tags are found, whatever
    ''' status the service reports, so callers must inspect Cstat. It returns False with MsgErro set
    ''' for a missing certificate file, an unchosen or unmatched A3 certificate, or any exception.
    ''' </summary>
    Public Function Consulta(ByVal UF As MyEnum.C_UF, ByVal Chave As String, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String _
                             , ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean) As Boolean Implements IConsultaNFCe4G.Consulta
        Dim strRetorno As String = ""
        GetTipoProtocolo(UF)
        Dim inicio, Fim As Integer

        Dim WS As NFe_GalbeVan.NFeConsulta4.NfeConsulta4 = New NFe_GalbeVan.NFeConsulta4.NfeConsulta4
        Try
            ' Starts as an empty certificate; if TpCertificado is neither A1 nor A3, this empty
            ' object is what gets attached to the request.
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
                ' Only certificates valid at this moment and allowing digital signature are
                ' offered or searched; the final False means no chain validation is required.
                Dim certsValidos As Security.Cryptography.X509Certificates.X509Certificate2Collection = collection.Find(Security.Cryptography.X509Certificates.X509FindType.FindByTimeValid, Date.Now, False)
                Dim certsAssinatura As Security.Cryptography.X509Certificates.X509Certificate2Collection = certsValidos.Find(Security.Cryptography.X509Certificates.X509FindType.FindByKeyUsage, Security.Cryptography.X509Certificates.X509KeyUsageFlags.DigitalSignature, False)
                ' An empty name opens the system selection dialog; closing it without a choice
                ' yields an empty collection and the call fails.
                If NomeCertificado_A3 = "" Then
                    Dim scollection As Security.Cryptography.X509Certificates.X509Certificate2Collection = Security.Cryptography.X509Certificates.X509Certificate2UI.SelectFromCollection(certsAssinatura, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Vallerel" & vbCrLf & "                                                                                Exemplo Sistemas (00) 0000-0000", Security.Cryptography.X509Certificates.X509SelectionFlag.SingleSelection)
                    If scollection.Count = 0 Then
                        cert.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    Else
                        cert = scollection(0)
                    End If
                Else
                    ' Requires an exact subject distinguished name match among the filtered
                    ' certificates; the first match is used if several share that name.
                    Dim scollection As Security.Cryptography.X509Certificates.X509Certificate2Collection = certsAssinatura.Find(Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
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


            ' In contingency mode the looked-up address is replaced by a fixed one that depends
            ' only on the environment, not on UF.
            WS.Url = EnderecoWSNFCe.GetEnderecoWsNFCe(MyEnum.TpServico.TpNFeConsultaProtocolo, Ambiente, UF, Contigencia)
            If Ambiente = MyEnum.TP_Ambiente.Homologacao And Contigencia Then
                WS.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeConsulta2/NfeConsulta2.asmx"
            End If
            If Ambiente = MyEnum.TP_Ambiente.Producao And Contigencia Then
                WS.Url = "https://www.scan.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
            End If
            Dim XMLDoc As New Xml.XmlDocument
            ' Ambiente is concatenated as its enum number, and Chave is XML-escaped so characters
            ' such as < or & cannot break the request.
            XMLDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
                            "<consSitNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00"">" & _
                                   "<tpAmb>" & Ambiente & "</tpAmb>" & _
                                   "<xServ>CONSULTAR</xServ>" & _
                                   "<chNFe>" & System.Security.SecurityElement.Escape(Chave) & "</chNFe>" & _
                                   "</consSitNFe>")


            ' The certificate is used as the HTTPS client certificate of the web-service call; the
            ' request body itself is not signed here.
            WS.ClientCertificates.Add(cert)

            ' InnerXml gives only the children of the returned node, so the root element must be
            ' rebuilt below.
            strRetorno = WS.nfeConsultaNF(XMLDoc).InnerXml

            ' Namespace declarations are stripped from the children, and the rebuilt retConsSitNFe
            ' root declares the namespace once so all children inherit it.
            strRetorno = strRetorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            strRetorno = "<retConsSitNFe versao=""4.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & strRetorno


            strRetorno = strRetorno & "</retConsSitNFe>"

            ' InStr is 1-based and, with text compare, case-insensitive. If the opening tag starts
            ' at 100 and the closing tag at 400, Mid takes characters 100 to 399, and the closing
            ' tag is appended afterwards to complete the fragment.
            inicio = InStr(strRetorno, "<procEventoNFe Versao=", vbTextCompare)
            Fim = InStr(strRetorno, "</procEventoNFe>", vbTextCompare)

            If inicio > 0 And Fim > 0 Then
                Evento_Retorno = Mid(strRetorno, inicio, Fim - inicio)
                Evento_Retorno = Evento_Retorno & "</procEventoNFe>"
            Else
                Evento_Retorno = ""
            End If

            XMLDoc = Nothing
            ' Stored before parsing, so MsgRetorno still holds the reply text even when a later
            ' tag read fails.
            MsgRetorno = strRetorno

            Dim xmlNFeProtocolo As New Xml.XmlDocument
            Dim Lista As Xml.XmlNodeList
            ' Only the first occurrence of each tag is read; if xMotivo, tpAmb or cStat is absent,
            ' Lista(0) is Nothing, and the resulting exception reaches the outer handler and
            ' returns False.
            xmlNFeProtocolo.LoadXml(strRetorno)
            Lista = xmlNFeProtocolo.GetElementsByTagName("xMotivo")
            Motivo = Lista(0).InnerText
            Lista = xmlNFeProtocolo.GetElementsByTagName("tpAmb")
            strAmbiente = Lista(0).InnerText
            Lista = xmlNFeProtocolo.GetElementsByTagName("cStat")
            Cstat = Lista(0).InnerText
            ' The event fields are optional. They start empty, the first missing tag silently ends
            ' this block, and the remaining fields stay empty.
            Evento_cOrgao = "" : Evento_DataHora = "" : Evento_Tipo = "" : Evento_Sequencial = "" : Evento_Versao = "" : Evento_Descricao = "" : Evento_Correcao = ""
            Try
                Lista = xmlNFeProtocolo.GetElementsByTagName("cOrgao")
                Evento_cOrgao = Lista(0).InnerText

                Lista = xmlNFeProtocolo.GetElementsByTagName("dhEvento")
                Evento_DataHora = Lista(0).InnerText

                Lista = xmlNFeProtocolo.GetElementsByTagName("tpEvento")
                Evento_Tipo = Lista(0).InnerText

                Lista = xmlNFeProtocolo.GetElementsByTagName("nSeqEvento")
                Evento_Sequencial = Lista(0).InnerText

                Lista = xmlNFeProtocolo.GetElementsByTagName("verEvento")
                Evento_Versao = Lista(0).InnerText

                Lista = xmlNFeProtocolo.GetElementsByTagName("descEvento")
                Evento_Descricao = Lista(0).InnerText

                Lista = xmlNFeProtocolo.GetElementsByTagName("xCorrecao")
                Evento_Correcao = Lista(0).InnerText
            Catch ex As Exception

            End Try
            Return True
        Catch ex As Exception
            ' Assigning to the function name sets the value returned after the Catch block ends.
            Consulta = False
            MsgErro = ex.Message
        End Try
    End Function
End Class
