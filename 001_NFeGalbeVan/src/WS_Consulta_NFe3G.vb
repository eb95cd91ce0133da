' Queries a state tax authority web service for the status of one electronic invoice, identified
' by its access key, and stores the reply in properties the caller reads afterwards. Consulta does
' all the work: it picks a late-bound service proxy by state, loads a client certificate from a
' file or from the user's certificate store, chooses the endpoint URL from state, environment and
' contingency mode, sends a status request and parses the reply. Results go into the instance
' fields behind the properties, so one instance holds only the latest call's outcome, and
' concurrent calls on the same instance would overwrite each other's results. On failure the
' method returns False and sets MsgErro. On success MsgRetorno holds the whole rebuilt reply, and
' Evento_Retorno holds the first processed event found in it.
Option Explicit On


<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class WS_Consulta_NFe3G
    Implements IConsultaNFe3

    ''' <summary>
    ''' Backing fields for the interface properties. Consulta writes them through the properties,
    ''' and each call overwrites only the ones its path reaches.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarMsgErro As String

    ''' <summary>
    ''' Event fields are reset to empty on each successful parse before being refilled, so stale
    ''' event data never survives a reply that has no event.
    ''' </summary>
    Private mvarMotivo As String
    Private mvarEvento_Retorno As String
    Private mvarEvento_cOrgao As String
    Private mvarEvento_DataHora As String
    Private mvarEvento_Tipo As String
    Private mvarEvento_Sequencial As String
    Private mvarEvento_Descricao As String
    Private mvarEvento_Correcao As String
    Private mvarEvento_nAutorizacao As String
    Private mvarEvento_Versao As String

#Region "Propriedades Utilizadas nos Eventos"
    ''' <summary>
    ''' Filled from the first verEvento element of the last reply. It stays empty when the event
    ''' block stopped at an earlier missing tag.
    ''' </summary>
    Public Property Evento_Versao As String Implements IConsultaNFe3.Evento_Versao
        Get
            Evento_Versao = mvarEvento_Versao
        End Get
        Set(value As String)
            mvarEvento_Versao = value
        End Set
    End Property

    Public Property Evento_NAutorizacao As String Implements IConsultaNFe3.Evento_NAutorizacao
        Get
            Evento_NAutorizacao = mvarEvento_nAutorizacao
        End Get
        Set(value As String)
            mvarEvento_nAutorizacao = value
        End Set
    End Property

    'Essa propriedade é para o Grupo que contem a Descrição de 
    'Correção, Data Hora e etc.
    Public Property Evento_Correcao As String Implements IConsultaNFe3.Evento_Correcao
        Get
            Evento_Correcao = mvarEvento_Correcao
        End Get
        Set(value As String)
            mvarEvento_Correcao = value
        End Set
    End Property

    'Em eventos de cancelamento, essa é o retorno a descrição relacionada
    'ao Evento de Cancelamento, Carta de Correção, Etc.
    Public Property Evento_Descricao As String Implements IConsultaNFe3.Evento_Descricao
        Get
            Evento_Descricao = mvarEvento_Descricao
        End Get
        Set(value As String)
            mvarEvento_Descricao = value
        End Set
    End Property

    'Em eventos de Cancelamento será retornado o nSequencial do envento
    Public Property Evento_Sequencial As String Implements IConsultaNFe3.Evento_Sequencial
        Get
            Evento_Sequencial = mvarEvento_Sequencial
        End Get
        Set(value As String)
            mvarEvento_Sequencial = value
        End Set
    End Property

    ''' <summary>
    ''' Filled from the first tpEvento element in the reply, as text.
    ''' </summary>
    Public Property Evento_Tipo As String Implements IConsultaNFe3.Evento_Tipo
        Get
            Evento_Tipo = mvarEvento_Tipo
        End Get
        Set(value As String)
            mvarEvento_Tipo = value
        End Set
    End Property


    'Essa propriedade irá trazer o TimeStamp de quando o evento foi acatado
    ' pelo Servidor de NF-e
    Public Property Evento_DataHora As String Implements IConsultaNFe3.Evento_DataHora
        Get
            Evento_DataHora = mvarEvento_DataHora
        End Get
        Set(value As String)
            mvarEvento_DataHora = value
        End Set
    End Property

    ''' <summary>
    ''' Filled from the first cOrgao element in the reply. It is the first one read in the event
    ''' block, so its absence leaves every event field empty.
    ''' </summary>
    Public Property Evento_cOrgao As String Implements IConsultaNFe3.Evento_cOrgao
        Get
            Evento_cOrgao = mvarEvento_cOrgao
        End Get
        Set(value As String)
            mvarEvento_cOrgao = value
        End Set
    End Property

    'Essa propriedade irá trazer a mensagem de retorno que o WebService da SEFAZ
    'iirá retornar. (CDATA + mensagem de retorno)
    Public Property Evento_Retorno As String Implements IConsultaNFe3.Evento_Retorno
        Get
            Evento_Retorno = mvarEvento_Retorno
        End Get
        Set(value As String)
            mvarEvento_Retorno = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Set from the first xMotivo in document order of the rebuilt reply.
    ''' </summary>
    Public Property Motivo() As String Implements IConsultaNFe3.Motivo
        Get
            Motivo = mvarMotivo
        End Get
        Set(value As String)
            mvarMotivo = value
        End Set
    End Property
    ''' <summary>
    ''' Consulta writes this only on failure paths and never clears it, so after a successful call
    ''' it can still hold an earlier message. Check the return value before reading it.
    ''' </summary>
    Public Property MsgErro() As String Implements IConsultaNFe3.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(value As String)
            mvarMsgErro = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the tpAmb echoed back in the reply as text, not the Ambiente argument passed in.
    ''' </summary>
    Public Property strAmbiente() As String Implements IConsultaNFe3.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(value As String)
            mvarAmbiente = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the namespace-normalised reply wrapped in retConsSitNFe, set before parsing begins.
    ''' </summary>
    Public Property MsgRetorno() As String Implements IConsultaNFe3.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(value As String)
            mvarMsgRetorno = value
        End Set
    End Property
    ''' <summary>
    ''' Status code from the reply's first cStat element, kept as text.
    ''' </summary>
    Public Property Cstat() As String Implements IConsultaNFe3.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(value As String)
            mvarCstat = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the request was sent and the reply yielded xMotivo, tpAmb and cStat.
    ''' Missing optional event tags never cause failure. Any exception, such as a non-numeric series
    ''' in Chave, an unreadable certificate or a network error, is caught at the bottom and turned
    ''' into False with MsgErro set.
    ''' </summary>
    Public Function Consulta(ByVal UF As MyEnum.C_UF, ByVal Chave As String, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean) As Boolean Implements IConsultaNFe3.Consulta

        Dim Retorno As String = ""
        ' Declared As Object so one variable can hold any of the three generated proxy types. Url,
        ' nfeCabecMsgValue and the operation calls are resolved at run time, so a proxy lacking a
        ' member fails only when that line runs.
        Dim WS_NFeConsulta As Object
        Dim WS_Cabecalho As Object
        ' Left at its default of False for Bahia. True selects the nfeConsultaNF2 operation below.
        Dim NewWSConsulta As Boolean
        Dim Serie As Integer
        Dim PosIni_Evento As Integer
        Dim PosFim_Evento As Integer
        Dim strURL_SVRS As String = ""

        Try

            'Seleciona objeto do WebServices de ConsultaNF
            Select Case UF
                ' Bahia has its own proxy whose operation is nfeConsultaNF.
                Case MyEnum.C_UF.BA
                    WS_NFeConsulta = New NFeConsulta3_BA.NfeConsulta
                    WS_Cabecalho = New NFeConsulta3_BA.nfeCabecMsg
                Case MyEnum.C_UF.PR And Not Contigencia
                    WS_NFeConsulta = New NFeConsulta3.NfeConsulta3
                    WS_Cabecalho = New NFeConsulta3.nfeCabecMsg
                    NewWSConsulta = False
                ' Every state without its own case uses the version 2 proxy and flags the
                ' nfeConsultaNF2 operation.
                Case Else
                    WS_NFeConsulta = New NFeConsulta2.NfeConsulta2
                    WS_Cabecalho = New NFeConsulta2.nfeCabecMsg
                    NewWSConsulta = True
            End Select


            ' Characters 23 to 25 of the access key are the invoice series, after state,
            ' year-month, CNPJ and model. For example, a key with 900 there gives Serie 900, which
            ' later sends a contingency call to the SCAN endpoint. A key too short for that slice
            ' makes CInt throw, ending the call through the outer Catch.
            Serie = CInt(Mid(Chave, 23, 3))

            'Selecionar o Certificado Digital
            'Por pesquisa no repositório://MY do Windows
            '********************************************
            Dim X509Cert As New Security.Cryptography.X509Certificates.X509Certificate2

            ' A1 certificates come from a PFX file. The password unlocks the private key, and a
            ' wrong password throws into the outer Catch.
            If TpCertificado = TipoCertificado.A1 Then
                ' A missing file is reported without an exception, so MsgErro gets a readable
                ' message naming the path.
                If Not System.IO.File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                Else
                    X509Cert = New Security.Cryptography.X509Certificates.X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
                End If
            ElseIf TpCertificado = TipoCertificado.A3 Then
                X509Cert = New Security.Cryptography.X509Certificates.X509Certificate2
                ' A3 certificates are searched in the current user's personal store.
                ' OpenExistingOnly makes the open fail rather than create the store.
                Dim X509Store As New Security.Cryptography.X509Certificates.X509Store("MY", Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
                X509Store.Open(Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)
                Dim X509Certs As Security.Cryptography.X509Certificates.X509Certificate2Collection = X509Store.Certificates
                ' Keeps only certificates valid at this moment, then only those allowing digital
                ' signature. The False argument means the chain is not validated.
                X509Certs = X509Certs.Find(Security.Cryptography.X509Certificates.X509FindType.FindByTimeValid, Date.Now, False)
                Dim certsAssinatura As Security.Cryptography.X509Certificates.X509Certificate2Collection = X509Certs.Find(Security.Cryptography.X509Certificates.X509FindType.FindByKeyUsage, Security.Cryptography.X509Certificates.X509KeyUsageFlags.DigitalSignature, False)
                ' With no name given, the user picks from a Windows selection dialog, which needs
                ' an interactive session. Cancelling yields an empty collection.
                If NomeCertificado_A3 = "" Then
                    Dim certsEscolhidos As Security.Cryptography.X509Certificates.X509Certificate2Collection = Security.Cryptography.X509Certificates.X509Certificate2UI.SelectFromCollection(certsAssinatura, "Certificado(s) Digital(is) disponível(is)", _
                                            "Selecione o Certificado Digital para uso no Mycommerce" & vbCrLf & _
                                            "                                                                                Fornecedor Exemplo (00) 0000-0000", _
                                             Security.Cryptography.X509Certificates.X509SelectionFlag.SingleSelection)

                    If certsEscolhidos.Count = 0 Then
                        X509Cert.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    End If

                    X509Cert = certsEscolhidos(0)
                Else
                    ' The given name must match the subject distinguished name. With several
                    ' matches, the first one is used.
                    Dim certsPorNome As Security.Cryptography.X509Certificates.X509Certificate2Collection = certsAssinatura.Find(Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If certsPorNome.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        X509Cert.Reset()
                        Return False
                    End If
                    X509Cert = certsPorNome(0)
                    X509Store.Close()
                End If
            End If
            '********************************************

            'Selecionar Ambiente Produção
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                ' Each If is independent and only the one matching UF takes effect. A state not
                ' listed keeps the URL built into the proxy.
                If UF = MyEnum.C_UF.AM Then WS_NFeConsulta.Url = "https://nfe.sefaz.am.gov.br/services2/services/NfeConsulta2"
                If UF = MyEnum.C_UF.BA Then WS_NFeConsulta.Url = "https://nfe.sefaz.ba.gov.br/webservices/NfeConsulta/NfeConsulta.asmx"
                If UF = MyEnum.C_UF.CE Then WS_NFeConsulta.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/NfeConsulta2?wsdl"
                If UF = MyEnum.C_UF.GO Then WS_NFeConsulta.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeConsulta2?wsdl"
                If UF = MyEnum.C_UF.MG Then WS_NFeConsulta.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/NfeConsulta2"
                If UF = MyEnum.C_UF.MS Then WS_NFeConsulta.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/NfeConsulta2"
                If UF = MyEnum.C_UF.MT Then WS_NFeConsulta.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeConsulta2?wsdl"
                If UF = MyEnum.C_UF.PE Then WS_NFeConsulta.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeConsulta2?wsdl"
                If UF = MyEnum.C_UF.PR Then WS_NFeConsulta.Url = "https://nfe.fazenda.pr.gov.br/nfe/NFeConsulta3?wsdl"
                If UF = MyEnum.C_UF.RS Then WS_NFeConsulta.Url = "https://nfe.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = MyEnum.C_UF.SP Then WS_NFeConsulta.Url = "https://nfe.fazenda.sp.gov.br/ws/nfeconsulta2.asmx"

                ' Shared endpoint for the states served by the RS virtual authority. The variable
                ' is reused by the contingency blocks below.
                strURL_SVRS = "https://nfe.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"

                If UF = MyEnum.C_UF.AC_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.AL_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.AP_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.DF_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.ES Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.PB_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.RJ_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.RN_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.RO_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.SC_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.SE_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.TO_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.PI_SRVS Then WS_NFeConsulta.Url = strURL_SVRS

                ' MA and PA both use the national virtual authority endpoint.
                If UF = MyEnum.C_UF.MA_SVAN Then WS_NFeConsulta.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
                If UF = MyEnum.C_UF.PA Then WS_NFeConsulta.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
            End If

            'Selecionar Ambiente Homologação
            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                ' Homologation mirror of the production list above, with the same per-state
                ' independence.
                If UF = MyEnum.C_UF.AM Then WS_NFeConsulta.Url = "https://homnfe.sefaz.am.gov.br/services2/services/NfeConsulta2"
                If UF = MyEnum.C_UF.BA Then WS_NFeConsulta.Url = "https://hnfe.sefaz.ba.gov.br/webservices/NfeConsulta/NfeConsulta.asmx"
                If UF = MyEnum.C_UF.CE Then WS_NFeConsulta.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeConsulta2?wsdl"
                If UF = MyEnum.C_UF.GO Then WS_NFeConsulta.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeConsulta2?wsdl"
                If UF = MyEnum.C_UF.MG Then WS_NFeConsulta.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeConsulta2"
                If UF = MyEnum.C_UF.MS Then WS_NFeConsulta.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeConsulta2"
                If UF = MyEnum.C_UF.MT Then WS_NFeConsulta.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeConsulta2?wsdl"
                If UF = MyEnum.C_UF.PE Then WS_NFeConsulta.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeConsulta2?wsdl"
                If UF = MyEnum.C_UF.PR Then WS_NFeConsulta.Url = "https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeConsulta3"
                If UF = MyEnum.C_UF.RS Then WS_NFeConsulta.Url = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = MyEnum.C_UF.SP Then WS_NFeConsulta.Url = "https://homologacao.nfe.fazenda.sp.gov.br/ws/nfeconsulta2.asmx"

                ' This block runs only for Homologacao, so strURL_SVRS always ends up holding the
                ' address for the chosen environment.
                strURL_SVRS = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"

                If UF = MyEnum.C_UF.AC_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.AL_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.AP_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.DF_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.ES Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.RJ_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.RN_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.RO_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.PB_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.SC_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.SE_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.TO_SVRS Then WS_NFeConsulta.Url = strURL_SVRS
                If UF = MyEnum.C_UF.PI_SRVS Then WS_NFeConsulta.Url = strURL_SVRS

                If UF = MyEnum.C_UF.PA Then WS_NFeConsulta.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
                If UF = MyEnum.C_UF.MA_SVAN Then WS_NFeConsulta.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
            End If

            'Seleciona o Ambiente de Homologação com Contigência
            If Ambiente = MyEnum.TP_Ambiente.Homologacao And Contigencia = True Then
                ' Contingency overrides the URL chosen above because it runs later. Series 900 and
                ' up go to SCAN regardless of state. Otherwise mdlGeral.Sefaz_Contigencia(UF)
                ' picks the national (AN) or the RS virtual service, and any other answer keeps
                ' the normal state URL.
                If Serie >= 900 Then
                    WS_NFeConsulta.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeConsulta2/NfeConsulta2.asmx"
                ElseIf mdlGeral.Sefaz_Contigencia(UF) = "AN" Then
                    WS_NFeConsulta.Url = "https://hom.svc.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
                ElseIf mdlGeral.Sefaz_Contigencia(UF) = "RS" Then
                    ' strURL_SVRS was set by the homologation block, so this is the homologation
                    ' address.
                    WS_NFeConsulta.Url = strURL_SVRS
                End If
            End If

            'Seleciona o Ambiente de Produção com Contigência
            If Ambiente = MyEnum.TP_Ambiente.Producao And Contigencia = True Then
                ' Same routing as the homologation contingency block, using the production
                ' services.
                If Serie >= 900 Then
                    WS_NFeConsulta.Url = "https://www.scan.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
                ElseIf mdlGeral.Sefaz_Contigencia(UF) = "AN" Then
                    WS_NFeConsulta.Url = "https://www.svc.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
                ElseIf mdlGeral.Sefaz_Contigencia(UF) = "RS" Then
                    ' strURL_SVRS was set by the production block, so this is the production
                    ' address.
                    WS_NFeConsulta.Url = strURL_SVRS
                End If
            End If


            ' The SOAP header declares layout version 3.10 and the state code. It must be attached
            ' to the proxy before the operation call so that it is sent with the request.
            WS_Cabecalho.versaoDados = "3.10"
            WS_Cabecalho.cUF = UF
            WS_NFeConsulta.nfeCabecMsgValue = WS_Cabecalho
            ' Only the local reference is dropped. The proxy keeps the header object it was given.
            WS_Cabecalho = Nothing

            Dim XmlNfe As New Xml.XmlDocument

            ' Builds the request body. CInt(Ambiente) writes the enum's numeric value into tpAmb,
            ' and Chave is inserted as given.
            XmlNfe.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
                           "<consSitNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""3.10"">" & _
                               "<tpAmb>" & CStr(CInt(Ambiente)) & "</tpAmb>" & _
                                "<xServ>CONSULTAR</xServ>" & _
                               "<chNFe>" & Chave & "</chNFe>" & _
                           "</consSitNFe>")

            ' The certificate is presented as the TLS client certificate of the request.
            WS_NFeConsulta.ClientCertificates.Add(X509Cert)

            'Seleciona o tipo de Webservice (O da 4.0 para os estados informados)
            If UF = MyEnum.C_UF.BA Then
                ' InnerXml keeps only the children of the node the service returns, not the node
                ' itself.
                Retorno = WS_NFeConsulta.nfeConsultaNF(XmlNfe).InnerXml
            ElseIf NewWSConsulta = True Then
                Retorno = WS_NFeConsulta.nfeConsultaNF2(XmlNfe).InnerXml
            Else
                Retorno = WS_NFeConsulta.nfeConsultaNF(XmlNfe).InnerXml
            End If

            ' The returned children each carry the namespace. It is stripped from them and
            ' declared once on a rebuilt retConsSitNFe wrapper, from which they inherit it. For
            ' example, an inner reply of a cStat element with its own xmlns and text 100 becomes a
            ' retConsSitNFe wrapper with the xmlns, containing a plain cStat element with 100.
            Retorno = Retorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            Retorno = "<retConsSitNFe versao=""3.10"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & Retorno

            Retorno = Retorno & "</retConsSitNFe>"

            '****************************************************************************************************************
            'Descrição: Captura evento processado
            PosIni_Evento = InStr(Retorno, "<procEventoNFe Versao=", CompareMethod.Text)
            PosFim_Evento = InStr(Retorno, "</procEventoNFe>", CompareMethod.Text)

            ' InStr is 1-based, and with CompareMethod.Text it ignores case, so the start tag
            ' matches both Versao and versao. Only the first start tag and the first end tag are
            ' used, so with several events only the first is copied. For example, a start at 120
            ' and an end tag at 480 make Mid take 360 characters, positions 120 to 479, and then
            ' the closing tag is appended back.
            If PosIni_Evento > 0 And PosFim_Evento > 0 Then
                Evento_Retorno = Mid(Retorno, PosIni_Evento, PosFim_Evento - PosIni_Evento)
                Evento_Retorno = Evento_Retorno & "</procEventoNFe>"
            Else
                ' No event, or only one of the two tags found, clears the value left by an earlier
                ' call.
                Evento_Retorno = ""
            End If
            '****************************************************************************************************************

            XmlNfe = Nothing
            ' MsgRetorno is set before parsing, so if the reply fails to load or lacks a required
            ' tag, the caller still has the raw reply alongside MsgErro.
            MsgRetorno = Retorno

            Dim xmlRet As New Xml.XmlDocument

            xmlRet.LoadXml(Retorno)
            ' GetElementsByTagName matches the unprefixed name at any depth, in document order.
            ' lista(0) is Nothing when the tag is absent, and reading InnerText then throws,
            ' making the whole call return False.
            Dim lista As Xml.XmlNodeList = xmlRet.GetElementsByTagName("xMotivo")
            Motivo = lista(0).InnerText

            lista = xmlRet.GetElementsByTagName("tpAmb")
            strAmbiente = lista(0).InnerText

            lista = xmlRet.GetElementsByTagName("cStat")
            ' As with the two lines above, the first occurrence in document order is taken. These
            ' three tags are required, unlike the event tags that follow.
            Cstat = lista(0).InnerText

            'Capturar dados do Evento
            ' Event fields are optional. They start empty, and the first missing tag silently ends
            ' this block. Fields read before it get new values, and the rest stay empty. For
            ' example, a reply with an event but no xCorrecao fills the first six fields and leaves
            ' Evento_Correcao empty. A reply with no event fills none of them.
            Evento_cOrgao = "" : Evento_DataHora = "" : Evento_Tipo = "" : Evento_Sequencial = "" : Evento_Versao = "" : Evento_Descricao = "" : Evento_Correcao = ""
            ' The inner Catch keeps a missing optional tag from reaching the outer Catch, which
            ' would turn an otherwise valid reply into a failure.
            Try
                lista = xmlRet.GetElementsByTagName("cOrgao")
                Evento_cOrgao = lista(0).InnerText

                lista = xmlRet.GetElementsByTagName("dhEvento")
                Evento_DataHora = lista(0).InnerText

                lista = xmlRet.GetElementsByTagName("tpEvento")
                Evento_Tipo = lista(0).InnerText

                lista = xmlRet.GetElementsByTagName("nSeqEvento")
                Evento_Sequencial = lista(0).InnerText

                lista = xmlRet.GetElementsByTagName("verEvento")
                Evento_Versao = lista(0).InnerText

                lista = xmlRet.GetElementsByTagName("descEvento")
                Evento_Descricao = lista(0).InnerText

                lista = xmlRet.GetElementsByTagName("xCorrecao")
                Evento_Correcao = lista(0).InnerText

            Catch ex As Exception

            End Try

            ' Reached only after the three required tags were read. The event fields may still be
            ' partly or wholly empty.
            Return True

        Catch ex As Exception
            ' Assigning the function name sets the value returned when execution reaches End
            ' Function. MsgErro receives only the exception message.
            Consulta = False
            MsgErro = ex.Message

        End Try

    End Function

End Class
