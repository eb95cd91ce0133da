' Asks a state web service for the status of an NFC-e by its access key and keeps the reply's
' fields in string properties that the caller reads afterwards. Consulta picks a SOAP proxy by UF,
' loads a signing certificate from a file (A1) or from the Windows user store (A3), and sets the
' endpoint from UF, environment and the contingency flag. It then sends a consSitNFe request and
' rewraps the reply. Status, reason, environment and any event fields are read from it into the
' private fields behind the properties. Values stay until the next call overwrites them, and
' MsgErro is written only on a failure path.
Imports System.Security.Cryptography.X509Certificates


<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class  WS_Consulta_NFCe
    Implements IConsultaNFCe

    ''' <summary>
    ''' Filled from the reply's cStat by Consulta, or by the setter.
    ''' </summary>
    Private mvarCstat As String
    ''' <summary>
    ''' Holds the whole reply after it is rewrapped in a retConsSitNFe root, so callers can parse or
    ''' store it.
    ''' </summary>
    Private mvarMsgRetorno As String
    ''' <summary>
    ''' Takes the tpAmb read back from the reply, not the Ambiente argument passed to Consulta.
    ''' </summary>
    Private mvarAmbiente As String
    ''' <summary>
    ''' Set only when Consulta fails, to a fixed text or to the caught exception's message.
    ''' </summary>
    Private mvarMsgErro As String
    Private mvarMotivo As String

    '****evento de cancelamento******
    Private mvarEvento_Retorno As String
    ''' <summary>
    ''' These event fields are filled from the first matching tag in the reply, and Consulta resets
    ''' most of them before reading.
    ''' </summary>
    Private mvarEvento_cOrgao As String
    Private mvarEvento_DataHora As String
    Private mvarEvento_Tipo As String
    Private mvarEvento_Sequencial As String
    Private mvarEvento_Descricao As String
    Private mvarEvento_Correcao As String
    Private mvarEvento_nAutorizacao As String
    Private mvarEvento_Versao As String
    '*********************************

    Public Property Evento_Versao() As String Implements IConsultaNFCe.Evento_Versao
        Get
            Evento_Versao = mvarEvento_Versao
        End Get
        Set(ByVal Value As String)
            mvarEvento_Versao = Value
        End Set
    End Property


    Public Property Evento_NAutorizacao() As String Implements IConsultaNFCe.Evento_NAutorizacao
        Get
            Evento_NAutorizacao = mvarEvento_nAutorizacao
        End Get
        Set(ByVal Value As String)
            mvarEvento_nAutorizacao = Value
        End Set
    End Property

    Public Property Evento_Correcao() As String Implements IConsultaNFCe.Evento_Correcao
        Get
            Evento_Correcao = mvarEvento_Correcao
        End Get
        Set(ByVal Value As String)
            mvarEvento_Correcao = Value
        End Set
    End Property
    Public Property Evento_Descricao() As String Implements IConsultaNFCe.Evento_Descricao
        Get
            Evento_Descricao = mvarEvento_Descricao
        End Get
        Set(ByVal Value As String)
            mvarEvento_Descricao = Value
        End Set
    End Property


    Public Property Evento_Sequencial() As String Implements IConsultaNFCe.Evento_Sequencial
        Get
            Evento_Sequencial = mvarEvento_Sequencial
        End Get
        Set(ByVal Value As String)
            mvarEvento_Sequencial = Value
        End Set
    End Property

    Public Property Evento_Tipo() As String Implements IConsultaNFCe.Evento_Tipo
        Get
            Evento_Tipo = mvarEvento_Tipo
        End Get
        Set(ByVal Value As String)
            mvarEvento_Tipo = Value
        End Set
    End Property
    Public Property Evento_DataHora() As String Implements IConsultaNFCe.Evento_DataHora
        Get
            Evento_DataHora = mvarEvento_DataHora
        End Get
        Set(ByVal Value As String)
            mvarEvento_DataHora = Value
        End Set
    End Property
    Public Property Evento_cOrgao() As String Implements IConsultaNFCe.Evento_cOrgao
        Get
            Evento_cOrgao = mvarEvento_cOrgao
        End Get
        Set(ByVal Value As String)
            mvarEvento_cOrgao = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the raw procEventoNFe fragment cut from the reply, or an empty string when the reply
    ''' has none.
    ''' </summary>
    Public Property Evento_Retorno() As String Implements IConsultaNFCe.Evento_Retorno
        Get
            Evento_Retorno = mvarEvento_Retorno
        End Get
        Set(ByVal Value As String)
            mvarEvento_Retorno = Value
        End Set
    End Property

    Public Property Motivo() As String Implements IConsultaNFCe.Motivo
        Get
            Motivo = mvarMotivo
        End Get
        Set(ByVal Value As String)
            mvarMotivo = Value
        End Set
    End Property

    Public Property MsgErro() As String Implements IConsultaNFCe.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal Value As String)
            mvarMsgErro = Value
        End Set
    End Property
    ''' <summary>
    ''' Reflects the environment the service reports in its reply.
    ''' </summary>
    Public Property strAmbiente() As String Implements IConsultaNFCe.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal Value As String)
            mvarAmbiente = Value
        End Set
    End Property

    ''' <summary>
    ''' Valid for the last call that got as far as the rewrap, including a call that later failed
    ''' while parsing.
    ''' </summary>
    Public Property MsgRetorno() As String Implements IConsultaNFCe.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal Value As String)
            mvarMsgRetorno = Value
        End Set
    End Property

    Public Property Cstat() As String Implements IConsultaNFCe.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal Value As String)
            mvarCstat = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns True once the reply is parsed and the properties are set. It returns False when the
    ''' A1 file is missing, no A3 certificate is chosen or found, or any exception occurs, and each
    ''' of these cases sets MsgErro.
    ''' </summary>
    Public Function Consulta(ByVal UF As MyEnum.C_UF, ByVal Chave As String, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean) As Boolean Implements IConsultaNFCe.Consulta

        Dim RetornoWS As String = ""
        Dim posIni As Integer
        Dim posFin As Integer
        ' Declared as Object so both proxy types can be used through late binding, with Url,
        ' nfeCabecMsgValue and the call methods resolved at run time.
        Dim objWs As Object
        Dim objCab As Object
        Dim objCert As X509Certificate2
        Dim XmlRet As Xml.XmlDocument
        Dim XmlEnvio As Xml.XmlDocument
        Dim UsaConsultaNF2 As Boolean
        Dim URLPortal As String = ""


        Try

            ' UsaConsultaNF2 picks the proxy method at the call below: True calls nfeConsultaNF2 on
            ' NfeConsulta2, False calls nfeConsultaNF on
            ' NfeConsulta3. Only PR uses the NfeConsulta3 proxy.
            Select Case UF
                Case MyEnum.C_UF.PR
                    objWs = New NFeConsulta3.NfeConsulta3
                    objCab = New NFeConsulta3.nfeCabecMsg
                    UsaConsultaNF2 = False
                Case Else
                    objWs = New NFeConsulta2.NfeConsulta2
                    objCab = New NFeConsulta2.nfeCabecMsg
                    UsaConsultaNF2 = True
            End Select

            ' Starts empty, and stays empty if TpCertificado is neither A1 nor A3. That empty
            ' certificate is what gets added to the client certificates later.
            objCert = New X509Certificate2

            'Abre Certificado Digital
            If TpCertificado = TipoCertificado.A1 Then
                ' File.Exists returns False for a missing path and for an empty or null path, so
                ' both end here.
                If Not System.IO.File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If
                ' A wrong password makes this constructor throw, and the outer Catch turns that
                ' into False with the exception text in MsgErro.
                objCert = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                objCert = New X509Certificate2

                'Abre Store do Windows
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                ' OpenExistingOnly makes Open fail rather than create the store if it does not
                ' exist.
                store.Open(OpenFlags.OpenExistingOnly)

                'Lista todos os Certificados com Chave Privada
                Dim objCertificados As X509Certificate2Collection = store.Certificates
                Dim objCertsValidos As X509Certificate2Collection
                Dim objCertsAssinatura As X509Certificate2Collection
                Dim objCertsEscolhidos As X509Certificate2Collection

                'Filtra Certificados A3 para uso somente de Assinatura
                objCertsValidos = objCertificados.Find(X509FindType.FindByTimeValid, Date.Now, False)
                objCertsAssinatura = objCertsValidos.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                ' An empty name opens the selection dialog. Otherwise the name must match a
                ' certificate's subject distinguished name among the filtered ones.
                If NomeCertificado_A3 = "" Then
                    'Abre Tela para Selecionar o Certificado
                    objCertsEscolhidos = X509Certificate2UI.SelectFromCollection(objCertsAssinatura, "Certificado(s) Digital(is) disponível(is)",
                                                                             "Selecione o Certificado Digital para uso no Mycommerce" & vbCrLf &
                                                                             "                                                                                Exemplo Sistemas (00) 5555-0100", X509SelectionFlag.SingleSelection)
                    ' Cancelling the dialog, or choosing nothing, yields an empty collection and
                    ' ends the call with False.
                    If objCertsEscolhidos.Count = 0 Then
                        objCert.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    Else
                        objCert = objCertsEscolhidos.Item(0)
                    End If
                Else
                    'Pesquisa Certificado no Repositório do Windows
                    objCertsEscolhidos = objCertsAssinatura.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If objCertsEscolhidos.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf &
                                    "**//" & vbCrLf &
                                     NomeCertificado_A3 & vbCrLf &
                                     "**//" & vbCrLf &
                                    "É Inválido"
                        objCert.Reset()
                        Return False
                    Else
                        objCert = objCertsEscolhidos.Item(0)
                    End If
                    store.Close()
                End If

            End If

            ' Each If tests UF on its own and at most one matches. A UF not listed keeps whatever
            ' Url the proxy object was created with.
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                If UF = MyEnum.C_UF.AM Then objWs.Url = "https://nfce.sefaz.am.gov.br/nfce-services/services/NfeConsulta2"
                If UF = MyEnum.C_UF.CE Then objWs.Url = ""
                If UF = MyEnum.C_UF.GO Then objWs.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeConsulta2?wsdl"
                If UF = MyEnum.C_UF.MG Then objWs.Url = ""
                If UF = MyEnum.C_UF.MS Then objWs.Url = "https://nfce.fazenda.ms.gov.br/producao/services2/NfeConsulta2"
                If UF = MyEnum.C_UF.MT Then objWs.Url = "https://nfce.sefaz.mt.gov.br/nfcews/services/NfeConsulta2?wsdl"
                If UF = MyEnum.C_UF.PR Then objWs.Url = "https://nfce.fazenda.pr.gov.br/nfce/NFeConsulta3?wsdl"
                If UF = MyEnum.C_UF.RS Then objWs.Url = "https://nfce.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = MyEnum.C_UF.SP Then objWs.Url = "https://nfce.fazenda.sp.gov.br/ws/nfeconsulta2.asmx "

                ' The states below share one portal address, and the same pattern repeats for
                ' homologation.
                URLPortal = "https://nfce.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = MyEnum.C_UF.AC_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.AL_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.AP_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.BA Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.DF_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.ES Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.MA_SVAN Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.PA Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.PB_SVRS Then objWs.Url = URLPortal
                ' Late binding resolves member names without regard to case, so url and Url reach
                ' the same proxy property.
                If UF = MyEnum.C_UF.PE Then objWs.url = URLPortal 'ESTADO COM u MINÚSCULO
                If UF = MyEnum.C_UF.PI_SRVS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.RJ_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.RN_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.RO_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.RR_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.SC_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.SE_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.TO_SVRS Then objWs.Url = URLPortal
            End If
            '**************************************************************************

            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                If UF = MyEnum.C_UF.AM Then objWs.Url = "https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeConsulta2"
                If UF = MyEnum.C_UF.CE Then objWs.Url = ""
                If UF = MyEnum.C_UF.GO Then objWs.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeConsulta2?wsdl"
                If UF = MyEnum.C_UF.MG Then objWs.Url = ""
                If UF = MyEnum.C_UF.MS Then objWs.Url = "https://homologacao.nfce.fazenda.ms.gov.br/homologacao/services2/NfeConsulta2"
                If UF = MyEnum.C_UF.MT Then objWs.Url = "https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeConsulta2?wsdl"
                If UF = MyEnum.C_UF.PR Then objWs.Url = "https://homologacao.nfce.fazenda.pr.gov.br/nfce/NFeConsulta3?wsdl"
                If UF = MyEnum.C_UF.RS Then objWs.Url = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = MyEnum.C_UF.SP Then objWs.Url = "https://homologacao.nfce.fazenda.sp.gov.br/ws/nfeconsulta2.asmx"


                ' Homologation counterpart of the shared portal address used for the states below.
                URLPortal = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeConsulta/NfeConsulta2.asmx"
                If UF = MyEnum.C_UF.AC_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.AL_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.AP_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.BA Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.DF_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.ES Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.MA_SVAN Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.PA Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.PB_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.PE Then objWs.url = URLPortal
                If UF = MyEnum.C_UF.PI_SRVS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.RJ_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.RN_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.RO_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.RR_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.SC_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.SE_SVRS Then objWs.Url = URLPortal
                If UF = MyEnum.C_UF.TO_SVRS Then objWs.Url = URLPortal

            End If
            '**************************************************************************

            If Ambiente = MyEnum.TP_Ambiente.Homologacao And Contigencia = True Then
                objWs.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeConsulta2/NfeConsulta2.asmx"
            End If

            If Ambiente = MyEnum.TP_Ambiente.Producao And Contigencia = True Then
                objWs.Url = "https://www.scan.fazenda.gov.br/NfeConsulta2/NfeConsulta2.asmx"
            End If


            ' The header version matches the versao attribute written into the request body below.
            objCab.versaoDados = "3.10"
            objCab.cUF = UF
            objWs.nfeCabecMsgValue = objCab
            ' Only drops the local reference; the proxy still holds the header it was given.
            objCab = Nothing

            'Monta o XML para Envio
            XmlEnvio = New Xml.XmlDocument
            ' Concatenating the enum with & writes its underlying number; for example, a value of
            ' 2 gives <tpAmb>2</tpAmb>. Chave is inserted unescaped, so a key containing < or &
            ' makes LoadXml throw, and the outer Catch returns False.
            XmlEnvio.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" ?>" &
                             "<consSitNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""3.10"">" &
                             "<tpAmb>" & Ambiente & "</tpAmb>" &
                             "<xServ>CONSULTAR</xServ>" &
                             "<chNFe>" & Chave & "</chNFe>" &
                             "</consSitNFe>")
            ' Presents the certificate for client authentication on the HTTPS connection.
            objWs.ClientCertificates.Add(objCert)
            If UsaConsultaNF2 Then
                ' InnerXml returns the returned node's children without the node's own tag, which
                ' is why the text is rewrapped below.
                RetornoWS = objWs.nfeConsultaNF2(XmlEnvio).InnerXml

            Else
                RetornoWS = objWs.nfeConsultaNF(XmlEnvio).InnerXml

            End If      'If UsaConsultaNF2 then 


            'tratamento string retorno msg
            RetornoWS = RetornoWS.Replace(" xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34), "")
            ' Each child in the InnerXml repeats the namespace declaration. After the Replace
            ' strips it, the children sit under one retConsSitNFe root that declares it once, so
            ' <cStat xmlns="…">100</cStat> becomes <retConsSitNFe
            ' …><cStat>100</cStat></retConsSitNFe> and still lies in the namespace.
            RetornoWS = "<retConsSitNFe versao=" & Chr(34) & "3.10" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">" & RetornoWS
            RetornoWS = RetornoWS & "</retConsSitNFe>"

            '**** bloco apenas para retorno xml e tratamento string evento ***
            posIni = InStr(RetornoWS, "<procEventoNFe Versao=", CompareMethod.Text)
            posFin = InStr(RetornoWS, "</procEventoNFe>", CompareMethod.Text)
            If posIni > 0 And posFin > 0 Then
                ' Mid takes posFin − posIni characters from posIni, which stops just before the
                ' closing tag. For example, posIni 10 and posFin 50 copy positions 10 to 49, and
                ' the closing tag is then appended.
                Evento_Retorno = Mid(RetornoWS, posIni, posFin - posIni)
                Evento_Retorno = Evento_Retorno & "</procEventoNFe>"
            Else
                Evento_Retorno = ""
            End If
            XmlEnvio = Nothing
            '***************************************************************************

            MsgRetorno = RetornoWS

            'Carrega String de retorno e monta vetor de retorno
            XmlRet = New Xml.XmlDocument
            ' With no resolver, LoadXml does not fetch external DTDs or entities referenced by the
            ' reply.
            XmlRet.XmlResolver = Nothing
            XmlRet.LoadXml(RetornoWS)

            ' GetElementsByTagName returns matches in document order and Item(0) takes the first.
            ' A missing tag yields Nothing, and reading InnerText then throws into the outer
            ' Catch.
            Dim List As Xml.XmlNodeList = XmlRet.GetElementsByTagName("xMotivo")
            Motivo = List.Item(0).InnerText
            List = XmlRet.GetElementsByTagName("tpAmb")
            strAmbiente = List.Item(0).InnerText
            List = XmlRet.GetElementsByTagName("cStat")
            Cstat = List.Item(0).InnerText

            'tratamento de retorno de cancelamento
            ' The event fields start empty, so a reply without an event, or without one of its
            ' tags, leaves none of an earlier call's values.
            Evento_cOrgao = "" : Evento_DataHora = "" : Evento_Tipo = "" : Evento_Sequencial = "" : Evento_Versao = "" : Evento_Descricao = "" : Evento_Correcao = ""
            ' The tags are read in order, and the first missing one throws and skips the rest.
            ' Later fields stay empty, and the exception is swallowed so a reply without an event
            ' still succeeds.
            Try
                List = XmlRet.GetElementsByTagName("cOrgao")
                Evento_cOrgao = List.Item(0).InnerText
                List = XmlRet.GetElementsByTagName("dhEvento")
                Evento_DataHora = List.Item(0).InnerText
                List = XmlRet.GetElementsByTagName("tpEvento")
                Evento_Tipo = List.Item(0).InnerText
                List = XmlRet.GetElementsByTagName("nSeqEvento")
                Evento_Sequencial = List.Item(0).InnerText

                List = XmlRet.GetElementsByTagName("verEvento")
                Evento_Versao = List.Item(0).InnerText
                List = XmlRet.GetElementsByTagName("descEvento")
                Evento_Descricao = List.Item(0).InnerText
                List = XmlRet.GetElementsByTagName("xCorrecao")
                Evento_Correcao = List.Item(0).InnerText
            Catch ex As Exception
            End Try
            ' Reached only after cStat, xMotivo and tpAmb were all found.
            Return True

        Catch ex As Exception
            ' Assigning the function name sets the return value. Execution then falls to End
            ' Function, and fields written before the failure keep their new values.
            Consulta = False
            MsgErro = ex.Message
        End Try

    End Function

End Class
