' Checks whether the NF-e status web service of a chosen state and environment is answering, using
' either an A1 certificate file or an A3 certificate from the current user's store. StatusServico
' loads the certificate and can check its expiry. It then picks the endpoint URL from the state,
' environment and contingency flag, fills the SOAP header, sends a consStatServ request and parses
' the reply. Reply fields are stored in private fields that callers read through the INfeStatus2
' properties, and those fields keep their values between calls on the same instance. Read them
' only after StatusServico returns True; on False, MsgErro holds the reason.
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography.Xml
Imports System.Data.OleDb
Imports System.Runtime.InteropServices

Namespace NFeStatus
''' <summary>
''' With ClassInterfaceType.None, COM clients get no generated class interface and see only the
''' members exposed through INfeStatus2.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
Public Class WS_NfeStatus2G
    Implements INfeStatus2

#Region "Variaveis Privadas"
    ''' <summary>
    ''' Holds the reply's cStat text for the last successful call. It is kept as a string, so
    ''' callers compare it as text.
    ''' </summary>
    Private mvarCstat As String   'local copy
    ''' <summary>
    ''' Holds the reply's xMotivo text, the service's own description of the status code in Cstat.
    ''' </summary>
    Private mvarMsgRetorno As String   'local copy
    ''' <summary>
    ''' Holds the tpAmb value echoed by the service, not the Ambiente argument that was sent.
    ''' </summary>
    Private mvarAmbiente As String   'local copy
    ''' <summary>
    ''' Set just before every False return in StatusServico. A successful call never clears it, so
    ''' read it only after a False result.
    ''' </summary>
    Private mvarMsgErro As String   'local copy
    ''' <summary>
    ''' Set from the loaded certificate before the endpoint is chosen, so it is filled even when the
    ''' web service call later fails.
    ''' </summary>
    Private mvarVencimento_Certificado As String   'local copy
    ''' <summary>
    ''' Holds the reply's verAplic element.
    ''' </summary>
    Private mvarstrVersao As String
    ''' <summary>
    ''' Holds the state code echoed in the reply's cUF element.
    ''' </summary>
    Private mvarcUF As String
    ''' <summary>
    ''' Holds the receipt date and time after it has been reformatted to dd/MM/yyyy HH:mm:ss.
    ''' </summary>
    Private mvardhRecbto As String
    ''' <summary>
    ''' Only written when the reply contains tMed. Otherwise it keeps whatever an earlier call
    ''' stored, or Nothing on a fresh instance.
    ''' </summary>
    Private mvartMed As String
#End Region

