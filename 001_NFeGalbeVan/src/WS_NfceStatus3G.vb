' Asks a state tax authority's web service whether it is up, using a client certificate, and
' exposes the parts of the reply through string properties. StatusServico picks a late-bound SOAP
' client and header object: the version 3 pair for PR and the version 2 pair for every other
' state. It then loads a certificate from a file or from the current user's personal store,
' optionally checks when it expires, and sets the endpoint URL by state and environment. It sends
' a consStatServ request, wraps the reply in a retConsStatServ root, and copies its fields into
' the properties. Read the properties only after StatusServico returns True; on False, MsgErro
' holds the reason.
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Services.Description
Imports System.Xml
Imports System.IO
''' <summary>
''' ClassInterfaceType.None gives COM clients no generated class interface, so they reach this class
''' only through INFCeStatus3, and any member they need must be declared on that interface.
''' </summary>
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)> Public Class WS_NfceStatus3G
    Implements INFCeStatus3
    ''' <summary>
    ''' Backing fields for the interface properties. StatusServico fills them from the reply, but
    ''' nothing clears them between calls, so values from an earlier call remain if a later call
    ''' fails before parsing or its reply lacks dhRecbto.
    ''' </summary>
    Dim mvarCstat As String
    Dim mvarMsgRetorno As String
    Dim mvarAmbiente As String
    Dim mvarMsgErro As String
    Dim mvarVencimento_Certificado As String
    Dim mvarstrVersao As String
    Dim mvarcUF As String
    Dim mvardhRecbto As String
    Dim mvartMed As String
    ''' <summary>
    ''' Holds the last six characters of the reply's dhRecbto, which is the offset part, e.g.
    ''' "-03:00".
    ''' </summary>
    Dim mvarUTC As String

    ''' <summary>
    ''' Holds the verAplic text from the reply.
    ''' </summary>
    Property strVersao() As String Implements INFCeStatus3.strVersao
        Get
            strVersao = mvarstrVersao
        End Get
        Set(value As String)
            mvarstrVersao = value
        End Set
    End Property
    Property codUF() As String Implements INFCeStatus3.codUF
        Get
            codUF = mvarcUF
        End Get
        Set(value As String)
            mvarcUF = value
        End Set
    End Property

    ''' <summary>
    ''' After a successful call this holds the receipt time reformatted as dd/MM/yyyy HH:mm:ss, not
    ''' the raw value.
    ''' </summary>
    Property dhRecbto() As String Implements INFCeStatus3.dhRecbto
        Get
            dhRecbto = mvardhRecbto
        End Get
        Set(value As String)
            mvardhRecbto = value
        End Set
    End Property

    Property tMed() As String Implements INFCeStatus3.tMed
        Get
            tMed = mvartMed
        End Get
        Set(value As String)
            mvartMed = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the certificate's expiry as the text GetExpirationDateString returns, which follows
    ''' the machine's local date format.
    ''' </summary>
    Property Vencimento_Certificado() As String Implements INFCeStatus3.Vencimento_Certificado
        Get
            Vencimento_Certificado = mvarVencimento_Certificado
        End Get
        Set(value As String)
            mvarVencimento_Certificado = value
        End Set
    End Property
    Property MsgErro() As String Implements INFCeStatus3.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(value As String)
            mvarMsgErro = value
        End Set
    End Property
    Property strAmbiente() As String Implements INFCeStatus3.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(value As String)
            mvarAmbiente = value
        End Set
    End Property

    Property MsgRetorno() As String Implements INFCeStatus3.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the status code exactly as the reply's cStat text, so callers compare it as a string.
    ''' </summary>
    Property Cstat() As String Implements INFCeStatus3.Cstat
        Get
            Cstat = mvarCstat
        End Get

        Set(value As String)
            mvarCstat = value
        End Set
    End Property
    Property UTC() As String Implements INFCeStatus3.UTC
        Get
            UTC = mvarUTC
        End Get
        Set(value As String)
            mvarUTC = value
        End Set
    End Property
    ''' <summary>
    ''' Returns True once the reply's required fields have been parsed. It returns False with
    ''' MsgErro set when no certificate is found or chosen, when the certificate has expired and
    ''' AlertaCertificado is on, or when any exception is thrown.
    ''' </summary>
    Function StatusServico(ByVal UF As MyEnum.C_UF,
                              ByVal Ambiente As MyEnum.TP_Ambiente,
                              ByVal TpCertificado As TipoCertificado,
                              ByVal ArquivoCertificado_A1 As String,
                              ByVal SenhaCertificado_A1 As String,
                              ByVal NomeCertificado_A3 As String,
                              ByVal Contigencia As Boolean,
                              ByVal AlertaCertificado As Boolean
        ) As Boolean Implements INFCeStatus3.StatusServico

        ' Xml de Entrada e Saida de Dados
        Dim doc As XmlDocument = New XmlDocument
        ' Instancia da Classe da Nota
        Dim Servico As Object
        ' Both objects are declared As Object, so Url, ClientCertificates and the service calls
        ' below are resolved at run time, and a member the chosen class lacks fails only when the
        ' line runs.
        Dim Cabecalho As Object
        ' Objeto Certificado
        Dim Cert As New System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim URLPortal As String = ""
        ' Chooses the operation called later: True calls nfeStatusServicoNF2 on the version 2
        ' client, and False calls nfeStatusServicoNF on the version 3 client.
        Dim TipoOperacao As Boolean = False
        Dim XMLStr As String = ""


        ' This choice comes before the Try, so the objects exist for every path below.
        Select Case UF
            Case MyEnum.C_UF.PR
                Servico = New NFe_GalbeVan.NfeStatusServico3.NfeStatusServico3
                Cabecalho = New NFe_GalbeVan.NfeStatusServico3.nfeCabecMsg
                TipoOperacao = False
            Case Else
                Servico = New NFe_GalbeVan.NfeStatusServico2.NfeStatusServico2
                Cabecalho = New NFe_GalbeVan.NfeStatusServico2.nfeCabecMsg
                TipoOperacao = True

        End Select

        ' Any exception from here on, including a bad certificate password, a failed call or a
        ' missing reply element, ends in the Catch at the bottom, which returns False with the
        ' exception text.
        Try

            ' *****************************************************************************************
            ' **************** CRIANDO O XML QUE VAI SOLICITAR A VALIDAÇÃO ****************************
            ' *****************************************************************************************
            Dim objStore As X509Store

            ' Verifica se o Certificado é A1 ou A3
            If TpCertificado = TipoCertificado.A1 Then
                ' Verifica se o Caminho do Certificado Informado Existe
                If Not File.Exists(ArquivoCertificado_A1) Then
                    ' Checking the file first turns a wrong path into a readable message instead
                    ' of an exception.
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If

                ' Opens the certificate file with the given password. A wrong password throws, and
                ' the outer Catch turns that into False with the exception message.
                Cert = New System.Security.Cryptography.X509Certificates.X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                Cert = New System.Security.Cryptography.X509Certificates.X509Certificate2

                ' "MY" is the personal store. OpenExistingOnly makes Open fail rather than create
                ' the store if it does not exist.
                objStore = New System.Security.Cryptography.X509Certificates.X509Store("MY", _
                                                                                        Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)

                objStore.Open(Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)

                Dim objCertCol As X509Certificate2Collection
                Dim objFilteredCerts As X509Certificate2Collection
                Dim objCertsEscolhidos As X509Certificate2Collection

                ' The two filters below first keep only certificates valid right now, then only
                ' those allowing digital signature; e.g. an expired certificate or one marked only
                ' for key encipherment is dropped before selection.
                objCertCol = objStore.Certificates


                objCertCol = objCertCol.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                objFilteredCerts = objCertCol.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                ' An empty name means the user picks a certificate interactively from the filtered
                ' list; SingleSelection allows at most one.
                If NomeCertificado_A3 = "" Then
                    objCertsEscolhidos = X509Certificate2UI.SelectFromCollection(objFilteredCerts, _
                                                                                "Certificado(s) Digital(is) disponível(is)", _
                                                                                "Selecione o Certificado Digital para uso no Mycommerce" & vbCrLf & _
                                                                                "                                                                                Empresa Exemplo (00) 0000-0000", _
                                                                                X509SelectionFlag.SingleSelection)

                    ' A cancelled dialog returns an empty collection, which ends the call with an
                    ' error message.
                    If objCertsEscolhidos.Count = 0 Then
                        Cert.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    Else
                        Cert = objCertsEscolhidos.Item(0)
                    End If
                Else
                    ' Matches the whole subject distinguished name, so the caller must pass the
                    ' exact subject string, not just the common name.
                    objCertsEscolhidos = objFilteredCerts.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)

                    If objCertsEscolhidos.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        Cert.Reset()
                        Return False
                    Else
                        Cert = objCertsEscolhidos.Item(0)

                        objStore.Close()
                    End If
                End If
            End If

            ' Expiry checks run only when the caller asks for them, and they apply to certificates
            ' from either source.
            If AlertaCertificado = True Then
                If Cert.GetExpirationDateString < Now Then
                    MsgErro = "O seu Certificado Expirou em " & Cert.GetExpirationDateString
                    Return False
                End If

                Dim Fim As Integer
                Dim NomeCertificadora As String

                ' Takes the first part of the issuer name and drops its three-character prefix;
                ' e.g. "CN=Some CA, O=Org" gives Fim 11, then "CN=Some CA", then "Some CA".
                Fim = InStr(Cert.Issuer, ",", CompareMethod.Text)
                NomeCertificadora = Mid(Cert.Issuer, 1, Fim - 1)
                NomeCertificadora = Mid(NomeCertificadora, 4, Len(NomeCertificadora))

                ' Counts whole days from now to the expiry. For example, 10 days left gives 10 ≤
                ' 15, which shows a warning box, but the call then carries on.
                If DateDiff(DateInterval.Day, Now, (CDate(Cert.GetExpirationDateString))) <= 15 Then
                    MsgBox("Atenção a Validade do seu Certificado Digital irá Expirar em " & vbCrLf & Cert.GetExpirationDateString & " > Restam " & DateDiff(DateInterval.Day, Now, (CDate(Cert.GetExpirationDateString))) & " Dia(s)" & vbCrLf & vbCrLf & "Impossibilitando-o de Realizar as Operações com a NF-e" & vbCrLf & vbCrLf & "Entrar em Contato com a Certificadora:" & vbCrLf & NomeCertificadora & vbCrLf & "e Solicitar a Renovação", _
                           MsgBoxStyle.Exclamation, "Atenção")
                End If
            End If

            ' Recorded on every path that reaches this point, whether or not the alert checks ran.
            Vencimento_Certificado = Cert.GetExpirationDateString

            ' Sets the production endpoint for the state. A state matched by none of these tests
            ' keeps the client's own default Url.
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                If UF = MyEnum.C_UF.AM Then
                    Servico.Url = "https://nfce.sefaz.am.gov.br/nfce-services/services/NfeStatusServico2"
                End If
                If UF = MyEnum.C_UF.CE Then
                    Servico.Url = ""
                End If
                If UF = MyEnum.C_UF.GO Then
                    Servico.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeStatusServico2?wsdl"
                End If
                If UF = MyEnum.C_UF.MG Then
                    Servico.Url = ""
                End If
                If UF = MyEnum.C_UF.MS Then
                    Servico.Url = "https://nfce.fazenda.ms.gov.br/producao/services2/NfeStatusServico2"
                End If
                If UF = MyEnum.C_UF.MT Then
                    Servico.Url = "https://nfce.sefaz.mt.gov.br/nfcews/services/NfeStatusServico2?wsdl"
                End If
                If UF = MyEnum.C_UF.PR Then
                    Servico.Url = "https://nfce.fazenda.pr.gov.br/nfce/NFeStatusServico3?wsdl"
                End If
                If UF = MyEnum.C_UF.RS Then
                    Servico.Url = "https://nfce.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.SP Then
                    Servico.Url = "https://nfce.fazenda.sp.gov.br/ws/nfestatusservico2.asmx"
                End If

                ' States without their own endpoint in this list share one common production
                ' endpoint, including BA, ES, PA and PE, whose enum names carry no suffix.
                URLPortal = "https://nfce.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                If UF = MyEnum.C_UF.AC_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.AL_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.AP_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.BA Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.DF_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.ES Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.MA_SVAN Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.PA Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.PB_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.PE Then
                    ' The lower-case url still resolves, because Visual Basic late binding matches
                    ' member names without regard to case.
                    Servico.url = URLPortal
                End If
                If UF = MyEnum.C_UF.PI_SRVS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.RJ_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.RN_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.RO_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.RR_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.SC_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.SE_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.TO_SVRS Then
                    Servico.Url = URLPortal
                End If
            End If

            ' Homologacao ou Testes
            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                ' Test-environment endpoints, following the same per-state pattern as the
                ' production block above.
                If UF = MyEnum.C_UF.AM Then
                    Servico.Url = "https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeStatusServico2"
                End If
                If UF = MyEnum.C_UF.CE Then
                    Servico.Url = ""
                End If
                If UF = MyEnum.C_UF.GO Then
                    Servico.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeStatusServico2?wsdl"
                End If
                If UF = MyEnum.C_UF.MG Then
                    Servico.Url = ""
                End If
                If UF = MyEnum.C_UF.MS Then
                    Servico.Url = "https://homologacao.nfce.fazenda.ms.gov.br/homologacao/services2/NfeStatusServico2"
                End If
                If UF = MyEnum.C_UF.MT Then
                    Servico.Url = "https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeStatusServico2?wsdl"
                End If
                If UF = MyEnum.C_UF.PR Then
                    Servico.Url = "https://homologacao.nfce.fazenda.pr.gov.br/nfce/NFeStatusServico3?wsdl"
                End If
                If UF = MyEnum.C_UF.RS Then
                    Servico.Url = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.SP Then
                    Servico.Url = "https://homologacao.nfce.fazenda.sp.gov.br/ws/nfestatusservico2.asmx"
                End If

                ' Common test endpoint shared by the same group of states as in production.
                URLPortal = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                If UF = MyEnum.C_UF.AC_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.AL_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.AP_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.BA Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.DF_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.ES Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.MA_SVAN Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.PA Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.PB_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.PE Then
                    Servico.url = URLPortal
                End If
                If UF = MyEnum.C_UF.PI_SRVS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.RJ_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.RN_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.RO_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.RR_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.SC_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.SE_SVRS Then
                    Servico.Url = URLPortal
                End If
                If UF = MyEnum.C_UF.TO_SVRS Then
                    Servico.Url = URLPortal
                End If
            End If

            ' *****************************************************************************************
            ' ************** PREENCHENDO A VERSAO DOS DADOS E O ESTADO ********************************
            ' *****************************************************************************************
            Cabecalho.versaoDados = "3.10"
            ' Assigned late-bound, so the header receives the enum value; the same enum goes into
            ' the request body below.
            Cabecalho.cUF = UF
            ' *****************************************************************************************
            ' ******************** VAI ENVIAR A MENSAGEM NO XML ***************************************
            Servico.nfeCabecMsgValue = Cabecalho
            ' Drops only the local reference; the client still holds the header assigned to
            ' nfeCabecMsgValue just above.
            Cabecalho = Nothing

            ' Concatenating the enums with & writes their underlying numbers, so tpAmb and cUF
            ' carry the numeric codes of Ambiente and UF.
            doc.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
                        "<consStatServ xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""3.10"">" & _
                        "<tpAmb>" & Ambiente & "</tpAmb>" & _
                        "<cUF>" & UF & "</cUF>" & _
                        "<xServ>STATUS</xServ>" & _
                        "</consStatServ>")

            ' The certificate must be attached before the call so the client can present it to the
            ' server.
            Servico.ClientCertificates.Add(Cert)
            If TipoOperacao = True Then
                ' InnerXml returns only the contents of the returned element, not the element
                ' itself, which is why a root is added back below.
                XMLStr = Servico.nfeStatusServicoNF2(doc).InnerXml
            ElseIf TipoOperacao = False Then
                XMLStr = Servico.nfeStatusServicoNF(doc).InnerXml
            End If


            ' Strips the namespace declaration from each child, e.g. "<cStat
            ' xmlns=...>107</cStat>" becomes "<cStat>107</cStat>", so the children take the
            ' namespace of the new root instead.
            XMLStr = XMLStr.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")


            ' Rebuilds a single root so that LoadXml gets a well-formed document even when the
            ' reply holds several sibling elements.
            XMLStr = "<retConsStatServ versao=""3.10"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & XMLStr
            XMLStr += "</retConsStatServ>"


            Dim oDadosNfe As New XmlDocument
            Dim Node As System.Xml.XmlNodeList
            ' A reply that is not well-formed makes LoadXml throw, and the call returns False.
            oDadosNfe.LoadXml(XMLStr)

            ' GetElementsByTagName searches at any depth. If an element is missing, Item(0) is
            ' Nothing and reading InnerText throws, so each of these five fields is required for a
            ' True result.
            Node = oDadosNfe.GetElementsByTagName("tpAmb")
            Me.strAmbiente = Node.Item(0).InnerText
            Node = oDadosNfe.GetElementsByTagName("verAplic")
            Me.strVersao = Node.Item(0).InnerText
            Node = oDadosNfe.GetElementsByTagName("cStat")
            Me.Cstat = Node.Item(0).InnerText
            Node = oDadosNfe.GetElementsByTagName("xMotivo")
            Me.MsgRetorno = Node.Item(0).InnerText
            Node = oDadosNfe.GetElementsByTagName("cUF")
            Me.codUF = Node.Item(0).InnerText
            ' dhRecbto and tMed are optional: any failure here is swallowed and the call still
            ' returns True, leaving these properties as they were.
            Try
                Node = oDadosNfe.GetElementsByTagName("dhRecbto")
                ' Keeps the trailing offset, e.g. "...T10:15:30-03:00" gives "-03:00".
                UTC = Right(Node.Item(0).InnerText, 6)
                Me.dhRecbto = Node.Item(0).InnerText
                ' Swapping the T for a space before CDate lets the text be parsed as a date and
                ' then rewritten as dd/MM/yyyy HH:mm:ss.
                Me.dhRecbto = Me.dhRecbto.Replace("T", " ")
                Me.dhRecbto = Format(CDate(Me.dhRecbto), "dd/MM/yyyy HH:mm:ss")

                Node = oDadosNfe.GetElementsByTagName("tMed")
                Me.tMed = Node.Item(0).InnerText
            Catch ex As Exception
                ' Nada a Declarar
            End Try

            ' True means the required fields were read; the service's own verdict is in Cstat and
            ' MsgRetorno.
            Return True

        Catch ex As Exception
            ' Assigning to the function name sets the value returned when the function ends after
            ' this Catch; the exception text goes to MsgErro for the caller.
            StatusServico = False
            MsgErro = ex.Message
        End Try
    End Function
End Class
