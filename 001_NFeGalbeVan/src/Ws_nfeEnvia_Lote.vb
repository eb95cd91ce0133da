' Sends an electronic invoice (NF-e) lot file to a state tax authority's lot-reception web service
' and stores the reply for the caller. EnviaLote loads the lot XML and reads the issuer CNPJ from
' it. It checks the release code against that CNPJ, then loads an A1 certificate from a file or
' picks an A3 certificate from the user's store. It chooses the endpoint from UF, environment and
' contingency, sends the lot, and copies cStat, xMotivo and nRec from the response into the
' properties. Every failure is reported as False, with the reason left in MsgErro.
Imports System.Xml

''' <summary>
''' With ClassInterfaceType.None, COM clients see only the INfeEnvia interface and get no
''' automatically generated class interface.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class Ws_nfeEnvia_Lote
    Implements INfeEnvia

    ''' <summary>
    ''' The SOAP header and body strings are overwritten on each EnviaLote call, so they only hold
    ''' data from the most recent send.
    ''' </summary>
    Private nfeCabecMsg As String = ""
    Private nfeDadosMsg As String = ""


    ''' <summary>
    ''' These backing fields are the state that EnviaLote leaves for the caller. None of them is
    ''' cleared at the start of a call, so MsgErro from an earlier failure is still there after a
    ''' later success.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarNRecibo As String
    Private mvarMsgErro As String


    ''' <summary>
    ''' The receipt number from the last accepted response, which is needed to query the lot's
    ''' processing result later.
    ''' </summary>
    Public Property Nrecibo As String Implements INfeEnvia.Nrecibo
        Get
            Nrecibo = mvarNRecibo
        End Get
        Set(value As String)
            mvarNRecibo = value
        End Set
    End Property

    Public Property strAmbiente As String Implements INfeEnvia.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(value As String)
            mvarAmbiente = value
        End Set
    End Property

    ''' <summary>
    ''' The xMotivo text from the response. The catch block also appends it to MsgErro.
    ''' </summary>
    Public Property MsgRetorno As String Implements INfeEnvia.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Public Property MsgErro As String Implements INfeEnvia.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(value As String)
            mvarMsgErro = value
        End Set
    End Property

    ''' <summary>
    ''' The cStat status code from the response. EnviaLote returns True whenever the response has
    ''' the expected tags, so the caller must check this value to learn whether the authority
    ''' accepted the lot.
    ''' </summary>
    Public Property Cstat As String Implements INfeEnvia.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(value As String)
            mvarCstat = value
        End Set
    End Property


    ''' <summary>
    ''' Returns True only when the lot was sent and the response held cStat, xMotivo and nRec. Every
    ''' validation failure and every exception returns False with MsgErro set. The strAmbiente
    ''' property is not read or written here.
    ''' </summary>
    Public Function EnviaLote(UF As MyEnum.C_UF, Ambiente As MyEnum.TP_Ambiente, TpCertificado As TipoCertificado, Certificado_A1 As String, SenhaCertificado_A1 As String, NomeCertificado_A3 As String, ArquivoLote As String, Contigencia As Boolean, IDLiberacao As String) As Boolean Implements INfeEnvia.EnviaLote

        Dim retorno As String = ""
        ' The proxy is created outside the Try, so only the work after this point is covered by
        ' the error handler.
        Dim oNFE As New NFe_GalbeVan.NFeRecepcao.NfeRecepcao
        Try


            Dim CNPJ_x As String
            Dim xmlLote As XmlTextReader = New XmlTextReader(ArquivoLote)
            ' Setting the resolver to Nothing stops the reader from fetching external DTDs or
            ' entities that the lot file references while it is parsed.
            xmlLote.XmlResolver = Nothing
            Dim docNFE As XmlDocument = New XmlDocument()
            docNFE.Load(xmlLote)
            xmlLote.Close()

            Dim mLinha As String
            Dim strEmit As String
            mLinha = docNFE.InnerXml
            ' InStr is 1-based, and it returns 0 when "<emit>" is absent. Mid then gets start 0
            ' and throws, and the catch block turns that into a False result. The 40-character
            ' window has to reach past the 14 CNPJ digits.
            strEmit = Mid(mLinha, InStr(mLinha, "<emit>", CompareMethod.Text), 40)
            ' For "<emit><CNPJ>12345678000199</CNPJ>", "<CNPJ>" is found at position 7 of strEmit.
            ' Adding its 6 characters gives 13, and taking 14 characters from there yields
            ' "12345678000199".
            CNPJ_x = Mid(strEmit, InStr(strEmit, "<CNPJ>", CompareMethod.Text) + 6, 14)
            ' The caller's release code must equal the value CodigoLiberacao computes for this
            ' issuer CNPJ. Otherwise nothing is sent.
            If IDLiberacao <> mdlGeral.CodigoLiberacao(CNPJ_x) Then
                MsgErro = "Código de Liberação Inválido"
                Return False
            End If


            ' Starts as an empty certificate. It stays empty unless the A1 or A3 branch below
            ' replaces it.
            Dim CertificadoDigital As New System.Security.Cryptography.X509Certificates.X509Certificate2
            Dim nodes As Xml.XmlNodeList
            'Somando o certificado

            If TpCertificado = TipoCertificado.A1 Then

                ' The file check runs first, so a missing PFX path gives a readable message
                ' instead of a cryptographic exception. A wrong password still throws inside the
                ' constructor and is caught below.
                If Not System.IO.File.Exists(Certificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & Certificado_A1 & ")"
                    Return False
                End If
                ' A1 means a PFX file opened with its password.
                CertificadoDigital = New System.Security.Cryptography.X509Certificates.X509Certificate2(Certificado_A1, SenhaCertificado_A1)

            ElseIf TpCertificado = TipoCertificado.A3 Then



                CertificadoDigital = New System.Security.Cryptography.X509Certificates.X509Certificate2
                ' A3 certificates are looked up in the current user's personal store.
                ' OpenExistingOnly means the store is not created if it does not exist.
                Dim MyStore As New System.Security.Cryptography.X509Certificates.X509Store("MY", System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
                MyStore.Open(System.Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)

                Dim mycoll As System.Security.Cryptography.X509Certificates.X509Certificate2Collection = MyStore.Certificates
                ' The store is narrowed in two passes: first to certificates whose validity period
                ' includes the current time, then to those whose key usage allows digital
                ' signatures. Only this filtered set is offered or searched.
                Dim fcollection As System.Security.Cryptography.X509Certificates.X509Certificate2Collection = mycoll.Find(System.Security.Cryptography.X509Certificates.X509FindType.FindByTimeValid, DateTime.Now, False)
                Dim scollection As System.Security.Cryptography.X509Certificates.X509Certificate2Collection = fcollection.Find(System.Security.Cryptography.X509Certificates.X509FindType.FindByKeyUsage, System.Security.Cryptography.X509Certificates.X509KeyUsageFlags.DigitalSignature, False)

                ' An empty name means the user must choose interactively.
                If NomeCertificado_A3 = "" Then

                    ' SingleSelection lets the dialog return at most one certificate. Cancelling
                    ' returns an empty collection.
                    Dim Sel_cert As System.Security.Cryptography.X509Certificates.X509Certificate2Collection = System.Security.Cryptography.X509Certificates.X509Certificate2UI.SelectFromCollection(scollection, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Mycommerce" & vbCrLf & _
                                                                                                                                                                                    "                                                                                Exemplo Sistemas (00) 5555-0100", System.Security.Cryptography.X509Certificates.X509SelectionFlag.SingleSelection)

                    ' A count of zero means the dialog was closed without a choice, so the send is
                    ' abandoned.
                    If Sel_cert.Count = 0 Then
                        CertificadoDigital.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    Else
                        CertificadoDigital = Sel_cert.Item(0)
                    End If

                Else

                    ' When a name is given, it is matched against the subject distinguished name
                    ' within the filtered set, and the first match is used.
                    Dim ncollection As System.Security.Cryptography.X509Certificates.X509Certificate2Collection = scollection.Find(System.Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName, _
                    NomeCertificado_A3, False)

                    If ncollection.Count <= 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & _
                        "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        CertificadoDigital.Reset()
                        Return False
                    End If
                    CertificadoDigital = ncollection.Item(0)
                    MyStore.Close()
                End If
            End If


            ' Each state has its own homologation (test) and production reception endpoint.
            ' Several *_SVRS entries share the same virtual-authority endpoints. If no branch
            ' matches, the URL is left as the proxy had it.
            If UF = MyEnum.C_UF.BA Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://hnfe.sefaz.ba.gov.br/webservices/nfe/NfeRecepcao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://nfe.sefaz.ba.gov.br/webservices/nfe/NfeRecepcao.asmx"
                End If
            ElseIf UF = MyEnum.C_UF.ES Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nferecepcao/NfeRecepcao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nferecepcao/NfeRecepcao.asmx"
                End If
            ElseIf UF = MyEnum.C_UF.MG Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://hnfe.fazenda.mg.gov.br/nfe/services/NfeRecepcao"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://nfe.fazenda.mg.gov.br/nfe/services/NfeRecepcao"
                End If
            ElseIf UF = MyEnum.C_UF.MS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services/NfeRecepcao"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://producao.nfe.ms.gov.br/producao/services/NfeRecepcao"
                End If

            ElseIf UF = MyEnum.C_UF.MT Then
                ' This setting enables TLS 1.0, 1.1 and 1.2 on ServicePointManager for the whole
                ' process, not just this request. It therefore stays in effect for later calls to
                ' other states as well.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://homologacao.sefaz.mt.gov.br/nfews/NfeRecepcao"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://nfe.sefaz.mt.gov.br/nfews/NfeRecepcao"
                End If

            ElseIf UF = MyEnum.C_UF.PR Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://homologacao.nfe.fazenda.pr.gov.br/NFENWebServices/services/nfeRecepcao"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://nfe.fazenda.pr.gov.br/NFENWebServices/services/nfeRecepcao"
                End If
            ElseIf UF = MyEnum.C_UF.SP Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://homologacao.nfe.fazenda.sp.gov.br/nfeweb/services/nferecepcao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://nfe.fazenda.sp.gov.br/nfeweb/services/nferecepcao.asmx"
                End If

            ElseIf UF = MyEnum.C_UF.RS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/nferecepcao/NfeRecepcao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://nfe.sefaz.rs.gov.br/ws/nferecepcao/NfeRecepcao.asmx"
                End If

            ElseIf UF = MyEnum.C_UF.RN_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://hom.nfe.fazenda.gov.br/NfeRecepcao/NfeRecepcao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeRecepcao/NfeRecepcao.asmx"
                End If
            ElseIf UF = MyEnum.C_UF.PB_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nferecepcao/NfeRecepcao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nferecepcao/NfeRecepcao.asmx"
                End If
            ElseIf UF = MyEnum.C_UF.RJ_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nferecepcao/NfeRecepcao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nferecepcao/NfeRecepcao.asmx"
                End If
            ElseIf UF = MyEnum.C_UF.SC_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nferecepcao/NfeRecepcao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nferecepcao/NfeRecepcao.asmx"
                End If

            ElseIf UF = MyEnum.C_UF.CE Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://nfeh.sefaz.ce.gov.br/nfe/services/NfeRecepcao"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://nfe.sefaz.ce.gov.br/nfe/services/NfeRecepcao"
                End If

            ElseIf UF = MyEnum.C_UF.PE Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    oNFE.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeRecepcao"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    oNFE.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeRecepcao"
                End If
            End If

            ' Contingency is checked after the state selection, so when Contigencia is True it
            ' replaces whatever state URL was set above, for every UF.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao And Contigencia Then

                oNFE.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeRecepcao/NfeRecepcao.asmx"
            End If
            If Ambiente = MyEnum.TP_Ambiente.Producao And Contigencia Then
                oNFE.Url = "https://www.scan.fazenda.gov.br/NfeRecepcao/NfeRecepcao.asmx"
            End If

            ' The header is a fixed string for every lot: header version 1.02 declaring data
            ' version 1.10.
            nfeCabecMsg = "<?xml version=""1.0"" encoding=""UTF-8"" ?><cabecMsg xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.02""><versaoDados>1.10</versaoDados></cabecMsg>"
            ' The body is the lot exactly as loaded from the file. No signing or changes happen
            ' here.
            nfeDadosMsg = docNFE.InnerXml
            ' The chosen certificate is attached to the proxy so the HTTPS connection
            ' authenticates with it.
            oNFE.ClientCertificates.Add(CertificadoDigital)
            ' The service returns its answer as an XML string, which is parsed next.
            retorno = oNFE.nfeRecepcaoLote(nfeCabecMsg, nfeDadosMsg)

            Dim xmlRetNFE As Xml.XmlDocument = New Xml.XmlDocument
            ' As with the lot file, no external resources are resolved while the response is
            ' parsed.
            xmlRetNFE.XmlResolver = Nothing
            xmlRetNFE.LoadXml(retorno)


            ' Only the first occurrence of each tag is read. If a tag is missing, nodes(0) is
            ' Nothing, so InnerText throws and the method ends in the catch block with False.
            nodes = xmlRetNFE.GetElementsByTagName("cStat")
            Me.Cstat = nodes(0).InnerText


            nodes = xmlRetNFE.GetElementsByTagName("xMotivo")
            Me.MsgRetorno = nodes(0).InnerText

            ' nRec is read last, so if it is missing, Cstat and MsgRetorno are already filled in
            ' before the exception.
            nodes = xmlRetNFE.GetElementsByTagName("nRec")
            Me.Nrecibo = nodes(0).InnerText

            Return True

        Catch ex As Exception
            ' MsgRetorno is appended so that any xMotivo already read is kept. If this call got no
            ' response, the appended text is whatever an earlier call on this instance left there.
            Me.MsgErro = ex.Message & vbCrLf & Me.MsgRetorno
            Return False
        End Try

    End Function



End Class
