' Asks a tax authority web service for the processing result of a previously submitted invoice
' batch, identified by its receipt number, and publishes the outcome through four string
' properties. Consulta checks the receipt and loads a client certificate from a file or from the
' current user's store. It then picks the endpoint from the state and environment, with
' contingency overriding that choice, sends a consReciNFe request and parses the reply. After a
' True result callers read MsgRetorno, strAmbiente and Cstat; after False they read MsgErro. The
' properties keep their values between calls, so a failed call leaves the values from an earlier
' success in place.
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml

''' <summary>
''' ClassInterfaceType.None stops COM from generating a class interface, so COM clients reach this
''' object only through the interface it implements.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WS_NfeConsulta_Lote2G
    Implements NFe_GalbeVan.INfeConsultaLote2
    ''' <summary>
    ''' Backs Cstat; Consulta fills it with the text of the first cStat element in the reply.
    ''' </summary>
    Dim mvarCstat As String
    ''' <summary>
    ''' Backs MsgRetorno; holds the whole reply, rewrapped into one root element, as text.
    ''' </summary>
    Dim mvarMsgRetorno As String
    ''' <summary>
    ''' Backs strAmbiente; it holds the tpAmb text echoed in the reply, not the environment value
    ''' the caller passed.
    ''' </summary>
    Dim mvarAmbiente As String
    ''' <summary>
    ''' Backs MsgErro; Consulta never clears it, so after a successful call it may still hold the
    ''' message from an earlier failure.
    ''' </summary>
    Dim mvarMsgErro As String

    Property MsgErro() As String Implements NFe_GalbeVan.INfeConsultaLote2.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal Value As String)
            mvarMsgErro = Value
        End Set
    End Property
    ''' <summary>
    ''' Public setter, but each successful Consulta overwrites it with the tpAmb value from the
    ''' reply.
    ''' </summary>
    Property strAmbiente() As String Implements NFe_GalbeVan.INfeConsultaLote2.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal Value As String)
            mvarAmbiente = Value
        End Set
    End Property
    Property MsgRetorno() As String Implements NFe_GalbeVan.INfeConsultaLote2.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal Value As String)
            mvarMsgRetorno = Value
        End Set
    End Property
    ''' <summary>
    ''' Read after a True result; a False result leaves the previous value untouched.
    ''' </summary>
    Property Cstat() As String Implements NFe_GalbeVan.INfeConsultaLote2.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal Value As String)
            mvarCstat = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns True only when the reply arrived, parsed as XML and contained both tpAmb and cStat.
    ''' Every exception raised inside, including ones from Err.Raise, is turned into False, and the
    ''' exception message goes into MsgErro. Some certificate failures return False early without
    ''' throwing. NomeCertificado_A3 is matched against the subject distinguished name; an empty
    ''' value opens a selection dialog instead.
    ''' </summary>
    Public Function Consulta(ByVal UF As NFe_GalbeVan.MyEnum.C_UF, ByVal NRecibo As String, ByVal Ambiente As NFe_GalbeVan.MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean) As Boolean Implements NFe_GalbeVan.INfeConsultaLote2.Consulta
        Dim Retorno_WEBService As String
        ' The SOAP proxy's Url, header and client certificates are all set below before the single
        ' call.
        Dim Servico As New NFeRetRecepcao2.NfeRetRecepcao2

        Try
            ' The receipt must be exactly 15 characters long; its content is not checked here.
            ' Err.Raise throws, so the Catch returns False with this description in MsgErro. A
            ' Nothing receipt throws a NullReferenceException and ends the same way.
            If NRecibo.Length <> 15 Then
                Err.Raise("001", "Lote", "Número do Lote é Inválido")
            End If

            ' Starts as an empty certificate. If TpCertificado is neither A1 nor A3, this empty
            ' object is the one attached to the request.
            Dim X509_NFe As New X509Certificate2
            If TpCertificado = NFe_GalbeVan.TipoCertificado.A1 Then


                ' A missing file returns early instead of throwing, so MsgErro can carry the path
                ' that was tried.
                If Not System.IO.File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If


                ' Loads the certificate file with its password. A wrong password or an unreadable
                ' file throws, and the Catch reports it as False.
                X509_NFe = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = NFe_GalbeVan.TipoCertificado.A3 Then

                X509_NFe = New X509Certificate2
                ' Opens the current user's personal store. OpenExistingOnly makes Open fail
                ' instead of creating the store when it is absent.
                Dim st As New X509Store("MY", StoreLocation.CurrentUser)
                st.Open(OpenFlags.OpenExistingOnly)
                Dim Certificados As X509Certificate2Collection = st.Certificates
                ' Keeps only certificates valid at the current time, then only those that allow
                ' digital signature. validOnly is False, so the chain is not verified.
                Certificados = Certificados.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                Dim CertificadosAssinatura As X509Certificate2Collection = Certificados.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                ' An empty name shows an interactive single-selection dialog, which needs a user
                ' session able to show UI.
                If NomeCertificado_A3 = "" Then
                    Dim Escolhidos As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(CertificadosAssinatura, "Certificado(s) Digital(is) disponível(is)", _
                                                                                                            "Selecione o Certificado Digital para uso no Mycommerce" & vbCrLf & _
                                                                                                            "                                                                                Northwind Sistemas (00) 5555-0100", _
                                                                                                            X509SelectionFlag.SingleSelection)
                    ' Cancelling or choosing nothing yields an empty collection, which is reported
                    ' as an error.
                    If Escolhidos.Count = 0 Then
                        X509_NFe.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    End If
                    X509_NFe = Escolhidos.Item(0)
                Else
                    Dim objCertificados As X509Certificate2Collection
                    ' Filters the signing certificates by full subject distinguished name; if
                    ' several match, the first one is used.
                    objCertificados = CertificadosAssinatura.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)

                    If objCertificados.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        X509_NFe.Reset()
                        Return False
                    End If

                    X509_NFe = objCertificados.Item(0)

                    st.Close()
                End If


            End If

            ' Each state is compared in turn, so at most one assignment applies. A state missing
            ' from this list, or an environment value other than the two handled, leaves Url at
            ' the proxy's default. Several states share the same virtual-authority endpoint.
            If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao Then 'Producao
                If UF = NFe_GalbeVan.MyEnum.C_UF.AC_SVRS Then
                    Servico.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.AM Then
                    Servico.Url = "https://nfe.sefaz.am.gov.br/services2/services/NfeRetRecepcao2"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.BA Then
                    Servico.Url = "https://nfe.sefaz.ba.gov.br/webservices/nfenw/NfeRetRecepcao2.asmx"

                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.CE Then
                    Servico.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/NfeRetRecepcao2"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.DF_SVRS Then
                    Servico.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.ES Then
                    Servico.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.GO Then
                    Servico.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeRetRecepcao2?wsdl"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.MG Then
                    Servico.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/NfeRetRecepcao2"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.MS Then
                    Servico.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/NfeRetRecepcao2"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.MT Then
                    Servico.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeRetRecepcao2"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.PR Then
                    Servico.Url = "https://nfe2.fazenda.pr.gov.br/nfe/NFeRetRecepcao2"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.PB_SVRS Then
                    Servico.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.PE Then
                    Servico.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeRetRecepcao2"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.RS Then
                    Servico.Url = "https://nfe.sefaz.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.SC_SVRS Then
                    Servico.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.SE_SVRS Then
                    Servico.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.RJ_SVRS Then
                    Servico.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.RO_SVRS Then
                    Servico.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.TO_SVRS Then
                    Servico.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.SP Then
                    Servico.Url = "https://nfe.fazenda.sp.gov.br/nfeweb/services/nferetrecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.RN_SVRS Then 'Novo
                    Servico.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeRetRecepcao2/NFeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.PA Then
                    Servico.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeRetRecepcao2/NFeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.MA_SVAN Then
                    Servico.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeRetRecepcao2/NFeRetRecepcao2.asmx"
                End If
            End If

            ' Same state list as production, pointing at the test-environment hosts.
            If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao Then
                If UF = NFe_GalbeVan.MyEnum.C_UF.AC_SVRS Then
                    Servico.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.AM Then
                    Servico.Url = "https://homnfe.sefaz.am.gov.br/services2/services/NfeRetRecepcao2"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.BA Then
                    Servico.Url = "https://hnfe.sefaz.ba.gov.br/webservices/nfenw/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.CE Then
                    Servico.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeRetRecepcao2"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.DF_SVRS Then
                    Servico.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.ES Then
                    Servico.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.GO Then
                    Servico.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeRetRecepcao2?wsdl"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.MG Then
                    Servico.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeRetRecepcao2"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.MS Then
                    Servico.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeRetRecepcao2"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.MT Then
                    Servico.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeRetRecepcao2?wsdl"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.PR Then
                    Servico.Url = "https://homologacao.nfe2.fazenda.pr.gov.br/nfe/NFeRetRecepcao2?wsdl"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.PB_SVRS Then
                    Servico.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.PE Then
                    Servico.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeRetRecepcao2"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.RS Then
                    Servico.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.SC_SVRS Then
                    Servico.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.SE_SVRS Then
                    Servico.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.RJ_SVRS Then
                    Servico.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.RO_SVRS Then
                    Servico.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.TO_SVRS Then
                    Servico.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.SP Then
                    Servico.Url = "https://homologacao.nfe.fazenda.sp.gov.br/nfeweb/services/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.RN_SVRS Then
                    Servico.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeRetRecepcao2/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.PA Then
                    Servico.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeRetRecepcao2/NfeRetRecepcao2.asmx"
                End If
                If UF = NFe_GalbeVan.MyEnum.C_UF.MA_SVAN Then
                    Servico.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeRetRecepcao2/NfeRetRecepcao2.asmx"
                End If
            End If

            ' Runs after normal endpoint selection, so contingency always overrides it. A default
            ' contingency URL is set first; a result of "AN" or "RS" from Sefaz_Contigencia(UF)
            ' replaces it, and any other result keeps the default.
            If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Homologacao And Contigencia = True Then 'Verifica a Contigêcia - Homologação
                Servico.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeRetRecepcao2/NfeRetRecepcao2.asmx" '//RO/AC/AL/AP/DF/ES/PB/RR/SE/TO
                If Sefaz_Contigencia(UF) = "AN" Then
                    Servico.Url = "https://hom.svc.fazenda.gov.br/NfeRetRecepcao2/NfeRetRecepcao2.asmx" 'Sefaz Virtua Ambiente Nacional - Homologação  //AM/Ba/CE/GO/MA/MG/MS/MT/PA/PE/PI/RJ/RN/RS/SC/SE/SP
                ElseIf Sefaz_Contigencia(UF) = "RS" Then
                    Servico.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx"   'Sefaz Virtual Rio Grande do - Homologação
                End If
            End If

            ' Same override pattern for production: default contingency endpoint first, then the
            ' "AN" or "RS" result chooses another one.
            If Ambiente = NFe_GalbeVan.MyEnum.TP_Ambiente.Producao And Contigencia = True Then 'Verifica a Contigêcia - Producao
                Servico.Url = "https://www.scan.fazenda.gov.br/NfeRetRecepcao2/NfeRetRecepcao2.asmx" '//RO/AC/AL/AP/DF/ES/PB/RR/SE/TO
                If Sefaz_Contigencia(UF) = "AN" Then
                    Servico.Url = "https://www.svc.fazenda.gov.br/NfeRetRecepcao2/NfeRetRecepcao2.asmx" 'Sefaz Virtua Ambiente Nacional - Produção  //AM/Ba/CE/GO/MA/MG/MS/MT/PA/PE/PI/RJ/RN/RS/SC/SE/SP
                ElseIf Sefaz_Contigencia(UF) = "RS" Then
                    Servico.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeRetRecepcao/NfeRetRecepcao2.asmx" 'Sefaz Virtual Rio Grande do - Produção
                End If

            End If

            ' The header's data version must match the versao attribute in the request body.
            Dim Cabecalho As New NFeRetRecepcao2.nfeCabecMsg
            Cabecalho.versaoDados = "2.00"
            ' Sends the enum's underlying integer as the state code, so the C_UF values double as
            ' the codes the service receives.
            Cabecalho.cUF = CInt(UF)
            Servico.nfeCabecMsgValue = Cabecalho
            Cabecalho = Nothing


            Dim Dados_XML As New System.Xml.XmlDocument
            ' Built by string concatenation. CStr on the enum gives its underlying number, so
            ' tpAmb carries the numeric environment value. NRecibo is inserted without escaping,
            ' so characters such as < make LoadXml throw, which ends as False.
            Dados_XML.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
                                "<consReciNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""2.00"">" & _
                                "<tpAmb>" & CStr(Ambiente) & "</tpAmb>" & _
                                "<nRec>" & NRecibo & "</nRec>" & _
                                "</consReciNFe>")

            ' Adds the chosen certificate to the proxy's client certificates so it can be
            ' presented for TLS client authentication on the call below.
            Servico.ClientCertificates.Add(X509_NFe)
            ' InnerXml yields the children of the returned node without the node itself, which is
            ' why a root is added back below.
            Retorno_WEBService = Servico.nfeRetRecepcao2(Dados_XML).InnerXml


            ' Removes the repeated default namespace declaration from the children. The wrapper
            ' below then declares it once, so the element names stay in the same namespace and the
            ' text forms a single well-formed document.
            Retorno_WEBService = Retorno_WEBService.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            Retorno_WEBService = "<retConsReciNFe versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & Retorno_WEBService
            Retorno_WEBService &= "</retConsReciNFe>"


            ' Stored before parsing, so MsgRetorno keeps the raw reply even if the checks below
            ' fail.
            MsgRetorno = Retorno_WEBService
            Dados_XML = Nothing


            'Retorno do Lote
            Dim Retorno_XML As New System.Xml.XmlDocument
            Retorno_XML.LoadXml(Retorno_WEBService)

            Dim Retorno As XmlNodeList
            ' GetElementsByTagName searches the whole tree by name. If tpAmb is absent, Item(0) is
            ' Nothing, .InnerText throws, and the result is False.
            Retorno = Retorno_XML.GetElementsByTagName("tpAmb")
            strAmbiente = Retorno.Item(0).InnerText

            ' Only the first cStat in document order is used; any later cStat elements in the
            ' reply are ignored.
            Retorno = Retorno_XML.GetElementsByTagName("cStat")
            Cstat = Retorno.Item(0).InnerText

            ' Reached only after both values have been read, so True guarantees strAmbiente and
            ' Cstat came from this reply.
            Consulta = True
        Catch ex As Exception
            ' Covers certificate, network, SOAP fault and XML parsing failures alike; Cstat,
            ' strAmbiente and possibly MsgRetorno keep their earlier values.
            Consulta = False
            MsgErro = ex.Message
        End Try
    End Function

End Class
