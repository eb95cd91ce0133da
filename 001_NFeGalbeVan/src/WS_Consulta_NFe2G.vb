' Queries the electronic invoice web service for the status of one invoice, identified by its
' access key, and exposes the parsed reply through properties. Consulta does all the work in one
' pass. It picks a client certificate from a file or from the user's personal store, chooses the
' endpoint from the state, environment and contingency flag, and sends a consSitNFe request. It
' then rewraps and parses the reply and fills the result properties. The properties are plain
' getters and setters over private fields, so they mean something only after Consulta returns
' True; on False, MsgErro carries the reason.
Imports NFe_GalbeVan.MyEnum
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Text


<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class WS_Consulta_NFe2G	
	Implements IConsultaNfe2
	
	''' <summary>
	''' Backing fields for the result properties. Apart from the setters, only Consulta writes them,
	''' and it never clears Motivo, strAmbiente, Cstat or MsgErro at the start of a call.
	''' </summary>
	Private mvarCstat as String
	Private mvarMsgRetorno as String
	Private mvarAmbiente As String
	Private mvarMsgErro As string
	Private mvarMotivo As String
	Private mvarEvento_Retorno As String
	Private mvarEvento_cOrgao As String
    Private mvarEvento_DataHora As String
    Private mvarEvento_Tipo As String
    Private mvarEvento_Sequencial As String
	Private mvarEvento_Descricao as string
	Private mvarEvento_Correcao as string
	Private mvarEvento_nAutorizacao As string
	Private mvarEvento_Versao as String
	Private mvarXML_Envio As String
	
	''' <summary>
	''' Holds the exact request XML. It is set just before the web call, so it can be logged even
	''' when the call itself throws.
	''' </summary>
	Public Property XML_Envio() as String Implements IConsultaNfe2.XML_Envio
		Get
			XML_Envio = mvarXML_Envio
		End Get
		Set (ByVal vNewValue as String)
			mvarXML_Envio = vNewValue
		End Set
	End Property
	
	Public Property Evento_Versao() as String Implements IConsultaNfe2.Evento_Versao
		Get
			Evento_Versao = mvarEvento_Versao
		End Get
		Set (ByVal vNewValue as String)
			mvarEvento_Versao = vNewValue
		End Set
	End Property
	
	Public Property Evento_NAutorizacao() as string Implements IConsultaNfe2.Evento_NAutorizacao
		Get
			Evento_nAutorizacao = mvarEvento_nAutorizacao
		End Get
		Set (ByVal vNewValue as string)
			mvarEvento_nAutorizacao = vNewValue
		End Set
	End Property
	
	Public Property Evento_Correcao() as string Implements IConsultaNfe2.Evento_Correcao
		Get
			Evento_Correcao = mvarEvento_Correcao
		End Get
		Set (ByVal vNewValue as string)
			mvarEvento_Correcao = vNewValue
		End Set
	End Property
	
	Public Property Evento_Descricao() as string Implements IConsultaNfe2.Evento_Descricao
		Get
			Evento_Descricao = mvarEvento_Descricao
		End Get
		Set (ByVal vNewValue as string)
			mvarEvento_Descricao = vNewValue
		End Set
	End Property
	
	Public Property Evento_Sequencial() As String Implements IConsultaNfe2.Evento_Sequencial
		Get
			Evento_Sequencial = mvarEvento_Sequencial
		End Get
		Set (ByVal vNewValue As String)
			mvarEvento_Sequencial = vNewValue
		End Set
	End Property
	
    Public Property Evento_Tipo() As String Implements IConsultaNfe2.Evento_Tipo
        Get
            Evento_Tipo = mvarEvento_Tipo
        End Get
        Set(ByVal vNewValue As String)
            mvarEvento_Tipo = vNewValue
        End Set
    End Property
	
    Public Property Evento_DataHora() As String Implements IConsultaNfe2.Evento_DataHora
        Get
            Evento_DataHora = mvarEvento_DataHora
        End Get
        Set(ByVal vNewValue As String)
            mvarEvento_DataHora = vNewValue
        End Set
    End Property
	
	Public Property Evento_cOrgao() As String Implements IConsultaNfe2.Evento_cOrgao
		Get
			Evento_cOrgao = mvarEvento_cOrgao
		End Get
		Set (ByVal vNewValue As String)
			mvarEvento_cOrgao = vNewValue
		End Set
	End Property
	
	''' <summary>
	''' Holds the first procEventoNFe element cut from the raw reply as a standalone XML string, or
	''' an empty string when the reply has none.
	''' </summary>
	Public Property Evento_Retorno() As String Implements IConsultaNfe2.Evento_Retorno
		Get
			Evento_Retorno = mvarEvento_Retorno
		End Get
		Set (ByVal vNewValue As String)
			mvarEvento_Retorno = vNewValue
		End Set
	End Property
	
	Public Property Motivo() As String Implements IConsultaNfe2.Motivo
		Get
			Motivo = mvarMotivo
		End Get
		Set (ByVal vNewValue As String)
			mvarMotivo = vNewValue
		End Set
	End Property
	
    Public Property MsgErro() As String Implements IConsultaNfe2.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal vNewValue As String)
            mvarMsgErro = vNewValue
        End Set
    End Property
	
    Public Property strAmbiente() As String Implements IConsultaNfe2.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal vNewValue As String)
            mvarAmbiente = vNewValue
        End Set
    End Property
	
    ''' <summary>
    ''' In Consulta this receives the whole rewrapped reply XML, not just the reason text, which
    ''' goes to Motivo instead.
    ''' </summary>
    Public Property MsgRetorno() As String Implements IConsultaNfe2.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal vNewValue As String)
            mvarMsgRetorno = vNewValue
        End Set
    End Property
	
	Public Property Cstat() as String Implements IConsultaNfe2.Cstat
		Get
			Cstat = mvarCstat
		End Get
		Set (ByVal vNewValue As String)
			mvarCstat = vNewValue
		End Set
	End Property
	
    ''' <summary>
    ''' Returns True only when a reply was received, parsed, and its xMotivo, tpAmb and cStat were
    ''' found. Every exception, from a bad key to a network or XML error, is caught and becomes
    ''' False with its message in MsgErro. The Boolean does not report the invoice's own status;
    ''' callers read Cstat and Motivo for that. On False, the result properties other than MsgErro
    ''' keep whatever they held before the call.
    ''' </summary>
    Public Function Consulta(ByVal UF As C_UF, ByVal Chave As String, ByVal Ambiente As TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean) As Boolean Implements IConsultaNfe2.Consulta
        Dim retorno As String = ""
        Dim Serie As Integer
        Dim posIni As Integer, posFim As Integer
        ' The proxy is created before the Try, and its Url is replaced below according to state
        ' and environment before any request is made.
        Dim oWs As New NFeConsulta2.NfeConsulta2
        Try
            ' The series is the three characters at positions 23 to 25 of the access key. For
            ' example, a key with 900 there gives Serie = 900, which later routes to the first
            ' contingency URL when Contigencia is set. A key shorter than 23 characters makes Mid
            ' return an empty string, CInt then throws, and the outer Catch returns False.
            Serie = CInt(Mid(Chave, 23, 3))

            Dim objCertificado As New X509Certificate2
            ' A1 loads a certificate file with its password. The file is checked first, so a
            ' missing path gives a readable message instead of a cryptographic exception.
            If TpCertificado = TipoCertificado.A1 Then
                If File.Exists(ArquivoCertificado_A1) = False Then
                    Me.MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Consulta = False
                    Exit Function
                End If
                objCertificado = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                objCertificado = New X509Certificate2()
                ' A3 searches the current user's personal store and keeps only certificates that
                ' are valid at this moment and allow digital signature. Expired or non-signing
                ' certificates are therefore never offered or matched.
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim certsValidos As X509Certificate2Collection = store.Certificates
                certsValidos = certsValidos.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                Dim signingCertificates As X509Certificate2Collection = certsValidos.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                ' With no name given, the user picks from a modal single-selection dialog.
                ' Cancelling returns an empty collection, and the method fails with a message.
                If NomeCertificado_A3 = "" Then
                    Dim scollection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(signingCertificates, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Sistema Exemplo" & vbCrLf & "                                                                                Empresa Exemplo (00) 0000-0000", X509SelectionFlag.SingleSelection)
                    If scollection.Count = 0 Then
                        objCertificado.Reset()
                        Me.MsgErro = "Nenhum Certificado foi escolhido"
                        Consulta = False
                        Exit Function
                    End If
                    objCertificado = scollection(0)
                Else
                    ' A given name is matched against the subject distinguished name of the
                    ' already filtered certificates. When several match, the first one is used.
                    Dim certsPorNome As X509Certificate2Collection = signingCertificates.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If certsPorNome.Count = 0 Then
                        Me.MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        objCertificado.Reset()
                        Consulta = False
                        Exit Function
                    End If
                    objCertificado = certsPorNome(0)
                    store.Close()
                End If
            End If
            '//******************************************************************************************************
            '//   Informa o Endereco do Webservice                                                                  *
            '//******************************************************************************************************
            If Ambiente = TP_Ambiente.Producao Then
                ' Each state maps to one production endpoint, and several states share the same
                ' virtual service URL. A state with no entry in this table leaves oWs.Url
                ' unchanged.
                If UF = C_UF.AC_SVRS Then oWs.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.AM Then oWs.Url = "https://nfe.sefaz.am.gov.br/services2/services/NfeConsulta2"
                If UF = C_UF.BA Then oWs.Url = "https://nfe.sefaz.ba.gov.br/webservices/nfenw/NfeConsulta2.asmx"
                If UF = C_UF.CE Then oWs.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/NfeConsulta2"
                If UF = C_UF.DF_SVRS Then oWs.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.ES Then oWs.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.GO Then oWs.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeConsulta2?wsdl"
                If UF = C_UF.MG Then oWs.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/NfeConsulta2"
                If UF = C_UF.MS Then oWs.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/NfeConsulta2"
                If UF = C_UF.MT Then oWs.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeConsulta2"
                If UF = C_UF.PR Then oWs.Url = "https://nfe2.fazenda.pr.gov.br/nfe/NFeConsulta2?wsdl"
                If UF = C_UF.PB_SVRS Then oWs.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.PE Then oWs.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeConsulta2"
                If UF = C_UF.RS Then oWs.Url = "https://nfe.sefaz.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.SC_SVRS Then oWs.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.SE_SVRS Then oWs.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.RJ_SVRS Then oWs.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.RO_SVRS Then oWs.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.TO_SVRS Then oWs.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.SP Then oWs.Url = "https://nfe.fazenda.sp.gov.br/nfeweb/services/nfeconsulta2.asmx"
                If UF = C_UF.RN_SVRS Then oWs.Url = "https://www.sefazvirtual.fazenda.gov.br/nfeconsulta2/nfeconsulta2.asmx"
                If UF = C_UF.PA Then oWs.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
                If UF = C_UF.MA_SVAN Then oWs.Url = "https://www.sefazvirtual.fazenda.gov.br/nfeconsulta2/nfeconsulta2.asmx"
            End If
            ' The test environment mirrors the production table with its own hosts. Only one of
            ' the two blocks can run, because Ambiente matches at most one value.
            If Ambiente = TP_Ambiente.Homologacao Then
                If UF = C_UF.AC_SVRS Then oWs.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.AM Then oWs.Url = "https://homnfe.sefaz.am.gov.br/services2/services/NfeConsulta2"
                If UF = C_UF.BA Then oWs.Url = "https://hnfe.sefaz.ba.gov.br/webservices/nfenw/NfeConsulta2.asmx"
                If UF = C_UF.CE Then oWs.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeConsulta2"
                If UF = C_UF.DF_SVRS Then oWs.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.ES Then oWs.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.GO Then oWs.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeConsulta2?wsdl"
                If UF = C_UF.MG Then oWs.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeConsulta2"
                If UF = C_UF.MS Then oWs.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeConsulta2"
                If UF = C_UF.MT Then oWs.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeConsulta2?wsdl"
                If UF = C_UF.PR Then oWs.Url = "https://homologacao.nfe2.fazenda.pr.gov.br/nfe/NFeConsulta2?wsdl"
                If UF = C_UF.PB_SVRS Then oWs.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.PE Then oWs.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeConsulta2"
                If UF = C_UF.RS Then oWs.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.SC_SVRS Then oWs.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.SE_SVRS Then oWs.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.RJ_SVRS Then oWs.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.RO_SVRS Then oWs.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.TO_SVRS Then oWs.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = C_UF.SP Then oWs.Url = "https://homologacao.nfe.fazenda.sp.gov.br/nfeweb/services/NfeConsulta2.asmx"
                If UF = C_UF.RN_SVRS Then oWs.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
                If UF = C_UF.PA Then oWs.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
                If UF = C_UF.MA_SVAN Then oWs.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
            End If
            ' Contingency is checked after the normal tables and overrides them. A series of 900
            ' or more wins over the per-state setting, so Serie 905 uses the first URL whatever
            ' Sefaz_Contigencia returns. If none of the branches matches, the normal endpoint
            ' chosen above stays.
            If Ambiente = TP_Ambiente.Homologacao And Contigencia Then
                If Serie >= 900 Then
                    oWs.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeConsulta2/NfeConsulta2.asmx"
                ElseIf Sefaz_Contigencia(UF) = "AN" Then
                    oWs.Url = "https://hom.svc.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
                ElseIf Sefaz_Contigencia(UF) = "RS" Then
                    oWs.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                End If
            End If
            If Ambiente = TP_Ambiente.Producao And Contigencia Then
                If Serie >= 900 Then
                    oWs.Url = "https://www.scan.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
                ElseIf Sefaz_Contigencia(UF) = "AN" Then
                    oWs.Url = "https://www.svc.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
                ElseIf Sefaz_Contigencia(UF) = "RS" Then
                    oWs.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                End If
            End If
            '//******************************************************************************************************
            '//   Informa o Cabecalho Da Mensagem                                                                   *
            '//******************************************************************************************************
            Dim cabec As New NFeConsulta2.nfeCabecMsg
            ' The SOAP header carries the layout version and the state code and must be attached
            ' before the call. Clearing the local variable afterwards does not detach it, because
            ' the proxy holds its own reference to the header object.
            cabec.versaoDados = "2.01"
            cabec.cUF = UF
            oWs.nfeCabecMsgValue = cabec
            cabec = Nothing
            '//******************************************************************************************************
            '// Gera o Arquivo XML que será passado como parâmetro para o Servidor da Sefaz                        *
            '//******************************************************************************************************
            Dim xmlConsulta As New System.Xml.XmlDocument
            ' Builds the request by string concatenation. tpAmb receives the enum's underlying
            ' number, and the key is inserted exactly as given, so characters that break XML make
            ' LoadXml throw before anything is sent.
            xmlConsulta.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" ?>" &
                         "<consSitNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""2.01"">" &
                         "<tpAmb>" & Ambiente & "</tpAmb>" &
                         "<xServ>CONSULTAR</xServ>" &
                         "<chNFe>" & Chave & "</chNFe>" &
                         "</consSitNFe>")

            ' The certificate is attached to the proxy so the HTTPS connection can present it for
            ' client authentication.
            oWs.ClientCertificates.Add(objCertificado)
            XML_Envio = xmlConsulta.InnerXml
            ' The service returns an XmlNode, and only its inner XML is kept here. The reply's own
            ' root element is therefore dropped and rebuilt in the next lines.
            retorno = oWs.nfeConsultaNF2(xmlConsulta).InnerXml
            ' Namespace declarations of exactly this form are removed from the fragment, which is
            ' then wrapped in a single retConsSitNFe root that declares the namespace once. This
            ' gives LoadXml a document with one root, and the tag-name lookups below match by
            ' local name either way.
            retorno = retorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            retorno = "<retConsSitNFe versao=""2.01"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & retorno
            retorno = retorno & "</retConsSitNFe>"
            '
            'BuscaEventos sobre a NFe
            '
            posIni = InStr(retorno, "<procEventoNFe Versao=", CompareMethod.Text)
            posFim = InStr(retorno, "</procEventoNFe>", CompareMethod.Text)
            ' The search is case-insensitive, so the opening pattern also matches a lowercase
            ' versao attribute. Mid copies from the opening tag up to just before the closing tag,
            ' which is then appended. For example, posIni 120 and posFim 520 take 400 characters,
            ' positions 120 to 519. Only the first event in the reply is extracted.
            If posIni > 0 And posFim > 0 Then
                Evento_Retorno = Mid(retorno, posIni, posFim - posIni)
                Evento_Retorno = Evento_Retorno & "</procEventoNFe>"
            Else
                Evento_Retorno = ""
            End If
            xmlConsulta = Nothing
            ' The raw reply is stored before parsing, so it is still available in MsgRetorno when
            ' LoadXml or a required lookup below fails.
            MsgRetorno = retorno
            '
            'Popula as Classes
            '
            Dim xmlRetorno As New XmlDocument
            ' Each lookup takes the first element of that name in document order. A missing
            ' xMotivo, tpAmb or cStat makes nodes(0).InnerText throw, which reaches the outer
            ' Catch and returns False.
            xmlRetorno.LoadXml(retorno)
            Dim nodes As XmlNodeList
            nodes = xmlRetorno.GetElementsByTagName("xMotivo")
            Me.Motivo = nodes(0).InnerText
            nodes = xmlRetorno.GetElementsByTagName("tpAmb")
            Me.strAmbiente = nodes(0).InnerText
            nodes = xmlRetorno.GetElementsByTagName("cStat")
            Me.Cstat = nodes(0).InnerText
            ' Event data is optional. The fields start empty and the first missing element
            ' silently ends this block, so that field and the ones after it stay empty.
            Me.Evento_cOrgao = "" : Me.Evento_DataHora = "" : Me.Evento_Tipo = "" : Me.Evento_Sequencial = "" : Me.Evento_Versao = "" : Me.Evento_Descricao = "" : Me.Evento_Correcao = ""
            Try
                nodes = xmlRetorno.GetElementsByTagName("cOrgao")
                Me.Evento_cOrgao = nodes(0).InnerText
                nodes = xmlRetorno.GetElementsByTagName("dhEvento")
                Me.Evento_DataHora = nodes(0).InnerText
                nodes = xmlRetorno.GetElementsByTagName("tpEvento")
                Me.Evento_Tipo = nodes(0).InnerText
                nodes = xmlRetorno.GetElementsByTagName("nSeqEvento")
                Me.Evento_Sequencial = nodes(0).InnerText
                nodes = xmlRetorno.GetElementsByTagName("verEvento")
                Me.Evento_Versao = nodes(0).InnerText
                nodes = xmlRetorno.GetElementsByTagName("descEvento")
                Me.Evento_Descricao = nodes(0).InnerText
                nodes = xmlRetorno.GetElementsByTagName("xCorrecao")
                Me.Evento_Correcao = nodes(0).InnerText
            Catch ex As Exception
            End Try
            Consulta = True
        Catch ex As Exception
            Consulta = False
            ' Only MsgErro is written here. Properties already set earlier in this call, such as
            ' XML_Envio or MsgRetorno, keep those values.
            MsgErro = ex.Message
        End Try
    End Function
	
End Class
