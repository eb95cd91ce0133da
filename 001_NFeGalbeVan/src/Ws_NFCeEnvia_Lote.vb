' Sends an NFC-e batch XML file to a state authorization web service and stores what the reply
' says in this object's properties. EnviaLote loads the file, checks a release code against the
' issuer's CNPJ, gets a signing certificate from a file or the current user's store, picks the
' endpoint from state and environment, calls nfeAutorizacaoLote, then re-wraps and parses the
' reply. Batch results go to Cstat, xMotivo, Nrecibo, dhRecbto, strXML and MsgRetornoxml. The
' per-invoice NFCe_* fields are filled only when the batch asks for synchronous processing.
' Failures return False with text in MsgErro, so callers read the properties after each call.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports NFe_GalbeVan.MyEnum
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' With ClassInterfaceType.None, COM clients reach this class only through INFCeEnvia; no class
''' interface is generated.
''' </summary>
<ClassInterface(ClassInterfaceType.None)>
Public Class Ws_NFCeEnvia_Lote
    Implements INFCeEnvia


#Region "Properties"
    ''' <summary>
    ''' Batch-level state, kept between calls on the same instance; EnviaLote overwrites only what
    ''' it reaches before returning.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetornoXml As String
    Private mvarxMotivo As String
    Private mvarAmbiente As String
    Private mvarNRecibo As String
    Private mvarMsgErro As String
    Private mvardhRecbto As String
    Private mvarstrXML As String

    'Conteudo Retornado
    Private mvarNFCe_tpAmb As String
    ''' <summary>
    ''' Together with mvarNFCe_tpAmb above, these hold the single invoice protocol cut from infProt;
    ''' EnviaLote writes them only on a synchronous batch.
    ''' </summary>
    Private mvarNFCe_verAplic As String
    Private mvarNFCe_chNFe As String
    Private mvarNFCe_dhRecbto As String
    Private mvarNFCe_digVal As String
    Private mvarNFCe_cStat As String
    Private mvarNFCe_nProt As String
    Private mvarNFCe_xMotivo As String

    ''' <summary>
    ''' Every property here is a plain get/set over its field with no checks; values a caller sets
    ''' stay until EnviaLote overwrites them.
    ''' </summary>
    Public Property NFCe_nProt() As String Implements INFCeEnvia.NFCe_nProt
        Get
            NFCe_nProt = mvarNFCe_nProt
        End Get
        Set(ByVal Value As String)
            mvarNFCe_nProt = Value
        End Set
    End Property
    Public Property xMotivo() As String Implements INFCeEnvia.xMotivo
        Get
            xMotivo = mvarxMotivo
        End Get
        Set(ByVal Value As String)
            mvarxMotivo = Value
        End Set
    End Property
    Public Property NFCe_xMotivo() As String Implements INFCeEnvia.NFCe_xMotivo
        Get
            NFCe_xMotivo = mvarNFCe_xMotivo
        End Get
        Set(ByVal Value As String)
            mvarNFCe_xMotivo = Value
        End Set
    End Property
    Public Property NFCe_cStat() As String Implements INFCeEnvia.NFCe_cStat
        Get
            NFCe_cStat = mvarNFCe_cStat
        End Get
        Set(ByVal Value As String)
            mvarNFCe_cStat = Value
        End Set
    End Property
    Public Property NFCe_digVal() As String Implements INFCeEnvia.NFCe_digVal
        Get
            NFCe_digVal = mvarNFCe_digVal
        End Get
        Set(ByVal Value As String)
            mvarNFCe_digVal = Value
        End Set
    End Property
    Public Property NFCe_dhRecbto() As String Implements INFCeEnvia.NFCe_dhRecbto
        Get
            NFCe_dhRecbto = mvarNFCe_dhRecbto
        End Get
        Set(ByVal Value As String)
            mvarNFCe_dhRecbto = Value
        End Set
    End Property
    Public Property NFCe_tpAmb() As String Implements INFCeEnvia.NFCe_tpAmb
        Get
            NFCe_tpAmb = mvarNFCe_tpAmb
        End Get
        Set(ByVal Value As String)
            mvarNFCe_tpAmb = Value
        End Set
    End Property
    Public Property NFCe_verAplic() As String Implements INFCeEnvia.NFCe_verAplic
        Get
            NFCe_verAplic = mvarNFCe_verAplic
        End Get
        Set(ByVal Value As String)
            mvarNFCe_verAplic = Value
        End Set
    End Property
    Public Property NFCe_chNFe() As String Implements INFCeEnvia.NFCe_chNFe
        Get
            NFCe_chNFe = mvarNFCe_chNFe
        End Get
        Set(ByVal Value As String)
            mvarNFCe_chNFe = Value
        End Set
    End Property
    Public Property strXML() As String Implements INFCeEnvia.strXML
        Get
            strXML = mvarstrXML
        End Get
        Set(ByVal Value As String)
            mvarstrXML = Value
        End Set
    End Property
    ''' <summary>
    ''' After a send this holds the batch receipt time reformatted as dd/MM/yyyy HH:mm:ss, while
    ''' NFCe_dhRecbto keeps the protocol's raw text.
    ''' </summary>
    Public Property dhRecbto() As String Implements INFCeEnvia.dhRecbto
        Get
            dhRecbto = mvardhRecbto
        End Get
        Set(ByVal Value As String)
            mvardhRecbto = Value
        End Set
    End Property
    ''' <summary>
    ''' Set only when the reply contains nRec, so otherwise it keeps the value from an earlier call.
    ''' </summary>
    Public Property Nrecibo() As String Implements INFCeEnvia.Nrecibo
        Get
            Nrecibo = mvarNRecibo
        End Get
        Set(ByVal Value As String)
            mvarNRecibo = Value
        End Set
    End Property
    Public Property strAmbiente() As String Implements INFCeEnvia.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal Value As String)
            mvarAmbiente = Value
        End Set
    End Property
    Public Property MsgRetornoxml() As String Implements INFCeEnvia.MsgRetornoxml
        Get
            MsgRetornoxml = mvarMsgRetornoXml
        End Get
        Set(ByVal Value As String)
            mvarMsgRetornoXml = Value
        End Set
    End Property
    ''' <summary>
    ''' EnviaLote writes this on failure paths only and never clears it, so a message from an
    ''' earlier failed call stays after a later success.
    ''' </summary>
    Public Property MsgErro() As String Implements INFCeEnvia.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal Value As String)
            mvarMsgErro = Value
        End Set
    End Property
    Public Property Cstat() As String Implements INFCeEnvia.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal Value As String)
            mvarCstat = Value
        End Set
    End Property