#Region "Variaveis Publicas"
    ''' <summary>
    ''' These properties are Private yet implement INfeStatus2, so they can be reached only through
    ''' an INfeStatus2 reference or COM, not through a WS_NfeStatus2G variable.
    ''' </summary>
    Private Property strVersao As String Implements INfeStatus2.strVersao
        Get
            strVersao = mvarstrVersao
        End Get
        Set(value As String)
            mvarstrVersao = value
        End Set
    End Property
    Private Property codUF As String Implements INfeStatus2.codUF
        Get
            codUF = mvarcUF
        End Get
        Set(value As String)
            mvarcUF = value
        End Set
    End Property
    ''' <summary>
    ''' After a successful call this holds the reformatted receipt time, not the raw ISO-style text
    ''' the service sent.
    ''' </summary>
    Private Property dhRecbto As String Implements INfeStatus2.dhRecbto
        Get
            dhRecbto = mvardhRecbto
        End Get
        Set(value As String)
            mvardhRecbto = value
        End Set
    End Property
    ''' <summary>
    ''' Filled only when the reply includes a tMed element, so callers should allow for Nothing or a
    ''' stale value.
    ''' </summary>
    Private Property tMed As String Implements INfeStatus2.tMed
        Get
            tMed = mvartMed
        End Get
        Set(value As String)
            mvartMed = value
        End Set
    End Property

    ''' <summary>
    ''' Vencimento do Certificado Digital Carregado
    ''' </summary>
    Private Property Vencimento_Certificado As String Implements INfeStatus2.Vencimento_Certificado
        Get
            Vencimento_Certificado = mvarVencimento_Certificado
        End Get
        Set(ByVal value As String)
            mvarVencimento_Certificado = value
        End Set
    End Property

    ''' <summary>
    ''' Retorna Qual o Erro Ocorrido
    ''' </summary>
    Private Property MsgErro As String Implements INfeStatus2.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property

    ''' <summary>
    ''' Retorna o Ambiente em Que se encontra o WebService Utilizado: 
    ''' 1 - Produção
    ''' 2 - Homologação
    ''' </summary>
    Private Property strAmbiente As String Implements INfeStatus2.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property

    ''' <summary>
    ''' Retorna a Mensagem do Retorno do WebService
    ''' </summary>
    Private Property MsgRetorno As String Implements INfeStatus2.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    ''' <summary>
    ''' The status code is exposed as text exactly as received from the reply.
    ''' </summary>
    Private Property Cstat As String Implements INfeStatus2.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(value As String)
            mvarCstat = value
        End Set
    End Property
#End Region

#Region "Funcoes e Metodos Privado"

    ''' <summary>
    ''' Returns True once the reply has been parsed and the required fields have been stored;
    ''' callers still have to inspect Cstat to learn the service state. An empty NomeCertificado_A3
    ''' opens a selection dialog. Contigencia replaces the state URL with a contingency endpoint,
    ''' and AlertaCertificado turns on the expiry checks and the warning box. Every failure, whether
    ''' a validation or an exception, returns False and leaves the reason in MsgErro.
    ''' </summary>
    Public Function StatusServico(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean, ByVal AlertaCertificado As Boolean) As Boolean Implements INfeStatus2.StatusServico

        Dim XmlDocNfe As New XmlDocument
        Dim XmlNfeDadosMsg As String = ""
        ' The proxy is created before the Try block. If no branch below matches UF for the given
        ' environment, its Url is left as the proxy's own value.
        Dim WS_NfeServicoStatus As New NfeStatusServico2.NfeStatusServico2
        Try
            ' Starts as an empty certificate. If TpCertificado is neither A1 nor A3, this empty
            ' instance is carried into the expiry and request steps.
            Dim Certificado As New X509Certificate2
            'Carrega o Certificado
            If TpCertificado = TipoCertificado.A1 Then
                'Verifica se o Arquivo Informado Existe
                If Not File.Exists(ArquivoCertificado_A1) Then
                    ' The missing path is echoed in the message so the caller can see which file
                    ' was looked for.
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If
                'Carrega o Certificado
                Certificado = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                ' Replaces the empty instance from above before the store search fills it.
                Certificado = New X509Certificate2
                'Caso seja NFC-e pode ser usado o Certificado A3
                Dim X509Store As New X509Store("MY", StoreLocation.CurrentUser)
                ' OpenExistingOnly makes Open fail instead of creating the store when it does not
                ' exist.
                X509Store.Open(OpenFlags.OpenExistingOnly)
                Dim x509Certs As X509Certificate2Collection = X509Store.Certificates
                ' Keeps only certificates whose validity period includes the current time. With
                ' validOnly False, chain trust is not required, so expired certificates are
                ' dropped but untrusted ones remain.
                x509Certs = x509Certs.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                Dim x509CertsAssinatura As X509Certificate2Collection
                ' Narrows the time-valid certificates further to those whose key usage includes
                ' DigitalSignature; both the dialog and the name lookup use this filtered set.
                x509CertsAssinatura = x509Certs.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                ' An empty name means the user must choose a certificate interactively; otherwise
                ' the subject distinguished name is used to find it.
                If NomeCertificado_A3 = "" Then
                    '07/02/2017
                    Dim sel As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(x509CertsAssinatura, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Vallerel" & vbCrLf &
                                                                                    "                                                                                Fornecedor Exemplo (00) 0000-0000", X509SelectionFlag.SingleSelection)
                    ' The dialog returns an empty collection when the user cancels or picks
                    ' nothing, and that case ends the call.
                    If sel.Count = 0 Then
                        ' Releases the placeholder certificate's resources before returning.
                        Certificado.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    End If
                    ' SingleSelection allows at most one certificate, so index 0 is the chosen
                    ' one.
                    Certificado = sel(0)
                Else
                    Dim col As X509Certificate2Collection
                    col = x509CertsAssinatura.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If col.Count = 0 Then
                        ' The name is framed by marker lines so that a blank or oddly spaced value
                        ' is visible in the message.
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf _
                                & "**//" & vbCrLf & "É Inválido"
                        Certificado.Reset()
                        Return False
                    End If
                    Certificado = col(0)
                    X509Store.Close()
                End If
            End If
            'Caso o Aviso esteja Ligado
            If AlertaCertificado Then
                'Verifica se o Certificado esta Ok
                If Certificado.GetExpirationDateString < Now Then
                    ' When the alert is on, an expired certificate stops the call here, before any
                    ' network request.
                    MsgErro = "O seu Certificado Expirou em " & Certificado.GetExpirationDateString
                    Return False
                End If
                'Mensagem de Aviso a cada 15 dias ou Menos de Renovação do Certificado Digital
                Dim intAchou As Integer
                Dim strRet As String
                ' Extracts the issuer's first RDN value for the warning text. For example, Issuer
                ' "CN=AC Example, O=X" has its comma at position 14, Mid(…,1,13) gives "CN=AC
                ' Example", and Mid from 4 gives "AC Example".
                intAchou = InStr(Certificado.Issuer, ",", CompareMethod.Text)
                strRet = Mid(Certificado.Issuer, 1, intAchou - 1)
                strRet = Mid(strRet, 4, Len(strRet))
                ' DateDiff counts the day boundaries between now and the expiry. For example, 10
                ' remaining days is at most 15, so the modal box is shown and the call waits until
                ' the user closes it, then continues normally.
                If DateDiff(DateInterval.Day, Now, (CDate(Certificado.GetExpirationDateString))) <= 15 Then
                    MsgBox("Atenção a Validade do seu Certificado Digital irá Expirar em " & vbCrLf & Certificado.GetExpirationDateString _
                   & " > Restam " & DateDiff(DateInterval.Day, Now, (CDate(Certificado.GetExpirationDateString))) & " Dia(s)" & vbCrLf _
                   & vbCrLf & "Impossibilitando-o de Realizar as Operações com a NF-e" & vbCrLf _
                   & vbCrLf & "Entrar em Contato com a Certificadora:" & vbCrLf & strRet & vbCrLf _
                    & "e Solicitar a Renovação", MsgBoxStyle.Exclamation, "Atenção")
                End If
            End If

            ' Reached on every path that gets past the certificate checks, including when
            ' AlertaCertificado is False.
            Vencimento_Certificado = Certificado.GetExpirationDateString

            'Para o Paraná tem que Usar o Tls e não o Ssl3
            If UF = MyEnum.C_UF.PR Then
                ' ServicePointManager is process-wide. This setting stays in force for every later
                ' HTTPS connection in the process, including calls made afterwards for other
                ' states.
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls
            End If
            ' Production endpoint table. Each If is independent and compares UF against a
            ' different value, so at most one assignment runs. Several states share the same
            ' virtual endpoint.
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                If UF = MyEnum.C_UF.AC_SVRS Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.AM Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefaz.am.gov.br/services2/services/NfeStatusServico2"
                End If
                If UF = MyEnum.C_UF.BA Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefaz.ba.gov.br/webservices/nfenw/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.CE Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/NfeStatusServico2"
                End If
                If UF = MyEnum.C_UF.DF_SVRS Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.ES Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.GO Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeStatusServico2?wsdl"
                End If
                If UF = MyEnum.C_UF.MG Then
                    WS_NfeServicoStatus.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/NfeStatus2"
                End If
                If UF = MyEnum.C_UF.MS Then
                    WS_NfeServicoStatus.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/NfeStatusServico2"
                End If
                If UF = MyEnum.C_UF.MT Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeStatusServico2"
                End If
                If UF = MyEnum.C_UF.PR Then
                    WS_NfeServicoStatus.Url = "https://nfe2.fazenda.pr.gov.br/nfe/NFeStatusServico2?wsdl"
                End If
                If UF = MyEnum.C_UF.PB_SVRS Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.PE Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeStatusServico2"
                End If
                If UF = MyEnum.C_UF.RS Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefaz.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.SC_SVRS Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.SE_SVRS Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.RO_SVRS Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.TO_SVRS Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.RJ_SVRS Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.SP Then
                    WS_NfeServicoStatus.Url = "https://nfe.fazenda.sp.gov.br/nfeweb/services/nfestatusservico2.asmx"
                End If
                If UF = MyEnum.C_UF.RN_SVRS Then
                    WS_NfeServicoStatus.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeStatusServico2/NFeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.PA Then
                    WS_NfeServicoStatus.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.MA_SVAN Then
                    WS_NfeServicoStatus.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeStatusServico2/NFeStatusServico2.asmx"
                End If
            End If
            '*******************************************************************************************************************************************
            '*******************************************************************************************************************************************
            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                ' The homologation table mirrors the production one with test-environment hosts. A
                ' UF without an entry keeps the proxy's current Url.
                If UF = MyEnum.C_UF.AC_SVRS Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.AM Then
                    WS_NfeServicoStatus.Url = "https://homnfe.sefaz.am.gov.br/services2/services/NfeStatusServico2"
                End If
                If UF = MyEnum.C_UF.BA Then
                    WS_NfeServicoStatus.Url = "https://hnfe.sefaz.ba.gov.br/webservices/nfenw/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.CE Then
                    WS_NfeServicoStatus.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeStatusServico2"
                End If
                If UF = MyEnum.C_UF.DF_SVRS Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.ES Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.GO Then
                    WS_NfeServicoStatus.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeStatusServico2?wsdl"
                End If
                If UF = MyEnum.C_UF.MG Then
                    WS_NfeServicoStatus.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeStatus2"
                End If
                If UF = MyEnum.C_UF.MS Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeStatusServico2"
                End If
                If UF = MyEnum.C_UF.MT Then
                    WS_NfeServicoStatus.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeStatusServico2?wsdl"
                End If
                If UF = MyEnum.C_UF.PR Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe2.fazenda.pr.gov.br/nfe/NFeStatusServico2?wsdl"
                End If
                If UF = MyEnum.C_UF.PB_SVRS Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.PE Then
                    WS_NfeServicoStatus.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeStatusServico2"
                End If
                If UF = MyEnum.C_UF.RS Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.SC_SVRS Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.SE_SVRS Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.RJ_SVRS Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.RO_SVRS Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.TO_SVRS Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.SP Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe.fazenda.sp.gov.br/nfeweb/services/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.RN_SVRS Then
                    WS_NfeServicoStatus.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.PA Then
                    WS_NfeServicoStatus.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx"
                End If
                If UF = MyEnum.C_UF.MA_SVAN Then
                    WS_NfeServicoStatus.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx"
                End If
            End If
            '*******************************************************************************************************************************************
            'Entrad em Contigencia
            '*******************************************************************************************************************************************
            'Homologaçaõ
            If Ambiente = MyEnum.TP_Ambiente.Homologacao And Contigencia = True Then
                ' Contingency overrides whatever state URL was chosen above. A default endpoint is
                ' set first, then replaced according to the value Sefaz_Contigencia returns for UF
                ' ("AN" or "RS"); any other value keeps the default.
                WS_NfeServicoStatus.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeStatusServico2/NfeStatusServico2.asmx"
                If Sefaz_Contigencia(UF) = "AN" Then
                    WS_NfeServicoStatus.Url = "https://hom.svc.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx"
                ElseIf Sefaz_Contigencia(UF) = "RS" Then
                    WS_NfeServicoStatus.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
            End If
            'Producao
            If Ambiente = MyEnum.TP_Ambiente.Producao And Contigencia = True Then
                ' Production counterpart of the contingency override, following the same
                ' default-then-replace order.
                WS_NfeServicoStatus.Url = "https://www.scan.fazenda.gov.br/NFeStatusServico2/NFeStatusServico2.asmx"
                If Sefaz_Contigencia(UF) = "AN" Then
                    WS_NfeServicoStatus.Url = "https://www.svc.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx"
                ElseIf Sefaz_Contigencia(UF) = "RS" Then
                    WS_NfeServicoStatus.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
            End If

            'Declara a variavel para gravar o cabecalho do xml que ira no node nfeCabecMsg do WebService
            Dim XmlCabec As New NfeStatusServico2.nfeCabecMsg

            ' The header version must agree with the versao attribute of the request body built
            ' below.
            XmlCabec.versaoDados = "2.00"
            ' The UF enum value is assigned directly as the state code of the SOAP header.
            XmlCabec.cUF = UF

            ' The proxy keeps its own reference to the header, so clearing the local variable on
            ' the next line does not remove it from the request.
            WS_NfeServicoStatus.nfeCabecMsgValue = XmlCabec
            ' In the request body built next, Ambiente and UF are concatenated as their numeric
            ' enum codes inside tpAmb and cUF. The certificate is then attached to the proxy for
            ' TLS client authentication.
            XmlCabec = Nothing

            'Monta o Xml a ser enviado
            XmlDocNfe.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" ?>" _
                 & "<consStatServ xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""2.00"">" _
                 & "<tpAmb>" & Ambiente & "</tpAmb>" _
                 & "<cUF>" & UF & "</cUF>" _
                 & "<xServ>STATUS</xServ>" _
                 & "</consStatServ>")

            'Adiciona o Certificado
            WS_NfeServicoStatus.ClientCertificates.Add(Certificado)

            ' The proxy returns a node, and InnerXml takes only its child elements, which may be
            ' several siblings without a single root.
            XmlNfeDadosMsg = WS_NfeServicoStatus.nfeStatusServicoNF2(XmlDocNfe).InnerXml
            ' Each child carries its own NF-e namespace declaration. Removing it, for example
            ' turning <tpAmb xmlns="…">2</tpAmb> into <tpAmb>2</tpAmb>, lets the children inherit
            ' the namespace from the wrapper added next.
            XmlNfeDadosMsg = XmlNfeDadosMsg.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            ' The wrapper gives LoadXml exactly one root element; without it, multiple sibling
            ' elements would fail to parse.
            XmlNfeDadosMsg = "<retConsStatServ versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & XmlNfeDadosMsg & "</retConsStatServ>"

            Dim XmlRetNfeStatusServico As New XmlDocument
            ' A malformed reply throws here and is reported through the outer Catch as a False
            ' result.
            XmlRetNfeStatusServico.LoadXml(XmlNfeDadosMsg)

            Dim reader As XmlNodeList
            'Retorna o Ambiente
            reader = XmlRetNfeStatusServico.GetElementsByTagName("tpAmb")
            ' GetElementsByTagName searches the whole document by name. If an element is missing,
            ' reader(0) throws and the call returns False, but fields assigned before that point
            ' keep their new values.
            strAmbiente = reader(0).InnerText

            'Retorna a Versao do Aplicativo
            reader = XmlRetNfeStatusServico.GetElementsByTagName("verAplic")
            ' verAplic is required; a reply without it fails the call at this line.
            strVersao = reader(0).InnerText

            'Retorna o Status do retorno
            reader = XmlRetNfeStatusServico.GetElementsByTagName("cStat")
            ' cStat is read as text and stored unchanged.
            Cstat = reader(0).InnerText

            'Retorna a Mensagem de Retorno
            reader = XmlRetNfeStatusServico.GetElementsByTagName("xMotivo")
            ' xMotivo is required in the same way as the elements above.
            MsgRetorno = reader(0).InnerText

            'Retorna o Codigo da UF
            reader = XmlRetNfeStatusServico.GetElementsByTagName("cUF")
            ' This is the state code returned by the service, which can be compared with the UF
            ' that was sent.
            codUF = reader(0).InnerText

            'Retorna a data  e Hora do Recebimento e Horario
            reader = XmlRetNfeStatusServico.GetElementsByTagName("dhRecbto")
            ' dhRecbto is the last required element; everything after it is optional or
            ' formatting.
            dhRecbto = reader(0).InnerText

            ' Replacing "T" turns an ISO-style timestamp such as yyyy-MM-ddTHH:mm:ss into
            ' yyyy-MM-dd HH:mm:ss, a form CDate can read.
            dhRecbto = dhRecbto.Replace("T", " ")
            ' CDate parses with the current culture settings. A value it cannot read throws, and
            ' the outer Catch then returns False.
            dhRecbto = Format(CDate(dhRecbto), "dd/MM/yyyy HH:mm:ss")

            ' tMed is optional. When it is missing, the exception is swallowed, tMed keeps its
            ' previous value and the call still succeeds.
            Try
                'Retorna o Tempo de Média de Espera (Soh para Status de Producao)
                reader = XmlRetNfeStatusServico.GetElementsByTagName("tMed")
                tMed = reader(0).InnerText
            Catch EX As Exception
            End Try
            ' True means only that the reply was received and parsed; the service's actual state
            ' is in Cstat and MsgRetorno.
            Return (True)
        Catch ex As Exception
            ' This catches network, SOAP, certificate and parsing exceptions, including a missing
            ' reply element, and stores only the exception's message text.
            MsgErro = ex.Message
            Return (False)
        End Try
    End Function


#End Region
End Class
End Namespace
