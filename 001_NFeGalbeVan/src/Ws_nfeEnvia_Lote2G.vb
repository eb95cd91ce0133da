' Sends a batch of electronic invoices from an XML file to the receiving web service chosen by
' state (UF) and environment, and returns True only if the reply parses fully. EnviaLote runs in
' order: it checks the liberation code against the issuer's CNPJ, loads a client certificate,
' picks the service URL, sends the lot with a version and UF header, and parses the reply. Results
' and errors are not returned directly. They are left in the class's properties for the caller to
' read after the call. No step is retried, and any exception inside the Try ends the call with
' False and a message in MsgErro.
Imports System.XML
Imports System.XML.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Web.Services.Protocols

''' <summary>
''' ClassInterfaceType.None means COM clients see no generated class interface, so they reach these
''' members only through INfeEnvia2.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class Ws_nfeEnvia_Lote2G
    Implements INfeEnvia2

    Sub New()
        nfeCabecMsg = ""
        nfeDadosMsg = ""
    End Sub


    Private nfeCabecMsg As String
    Private nfeDadosMsg As String
    Private mvarCstat As String
    Private mvarMsgRetorno As String

    Private mvarAmbiente As String
    Private mvarNRecibo As String

    Private mvarMsgErro As String
    Private mvardhRecbto As String
    ''' <summary>
    ''' These properties hold the outcome of the last EnviaLote call. Nothing clears them at the
    ''' start of a call, so a value from an earlier call stays until that step overwrites it.
    ''' </summary>
    Public Property dhRecbto() As String Implements INfeEnvia2.dhRecbto
        Get
            Return mvardhRecbto
        End Get
        Set(ByVal value As String)
            mvardhRecbto = value
        End Set
    End Property
    Public Property Nrecibo() As String Implements INfeEnvia2.Nrecibo
        Get
            Return mvarNRecibo
        End Get
        Set(ByVal value As String)
            mvarNRecibo = value
        End Set
    End Property
    Public Property strAmbiente() As String Implements INfeEnvia2.strAmbiente
        Get
            Return mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property
    Public Property MsgRetorno() As String Implements INfeEnvia2.MsgRetorno
        Get
            Return mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property
    Public Property MsgErro() As String Implements INfeEnvia2.MsgErro
        Get
            Return mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property
    Public Property Cstat() As String Implements INfeEnvia2.Cstat
        Get
            Return mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

    ''' <summary>
    ''' Both certificate sources are taken in one signature. Certificado_A1 and SenhaCertificado_A1
    ''' are used only for A1. NomeCertificado_A3 is used only for A3, and an empty name opens a
    ''' selection dialog.
    ''' </summary>
    Public Function EnviaLote(ByVal UF As MyEnum.C_UF, _
                              ByVal Ambiente As MyEnum.TP_Ambiente, _
                              ByVal TpCertificado As TipoCertificado, _
                              ByVal Certificado_A1 As String, _
                              ByVal SenhaCertificado_A1 As String, _
                              ByVal NomeCertificado_A3 As String, _
                              ByVal ArquivoLote As String, ByVal Contigencia As Boolean, _
                              ByVal IDLiberacao As String) As Boolean Implements INfeEnvia2.EnviaLote

        Dim Resposta As String = ""
        ' The proxy is created outside the Try, so a failure while constructing it reaches the
        ' caller instead of MsgErro.
        Dim RecepcaoWS As NFeRecepcao2.NfeRecepcao2 = New NFeRecepcao2.NfeRecepcao2

        Try
            Dim CNPJBase As String

            ' The reader is closed right after Load, so the file is not held while the network
            ' call runs. The loaded document itself is what gets sent.
            Dim arqXml As XmlTextReader = New XmlTextReader(ArquivoLote)
            Dim xml As XmlDocument = New XmlDocument
            xml.Load(arqXml)
            arqXml.Close()

            ' Takes the 40 characters starting at the first "<emit>" (case-insensitive). If the
            ' lot has no "<emit>", InStr returns 0, Mid throws on a start of 0, and the Catch
            ' turns that into MsgErro.
            Dim QCnpjemit As String = Mid(xml.InnerXml, InStr(xml.InnerXml, "<emit>", CompareMethod.Text), 40)
            ' Example: QCnpjemit begins "<emit><CNPJ>", so InStr finds "<CNPJ>" at 7, the digits
            ' start at 7+6=13, and 14 characters are taken. If "<CNPJ>" is not within those 40
            ' characters, InStr gives 0, the start becomes 6, and the compared text is not a CNPJ.
            CNPJBase = Mid(QCnpjemit, (InStr(QCnpjemit, "<CNPJ>", CompareMethod.Text) + 6), 14)
            'tste do código de liberação
            If IDLiberacao <> mdlGeral.CodigoLiberacao(CNPJBase) Then
                MsgErro = "Código de Liberação Inválido"
                Return False
            End If


            '-----------------------------------------------------
            'verifiva o certificados cadastrados
            'verificar se existe o certificado na maquina
            Dim Certificate As X509Certificate2 = New X509Certificate2
            ' Any TipoCertificado other than A1 or A3 leaves Certificate as the empty instance
            ' created just above.
            If TpCertificado = NFe_GalbeVan.TipoCertificado.A1 Then
                If File.Exists(Certificado_A1) = False Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & Certificado_A1 & ")"
                    Return False
                Else
                    ' Loads the certificate and its key from the file using the given password. A
                    ' wrong password throws and ends in the Catch.
                    Certificate = New X509Certificate2(Certificado_A1, SenhaCertificado_A1)
                End If
            ElseIf TpCertificado = NFe_GalbeVan.TipoCertificado.A3 Then
                Certificate = New X509Certificate2
                'abre um repositório já conectado na máquina do usuário
                Dim store As X509Store = New X509Store("MY", StoreLocation.CurrentUser)
                ' OpenExistingOnly fails rather than creating the store if it does not exist.
                store.Open(OpenFlags.OpenExistingOnly)

                'pega todos os certificados válidos do usuário
                Dim col As X509Certificate2Collection = store.Certificates
                ' The filter is applied twice in sequence: first by validity period at the current
                ' time, then, below, by the DigitalSignature key-usage flag. Passing False keeps
                ' certificates whose chain does not validate.
                col = col.Find(X509FindType.FindByTimeValid, DateTime.Now, False)

                'filtra os certificados que tem chave criptográfica, ou seja,
                'com chave privada, já que publica apenas tem a public key
                Dim fcol As X509Certificate2Collection = col.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                Dim sel As X509Certificate2Collection
                ' An empty name is the signal to ask the user, so the method can block on a dialog
                ' in this case.
                If NomeCertificado_A3 = "" Then

                    'exibe para o usuário escolher
                    sel = X509Certificate2UI.SelectFromCollection(fcol, "Certificado(s) Digital(is) disponível(is)", _
                     "Selecione o Certificado Digital para uso no Mycommerce" & vbCrLf & _
                     "                                                                                Exemplo Sistemas (00) 5555-0100", _
                     X509SelectionFlag.SingleSelection)
                    ' An empty selection means the user cancelled or chose nothing. The method
                    ' stops before any URL or network work.
                    If sel.Count = 0 Then
                        Certificate.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    End If
                    Certificate = sel.Item(0)
                Else
                    ' Matches against the subject distinguished name of the already filtered
                    ' certificates. The first match wins when several share that name.
                    sel = fcol.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If sel.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        Certificate.Reset()
                        Return False
                    End If
                    Certificate = sel.Item(0)
                    store.Close()
                End If
            End If

            ' The UF checks are independent Ifs, so only a UF listed here changes the URL. An
            ' unlisted UF keeps whatever URL the generated proxy already had. Several UFs share
            ' the same endpoint.
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                If UF = MyEnum.C_UF.AC_SVRS Then
                    RecepcaoWS.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"

                End If
                If UF = MyEnum.C_UF.AM Then
                    RecepcaoWS.Url = "https://nfe.sefaz.am.gov.br/services2/services/NfeRecepcao2"
                End If
                If UF = MyEnum.C_UF.BA Then
                    RecepcaoWS.Url = "https://nfe.sefaz.ba.gov.br/webservices/nfenw/NfeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.CE Then
                    RecepcaoWS.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/NfeRecepcao2"
                End If
                If UF = MyEnum.C_UF.DF_SVRS Then
                    RecepcaoWS.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.ES Then
                    RecepcaoWS.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.GO Then
                    RecepcaoWS.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeRecepcao2?wsdl"
                End If
                If UF = MyEnum.C_UF.MG Then
                    RecepcaoWS.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/NfeRecepcao2"
                End If
                If UF = MyEnum.C_UF.MS Then
                    RecepcaoWS.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/NfeRecepcao2"
                End If
                If UF = MyEnum.C_UF.MT Then
                    RecepcaoWS.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeRecepcao2"
                End If
                If UF = MyEnum.C_UF.PB_SVRS Then
                    RecepcaoWS.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.PE Then
                    RecepcaoWS.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeRecepcao2"
                End If
                If UF = MyEnum.C_UF.PR Then
                    RecepcaoWS.Url = "https://nfe2.fazenda.pr.gov.br/nfe/NFeRecepcao2"
                End If
                If UF = MyEnum.C_UF.RS Then
                    RecepcaoWS.Url = "https://nfe.sefaz.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.SC_SVRS Then
                    RecepcaoWS.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.SE_SVRS Then
                    RecepcaoWS.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.RJ_SVRS Then
                    RecepcaoWS.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.RO_SVRS Then
                    RecepcaoWS.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.TO_SVRS Then
                    RecepcaoWS.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.SP Then
                    RecepcaoWS.Url = "https://nfe.fazenda.sp.gov.br/nfeweb/services/nferecepcao2.asmx"
                End If

                If UF = MyEnum.C_UF.RN_SVRS Then
                    RecepcaoWS.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeRecepcao2/NfeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.PA Then
                    RecepcaoWS.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeRecepcao2/NfeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.MA_SVAN Then
                    RecepcaoWS.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeRecepcao2/NfeRecepcao2.asmx"
                End If
            End If
            ' The test environment mirrors the production table with its own hosts. AC, DF, ES,
            ' PB, SC, SE, RJ, RO and TO share one endpoint, and RN, PA and MA share another.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                If UF = MyEnum.C_UF.AC_SVRS Then
                    RecepcaoWS.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.AM Then
                    RecepcaoWS.Url = "https://homnfe.sefaz.am.gov.br/services2/services/NfeRecepcao2"
                End If

                If UF = MyEnum.C_UF.BA Then
                    RecepcaoWS.Url = "https://hnfe.sefaz.ba.gov.br/webservices/nfenw/NfeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.DF_SVRS Then
                    RecepcaoWS.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.CE Then
                    RecepcaoWS.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeRecepcao2"
                End If
                If UF = MyEnum.C_UF.ES Then
                    RecepcaoWS.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.GO Then
                    RecepcaoWS.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeRecepcao2?wsdl"
                End If
                If UF = MyEnum.C_UF.MG Then
                    RecepcaoWS.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeRecepcao2"
                End If
                If UF = MyEnum.C_UF.MS Then
                    RecepcaoWS.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeRecepcao2"
                End If
                If UF = MyEnum.C_UF.MT Then
                    RecepcaoWS.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeRecepcao2?wsdl"
                End If
                If UF = MyEnum.C_UF.PR Then
                    RecepcaoWS.Url = "https://homologacao.nfe2.fazenda.pr.gov.br/nfe/NFeRecepcao2?wsdl"
                End If
                If UF = MyEnum.C_UF.PB_SVRS Then
                    RecepcaoWS.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.PE Then
                    RecepcaoWS.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeRecepcao2"
                End If
                If UF = MyEnum.C_UF.RS Then
                    RecepcaoWS.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.SC_SVRS Then
                    RecepcaoWS.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.SE_SVRS Then
                    RecepcaoWS.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.RJ_SVRS Then
                    RecepcaoWS.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.RO_SVRS Then
                    RecepcaoWS.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.TO_SVRS Then
                    RecepcaoWS.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.SP Then
                    RecepcaoWS.Url = "https://homologacao.nfe.fazenda.sp.gov.br/nfeweb/services/NfeRecepcao2.asmx"
                End If

                If UF = MyEnum.C_UF.RN_SVRS Then
                    RecepcaoWS.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeRecepcao2/NfeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.PA Then
                    RecepcaoWS.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeRecepcao2/NfeRecepcao2.asmx"
                End If
                If UF = MyEnum.C_UF.MA_SVAN Then
                    RecepcaoWS.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeRecepcao2/NfeRecepcao2.asmx"
                End If
            End If
            ' The contingency blocks run after the normal tables, so they replace the state URL. A
            ' fallback is set first, and Sefaz_Contigencia(UF) then narrows it for "AN" or "RS".
            ' Any other result keeps the fallback.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao And Contigencia = True Then
                RecepcaoWS.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeRecepcao2/NfeRecepcao2.asmx"
                If mdlGeral.Sefaz_Contigencia(UF) = "AN" Then
                    RecepcaoWS.Url = "https://hom.svc.fazenda.gov.br/NfeRecepcao2/NfeRecepcao2.asmx"
                ElseIf mdlGeral.Sefaz_Contigencia(UF) = "RS" Then
                    RecepcaoWS.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
            End If
            ' In production the fallback and the "AN" branch assign the same URL, so only "RS"
            ' changes the outcome here.
            If Ambiente = MyEnum.TP_Ambiente.Producao And Contigencia = True Then
                RecepcaoWS.Url = "https://www.svc.fazenda.gov.br/NfeRecepcao2/NfeRecepcao2.asmx"
                If mdlGeral.Sefaz_Contigencia(UF) = "AN" Then
                    RecepcaoWS.Url = "https://www.svc.fazenda.gov.br/NfeRecepcao2/NfeRecepcao2.asmx"
                ElseIf mdlGeral.Sefaz_Contigencia(UF) = "RS" Then
                    RecepcaoWS.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/Nferecepcao/NFeRecepcao2.asmx"
                End If
            End If

            ' This local shadows the class field of the same name. The header goes to the proxy as
            ' a SOAP header before the call.
            Dim nfeCabecMsg As NFe_GalbeVan.NFeRecepcao2.nfeCabecMsg = New NFe_GalbeVan.NFeRecepcao2.nfeCabecMsg()
            nfeCabecMsg.versaoDados = "2.00"
            ' CStr of the enum gives its underlying numeric value as text, so the enum values must
            ' equal the UF codes the service expects.
            nfeCabecMsg.cUF = CStr(UF)
            RecepcaoWS.nfeCabecMsgValue = nfeCabecMsg
            ' Clears only the local reference. The proxy still holds the header object through
            ' nfeCabecMsgValue.
            nfeCabecMsg = Nothing

            ' The certificate authenticates the TLS connection. For A3 it is the one picked from
            ' the store or dialog.
            RecepcaoWS.ClientCertificates.Add(Certificate)
            ' InnerXml holds only the children of the returned node, without its own element. That
            ' is why a root is rebuilt below.
            Resposta = RecepcaoWS.nfeRecepcaoLote2(xml).InnerXml

            ' The namespace declaration is removed from the child elements and then declared once
            ' on the added retEnviNFe root, so the children stay in the same namespace.
            Resposta = Resposta.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            Resposta = "<retEnviNFe versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & Resposta
            Resposta = Resposta & "</retEnviNFe>"

            Dim ResDoc As XmlDocument = New XmlDocument
            ResDoc.LoadXml(Resposta)

            Dim nodeLista As XmlNodeList
            ' GetElementsByTagName ignores the namespace and reads the first match. If a tag is
            ' missing, nodeLista(0) is Nothing, the InnerText access throws, and the Catch returns
            ' False.
            nodeLista = ResDoc.GetElementsByTagName("cStat")
            Me.Cstat = nodeLista(0).InnerText

            nodeLista = ResDoc.GetElementsByTagName("xMotivo")
            MsgRetorno = nodeLista(0).InnerText

            ' cStat and xMotivo are stored before nRec is read. A reply with no receipt still
            ' leaves both properties set, and the Catch appends xMotivo to MsgErro.
            nodeLista = ResDoc.GetElementsByTagName("nRec")
            Nrecibo = nodeLista(0).InnerText

            nodeLista = ResDoc.GetElementsByTagName("dhRecbto")
            Me.dhRecbto = nodeLista(0).InnerText

            ' A value shaped like yyyy-MM-ddTHH:mm:ss becomes yyyy-MM-dd HH:mm:ss so CDate can
            ' parse it. It is then reformatted as dd/MM/yyyy HH:mm:ss. A reply with no dhRecbto
            ' throws before this line.
            Me.dhRecbto = Me.dhRecbto.Replace("T", " ")
            Me.dhRecbto = Format(CDate(Me.dhRecbto), "dd/MM/yyyy HH:mm:ss")

            ' True means only that the reply had all four fields and a parseable date. The caller
            ' still has to judge Cstat to know whether the lot was accepted.
            Return True

        Catch ex As Exception
            ' MsgRetorno may hold xMotivo from this call, or an older value if the failure came
            ' before it was read.
            MsgErro = ex.Message & vbCrLf & MsgRetorno
            Return False
        End Try

    End Function

End Class