#End Region


#Region "Metodos"


    ''' <summary>
    ''' Returns True once the service has replied and the reply parsed through dhRecbto, whatever
    ''' the status code says; True means "answered", not "authorized", so callers must check Cstat
    ''' and NFCe_cStat.
    ''' </summary>
    Public Function EnviaLote(ByVal UF As MyEnum.C_UF, _
                          ByVal Ambiente As MyEnum.TP_Ambiente, _
                          ByVal TpCertificado As TipoCertificado, _
                          ByVal Certificado_A1 As String, _
                          ByVal SenhaCertificado_A1 As String, _
                          ByVal NomeCertificado_A3 As String, _
                          ByVal ArquivoLote As String, _
                          ByVal Contigencia As Boolean, _
                          ByVal IDLiberacao As String) As Boolean Implements INFCeEnvia.EnviaLote
        ' Defaults to False and stays False when the batch has no indSinc element.
        Dim blnSincrono As Boolean

        Dim Retorno As String = ""

        'Variaveís do Componente WebService
        Dim objWs As Object
        Dim objWsCab As Object

        ' Set by the proxy choice below; both branches that read it make the same call.
        Dim ComponenteRS As Boolean

        ' posi and Posf are declared out here so the inner Catch can test whether the infProt
        ' search found anything.
        Dim NumeroInscricao As String
        Dim posi As Integer
        Dim Posf As Integer

        ' Holds the shared endpoint that many states below are mapped to, reassigned per
        ' environment.
        Dim URLServico As String = ""

        Try

            ' PR gets its own generated proxy classes and every other UF the common ones. objWs
            ' and objWsCab are typed Object, so Url, nfeCabecMsgValue and nfeAutorizacaoLote are
            ' late-bound on whichever proxy was built.
            Select Case UF
                Case MyEnum.C_UF.PR
                    objWs = New NFeRecepcao3_PR.NfeAutorizacao3
                    objWsCab = New NFeRecepcao3_PR.nfeCabecMsg
                    ComponenteRS = False
                Case Else
                    objWs = New NFeRecepcao3.NfeAutorizacao
                    objWsCab = New NFeRecepcao3.nfeCabecMsg
                    ComponenteRS = True
            End Select



            ' Setting XmlResolver to Nothing stops the reader from fetching external DTDs or
            ' entities. A missing or malformed file throws here and ends in the outer Catch with
            ' MsgErro set.
            Dim xmlTextReader As New XmlTextReader(ArquivoLote)
            xmlTextReader.XmlResolver = Nothing
            Dim xmlDocumento As New Xml.XmlDocument()
            xmlDocumento.Load(xmlTextReader)
            ' The reader is closed right after Load so the batch file is not held open during the
            ' network call.
            xmlTextReader.Close()


            'Processamento Síncrono

            Try
                ' A missing indSinc makes the (0) index return Nothing, so InnerText throws; the
                ' empty Catch then leaves blnSincrono False and the batch is treated as
                ' asynchronous.
                If xmlDocumento.GetElementsByTagName("indSinc")(0).InnerText = "1" Then
                    blnSincrono = True
                Else
                    blnSincrono = False
                End If
            Catch ex As Exception
            End Try


            'Validando o Codigo de Liberacao
            Dim ConteudoCnpj As String
            ' Takes 40 characters from "<emit>", enough for "<emit>" (6), "<CNPJ>" (6) and 14
            ' digits. Example: "<emit><CNPJ>12345678000190</CNPJ>..." gives "<CNPJ>" at position
            ' 7, so the digits start at 13 and run 14 characters. With no "<emit>", InStr gives 0
            ' and Mid throws, ending in the outer Catch.
            ConteudoCnpj = Mid(xmlDocumento.InnerXml, InStr(xmlDocumento.InnerXml, "<emit>", CompareMethod.Text), 40)
            NumeroInscricao = Mid(ConteudoCnpj, InStr(ConteudoCnpj, "<CNPJ>", CompareMethod.Text) + 6, 14)

            ' Checked before any certificate or network work, so a wrong code fails fast with only
            ' MsgErro set.
            If IDLiberacao <> mdlGeral.CodigoLiberacao(NumeroInscricao) Then
                MsgErro = "Código de Liberação Inválido"
                Return False
            End If


            'Pegando Certificado Digital

            Dim objCertificado As New X509Certificate2

            ' A1 is a certificate file opened with its password. The existence check gives a
            ' readable message; a wrong password throws in the constructor and lands in the outer
            ' Catch.
            If TpCertificado = TipoCertificado.A1 Then
                If System.IO.File.Exists(Certificado_A1) = False Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & Certificado_A1 & ")"
                    Return False
                Else
                    objCertificado = New X509Certificate2(Certificado_A1, SenhaCertificado_A1)
                End If

            ElseIf TpCertificado = TipoCertificado.A3 Then
                objCertificado = New X509Certificate2
                ' A3 reads the current user's personal ("MY") store. OpenExistingOnly avoids
                ' creating it, and the list is narrowed to certificates valid now whose key usage
                ' allows digital signatures.
                Dim oStore As New X509Store("MY", StoreLocation.CurrentUser)
                oStore.Open(OpenFlags.OpenExistingOnly)
                Dim fcollection As X509Certificate2Collection = oStore.Certificates
                Dim CertificadosValidos As X509Certificate2Collection = fcollection.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                Dim collection As X509Certificate2Collection = CertificadosValidos.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                ' An empty name opens the system's certificate picker, so this path needs an
                ' interactive desktop; cancelling returns an empty collection and the method
                ' fails.
                If NomeCertificado_A3 = "" Then
                    Dim scollection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(collection, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Sistema PDV" & vbCrLf & _
                                                                                "                                                                                Exemplo Sistemas (11) 5555-0100", X509SelectionFlag.SingleSelection)
                    If scollection.Count = 0 Then
                        objCertificado.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    Else
                        objCertificado = scollection.Item(0)
                    End If
                Else
                    ' A given name is compared against each remaining certificate's subject
                    ' distinguished name; the first match is used.
                    Dim scollection As X509Certificate2Collection = collection.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If scollection.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        objCertificado.Reset()
                        Return False
                    Else
                        objCertificado = scollection.Item(0)
                        oStore.Close()
                    End If
                End If
            End If


            'Definir a URL do Servico
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                ' Each If is independent and UF holds one value, so at most one assignment runs. A
                ' UF in neither list keeps the Url the proxy was constructed with.
                If UF = MyEnum.C_UF.AM Then objWs.Url = "https://nfce.sefaz.am.gov.br/nfce-services/services/NfeAutorizacao"
                If UF = MyEnum.C_UF.CE Then objWs.Url = ""
                If UF = MyEnum.C_UF.GO Then objWs.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeAutorizacao?wsdl"
                If UF = MyEnum.C_UF.MG Then objWs.Url = ""
                If UF = MyEnum.C_UF.MS Then objWs.Url = "https://nfce.fazenda.ms.gov.br/producao/services2/NfeAutorizacao"
                If UF = MyEnum.C_UF.MT Then objWs.Url = "https://nfce.sefaz.mt.gov.br/nfcews/services/NfeAutorizacao?wsdl"
                If UF = MyEnum.C_UF.PR Then objWs.Url = "https://nfce.fazenda.pr.gov.br/nfce/NFeAutorizacao3?wsdl"
                If UF = MyEnum.C_UF.RS Then objWs.Url = "https://nfce.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx"
                If UF = MyEnum.C_UF.SP Then objWs.Url = "https://nfce.fazenda.sp.gov.br/ws/nfeautorizacao.asmx"

                ' Every UF listed below is sent to this one shared production endpoint.
                URLServico = "https://nfce.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx"
                If UF = MyEnum.C_UF.AC_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.AL_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.AP_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.BA Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.DF_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.ES Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.MA_SVAN Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.PA Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.PB_SVRS Then objWs.Url = URLServico
                ' The lowercase "url" still binds, because late-bound member names in VB are
                ' resolved without regard to case.
                If UF = MyEnum.C_UF.PE Then objWs.url = URLServico
                If UF = MyEnum.C_UF.PI_SRVS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.RJ_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.RN_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.RO_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.RR_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.SC_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.SE_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.TO_SVRS Then objWs.Url = URLServico

            End If

            ' Same mapping for the homologation environment; an Ambiente that is neither value
            ' leaves Url untouched.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                If UF = MyEnum.C_UF.AM Then objWs.Url = "https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeAutorizacao"
                If UF = MyEnum.C_UF.CE Then objWs.Url = ""
                If UF = MyEnum.C_UF.GO Then objWs.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeAutorizacao?wsdl"
                If UF = MyEnum.C_UF.MG Then objWs.Url = ""
                If UF = MyEnum.C_UF.MS Then objWs.Url = "https://homologacao.nfce.fazenda.ms.gov.br/homologacao/services2/NfeAutorizacao"
                If UF = MyEnum.C_UF.MT Then objWs.Url = "https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeAutorizacao"
                If UF = MyEnum.C_UF.PR Then objWs.Url = "https://homologacao.nfce.fazenda.pr.gov.br/nfce/NFeAutorizacao3"
                If UF = MyEnum.C_UF.RS Then objWs.Url = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx"
                If UF = MyEnum.C_UF.SP Then objWs.Url = "https://homologacao.nfce.fazenda.sp.gov.br/ws/nfeautorizacao.asmx"

                URLServico = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx"
                If UF = MyEnum.C_UF.AC_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.AL_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.AP_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.BA Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.DF_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.ES Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.MA_SVAN Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.PA Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.PB_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.PE Then objWs.url = URLServico
                If UF = MyEnum.C_UF.PI_SRVS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.RJ_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.RN_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.RO_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.RR_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.SC_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.SE_SVRS Then objWs.Url = URLServico
                If UF = MyEnum.C_UF.TO_SVRS Then objWs.Url = URLServico
            End If

            'N1.17	Versão dos Dados do DF-e
            'N1.18	UF / código da UF do orgão que receberá a mensagem (Fixo ?)

            objWsCab.versaoDados = "3.10"
            ' The header carries the C_UF value itself, so the proxy header must accept what that
            ' enum holds.
            objWsCab.cUF = UF

            'Propriedade com o Cabeçalho da mensagem
            objWs.nfeCabecMsgValue = objWsCab
            ' Only the local reference is dropped; the proxy keeps the header object assigned just
            ' above.
            objWsCab = Nothing


            ' The chosen certificate is presented as the TLS client certificate on the request.
            objWs.ClientCertificates.Add(objCertificado)

            If ComponenteRS = True Then

                Dim retConsulta As Object
                ' The call returns a node whose InnerXml holds only the children of the service's
                ' response element, without that element itself.
                retConsulta = objWs.nfeAutorizacaoLote(xmlDocumento)
                Retorno = retConsulta.InnerXml
            Else

                Dim retConsulta As Object
                retConsulta = objWs.nfeAutorizacaoLote(xmlDocumento)
                Retorno = retConsulta.InnerXml

            End If

            ' Namespace declarations inside the returned content are removed and one is put on a
            ' new retEnviNFe root. The parsed reply then has one root element with everything in
            ' the portal namespace. Tag lookups below use GetElementsByTagName, which matches by
            ' name.
            Retorno = Retorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            Retorno = "<retEnviNFe versao=""3.10"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & Retorno
            Retorno += "</retEnviNFe>"

            'Tratar aqui o Retorno - 2015.12.15
            strXML = Retorno
            ' Both properties get the full wrapped reply here, before Retorno is later cut down to
            ' the infProt fragment.
            MsgRetornoxml = Retorno

            Dim docRetorno As New XmlDocument
            docRetorno.XmlResolver = Nothing
            ' XmlResolver is cleared before LoadXml so nothing external is fetched while parsing
            ' the reply.
            docRetorno.LoadXml(Retorno)


            'Buscar CTATUS
            Dim nodeCstat As XmlNodeList
            nodeCstat = docRetorno.GetElementsByTagName("cStat")
            ' In the reply, the batch cStat comes before any inside protNFe, so index 0 is the
            ' batch status. A reply without cStat throws and fails the call.
            Cstat = nodeCstat(0).InnerText

            'Buscar xMotivo

            Dim nodexMotivo As XmlNodeList
            nodexMotivo = docRetorno.GetElementsByTagName("xMotivo")
            xMotivo = nodexMotivo(0).InnerText


            'Buscar Numero do Recibi
            Try
                Dim nodeNumRecibo As XmlNodeList
                nodeNumRecibo = docRetorno.GetElementsByTagName("nRec")
                ' nRec is only present when the batch was queued, so its absence is ignored here.
                Nrecibo = nodeNumRecibo(0).InnerText
            Catch ex As Exception

            End Try

            'Buscar DHRECBTO
            Dim nodedhRecbto As XmlNodeList
            nodedhRecbto = docRetorno.GetElementsByTagName("dhRecbto")
            dhRecbto = nodedhRecbto(0).InnerText
            dhRecbto = dhRecbto.Replace("T", " ")
            ' Replacing the T separator lets CDate parse the timestamp under the current culture.
            ' A value CDate rejects throws into the outer Catch, returning False even though the
            ' service answered.
            dhRecbto = Format(CDate(dhRecbto), "dd/MM/yyyy HH:mm:ss")

            Try


                ' A synchronous batch carries its invoice protocol in the same reply, so only that
                ' case has anything to cut out.
                If blnSincrono = True Then
                    ' The protocol fields start empty, so none keeps a value from an earlier send.
                    NFCe_tpAmb = "" : NFCe_verAplic = "" : NFCe_chNFe = "" : NFCe_dhRecbto = "" : NFCe_cStat = "" : NFCe_xMotivo = "" : NFCe_digVal = "" : NFCe_nProt = ""

                    'Pegando o Protocolo
                    posi = InStr(Retorno, "<infProt", CompareMethod.Text)
                    ' The added 10 is the length of "</infProt>", so Mid keeps the whole element.
                    ' Example: posi 50 and the closing tag at 200 give Posf 210, so 160 characters
                    ' are taken from position 50 through the closing tag. Only the first infProt
                    ' is used.
                    Posf = InStr(Retorno, "</infProt>", CompareMethod.Text) + 10
                    Retorno = Mid(Retorno, posi, Posf - posi)

                    ' Reloading with just the fragment makes the lookups below see only protocol
                    ' elements, not the batch-level cStat or dhRecbto.
                    docRetorno.LoadXml(Retorno)
                    Dim node As XmlNodeList
                    node = docRetorno.GetElementsByTagName("tpAmb")
                    NFCe_tpAmb = node(0).InnerText

                    node = docRetorno.GetElementsByTagName("verAplic")
                    NFCe_verAplic = node(0).InnerText

                    node = docRetorno.GetElementsByTagName("chNFe")
                    NFCe_chNFe = node(0).InnerText

                    node = docRetorno.GetElementsByTagName("dhRecbto")
                    NFCe_dhRecbto = node(0).InnerText


                    node = docRetorno.GetElementsByTagName("cStat")
                    NFCe_cStat = node(0).InnerText

                    node = docRetorno.GetElementsByTagName("xMotivo")
                    NFCe_xMotivo = node(0).InnerText

                    node = docRetorno.GetElementsByTagName("digVal")
                    ' If a tag is missing, the throw leaves the fields read so far set and the
                    ' rest empty; with posi non-zero, the Catch does not copy batch values over
                    ' them.
                    NFCe_digVal = node(0).InnerText

                    ' The protocol number is kept only for status 100 or 150; any other status
                    ' leaves NFCe_nProt empty.
                    If NFCe_cStat = "100" Or NFCe_cStat = "150" Then
                        node = docRetorno.GetElementsByTagName("nProt")
                        NFCe_nProt = node(0).InnerText
                    Else
                        NFCe_nProt = ""
                    End If
                Else
                    ' On an asynchronous batch only this message is set; the other NFCe_* fields
                    ' keep whatever they held from an earlier call.
                    NFCe_xMotivo = "Retorno Apenas Quando o Lote for Sícrono"
                End If




            Catch ex As Exception
                ' With no "<infProt" in the reply, posi is 0 and Mid throws. Then the batch-level
                ' status and reason are copied into the fields emptied above, so callers still see
                ' why.
                If posi = 0 And NFCe_xMotivo = "" Then
                    NFCe_xMotivo = xMotivo
                    NFCe_cStat = Cstat
                End If
            End Try

            docRetorno = Nothing


            '--- Final envio por WebServices

            Return True
        Catch ex As Exception
            ' xMotivo holds this call's batch reason only if parsing got that far; otherwise it is
            ' the previous call's value or empty.
            MsgErro = ex.Message & vbCrLf & xMotivo
            Return False
        End Try
    End Function

#End Region

End Class
