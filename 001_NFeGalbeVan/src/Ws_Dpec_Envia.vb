' Sends a DPEC XML file to the SCERecepcaoRFB web service and records the reply in properties.
' EnviaDpec first loads the file and checks the caller's release code against the CNPJ found
' inside it. It then picks a client certificate, posts the loaded document unchanged, rewraps the
' reply and reads its fields. The properties only wrap private fields and are filled by EnviaDpec;
' any failure returns False with the reason in MsgErro.
Imports NFe_GalbeVan.MyEnum
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> Public Class Ws_Dpec_Envia	
	Implements IDpecEnvia
	
	''' <summary>
	''' Backing fields for the reply properties. NrecDpec and DATArecDpec are written only on the
	''' registration branch, so other outcomes leave their earlier values.
	''' </summary>
	Private mvarCstat As String
	Private mvarMsgRetorno As String
	Private mvarAmbiente As String
	Private mvarNrecDpec As String
	Private mvarMsgErro As String
	Private mvarChaveNFe As String
	Private mvarDATArecDPEC As String
	Private mvarXml_Retorno As String
	
	''' <summary>
	''' Holds the full rewrapped reply XML. It is assigned only after the reply has parsed, so a
	''' malformed reply leaves the previous value.
	''' </summary>
	Public Property Xml_Retorno() as String Implements IDpecEnvia.Xml_Retorno
		Get
			Xml_Retorno = mvarXml_Retorno
		End Get
		Set (ByVal vNewValue As String)
			mvarXml_Retorno = vNewValue
		End Set
	End Property
	
	Public Property ChaveNFe() as String Implements IDpecEnvia.ChaveNFe
		Get
			ChaveNFe = mvarChaveNFe
		End Get
		Set (ByVal vNewValue As String)
			mvarChaveNFe = vNewValue
		End Set
	End Property
	
    Public Property DATArecDpec() As String Implements IDpecEnvia.DATArecDpec
        Get
            DATArecDpec = mvarDATArecDPEC
        End Get
        Set(ByVal vNewValue As String)
            mvarDATArecDPEC = vNewValue
        End Set
    End Property
	
    Public Property NrecDpec() As String Implements IDpecEnvia.NrecDpec
        Get
            NrecDpec = mvarNrecDpec
        End Get
        Set(ByVal vNewValue As String)
            mvarNrecDpec = vNewValue
        End Set
    End Property
	
    Public Property strAmbiente() As String Implements IDpecEnvia.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal vNewValue As String)
            mvarAmbiente = vNewValue
        End Set
    End Property
	
    ''' <summary>
    ''' Here MsgRetorno holds the xMotivo text of the reply, not the whole XML.
    ''' </summary>
    Public Property MsgRetorno() As String Implements IDpecEnvia.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal vNewValue As String)
            mvarMsgRetorno = vNewValue
        End Set
    End Property
	
    Public Property MsgErro() As String Implements IDpecEnvia.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal vNewValue As String)
            mvarMsgErro = vNewValue
        End Set
    End Property
	
	Public Property Cstat() as String Implements IDpecEnvia.Cstat
		Get
			Cstat = mvarCstat
		End Get
		Set (ByVal vNewValue As String)
			mvarCstat = vNewValue
		End Set
	End Property
	
    ''' <summary>
    ''' Returns True when the reply was received and its tpAmb, cStat, xMotivo and chNFe were all
    ''' found, plus the two registration fields when cStat is 124. Every exception is caught and
    ''' turned into False.
    ''' </summary>
    Public Function EnviaDpec(ByVal UF As C_UF, ByVal Ambiente As TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal Certificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal ArquivoDpec As String, ByVal IDLiberacao As String) As Boolean Implements IDpecEnvia.EnviaDpec
        Dim retorno As String = ""
        Dim wsDpec As New SCERecepcaoRFB
        Try
            Dim CNPJDpec As String = ""
            Dim LeitorDpec As New XmlTextReader(ArquivoDpec)
            ' With no resolver, external references in the file are not fetched while the document
            ' loads.
            LeitorDpec.XmlResolver = Nothing
            Dim xmlDpec As New System.Xml.XmlDocument
            xmlDpec.Load(LeitorDpec)
            LeitorDpec.Close()

            'Verifica CNPJ por Causa Do Código De Liberação
            Dim MeuDPEC As String = Mid(xmlDpec.InnerXml, InStr(xmlDpec.InnerXml, "<ideDec>", CompareMethod.Text), 180)
            ' The CNPJ is taken from a 180-character window starting at the ideDec tag. The 14
            ' characters after the six-character CNPJ tag are used, so if the tag sits at position
            ' 30 of the window, the digits are positions 36 to 49. If ideDec is absent, InStr
            ' gives 0, Mid rejects a start of 0 and throws, and the Catch returns False.
            CNPJDpec = Mid(MeuDPEC, InStr(MeuDPEC, "<CNPJ>", CompareMethod.Text) + 6, 14)
            ' The release code is checked before the certificate store or the network is touched.
            ' A mismatch therefore fails fast with no side effects beyond MsgErro.
            If IDLiberacao <> CodigoLiberacao(CNPJDpec) Then
                Me.MsgErro = "Código de Liberação Inválido"
                EnviaDpec = False
                Exit Function
            End If

            Dim objCertificado As New X509Certificate2
            ' Certificate selection follows the same rules as in the status query. A1 uses a file
            ' and password; A3 uses the personal store, filtered to currently valid signing
            ' certificates and chosen by dialog when no name is given or by subject name
            ' otherwise.
            If TpCertificado = TipoCertificado.A1 Then
                If File.Exists(Certificado_A1) = False Then
                    Me.MsgErro = "Arquivo de Certificado não Encontrado (" & Certificado_A1 & ")"
                    EnviaDpec = False
                    Exit Function
                End If
                objCertificado = New X509Certificate2(Certificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                objCertificado = New X509Certificate2()
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim smartCardCollection As X509Certificate2Collection = store.Certificates
                smartCardCollection = smartCardCollection.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                Dim signingCertificates As X509Certificate2Collection = smartCardCollection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                If NomeCertificado_A3 = "" Then
                    Dim scollection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(signingCertificates, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Sistema Exemplo" & vbCrLf & "                                                                                Empresa Exemplo (00) 0000-0000", X509SelectionFlag.SingleSelection)
                    If scollection.Count = 0 Then
                        objCertificado.Reset()
                        Me.MsgErro = "Nenhum Certificado foi escolhido"
                        EnviaDpec = False
                        Exit Function
                    End If
                    objCertificado = scollection(0)
                Else
                    Dim Collection As X509Certificate2Collection = signingCertificates.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If Collection.Count = 0 Then
                        Me.MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        objCertificado.Reset()
                        EnviaDpec = False
                        Exit Function
                    End If
                    objCertificado = Collection(0)
                    store.Close()
                End If
            End If
            '//******************************************************************************************************
            '//   Informa o Endereco do Webservice                                                                  *
            '//******************************************************************************************************
            If Ambiente = TP_Ambiente.Homologacao Then wsDpec.Url = "https://hom.nfe.fazenda.gov.br/SCERecepcaoRFB/SCERecepcaoRFB.asmx"
            ' Only the two environments set an address. Any other Ambiente value leaves wsDpec.Url
            ' unchanged.
            If Ambiente = TP_Ambiente.Producao Then wsDpec.Url = "https://www.nfe.fazenda.gov.br/SCERecepcaoRFB/SCERecepcaoRFB.asmx"
            wsDpec.ClientCertificates.Add(objCertificado)
            '//******************************************************************************************************
            '//   Informa o Cabecalho Da Mensagem                                                                   *
            '//******************************************************************************************************
            Dim cabec As New sceCabecMsg
            ' This header carries only the data version; no state code is set on it.
            cabec.versaoDados = "1.01"
            wsDpec.sceCabecMsgValue = cabec
            '//******************************************************************************************************
            '// Gera o Arquivo XML que será passado como parâmetro para o Servidor da Sefaz                        *
            '//******************************************************************************************************

            retorno = wsDpec.sceRecepcaoDPEC(xmlDpec).InnerXml
            ' The inner XML of the returned node is wrapped in a retDPEC root, so LoadXml receives
            ' a single-rooted document. Unlike the status query, no namespace declarations are
            ' stripped first.
            retorno = "<retDPEC xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.01"">" & retorno
            retorno = retorno & "</retDPEC>"
            Dim xmlRetorno As New XmlDocument
            xmlRetorno.LoadXml(retorno)
            ' Set only after LoadXml succeeds, so callers never see an unparsable reply here.
            Xml_Retorno = retorno

            Dim nodes As XmlNodeList
            nodes = xmlRetorno.GetElementsByTagName("tpAmb")
            Me.strAmbiente = nodes(0).InnerText
            nodes = xmlRetorno.GetElementsByTagName("cStat")
            Me.Cstat = nodes(0).InnerText
            nodes = xmlRetorno.GetElementsByTagName("xMotivo")
            Me.MsgRetorno = nodes(0).InnerText
            nodes = xmlRetorno.GetElementsByTagName("chNFe")
            Me.ChaveNFe = nodes(0).InnerText
            ' The registration number and time are read only when cStat is 124. A missing element
            ' on that branch throws into the Catch even though the earlier fields were already
            ' filled.
            If Cstat = "124" Then
                nodes = xmlRetorno.GetElementsByTagName("nRegDPEC")
                Me.NrecDpec = nodes(0).InnerText
                nodes = xmlRetorno.GetElementsByTagName("dhRegDPEC")
                Me.DATArecDpec = nodes(0).InnerText
            End If

            EnviaDpec = True
        Catch ex As Exception
            ' MsgRetorno holds this call's xMotivo if the failure came after it was read;
            ' otherwise it holds whatever it held before the call.
            MsgErro = ex.Message & vbCrLf & Me.MsgRetorno
            EnviaDpec = False
        End Try
    End Function

End Class
