' Queries an electronic-invoice status web service for a chosen state and environment, and exposes
' the parsed answer through simple string properties. StatusServico does all the work in a fixed
' order. It picks a SOAP proxy class by state, obtains a client certificate from a file or from
' the user's certificate store, and optionally checks its expiry. It then picks the endpoint URL
' by environment, state and contingency flag, builds the header and the consStatServ request, and
' calls the service. Finally it unwraps the reply and copies its elements into the backing fields.
' Callers read the properties after StatusServico returns, and must read MsgErro only when it
' returns False.
Imports System.IO

Imports System.Xml
Imports System.Security.Cryptography.X509Certificates

Namespace NFeStatus3G
''' <summary>
''' Classe WS_NfeStatus3G responsável pela comunicação      
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WS_NfeStatus3G
    Implements INFeStatus3

    ''' <summary>
    ''' Backing fields are written only by StatusServico and never reset at the start of a call, so
    ''' a value from an earlier call survives until a later call overwrites it. This one receives
    ''' the cStat element text.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    ''' <summary>
    ''' Set on every path where StatusServico returns False and never cleared on success, so after a
    ''' True result it may still hold an older message.
    ''' </summary>
    Private mvarMsgErro As String
    ''' <summary>
    ''' Receives the certificate's expiration string on each call that gets past the certificate
    ''' checks, whether or not AlertaCertificado is set.
    ''' </summary>
    Private mvarVencimento_Certificado As String
    Private mvarstrVersao As String
    Private mvarcUF As String
    ''' <summary>
    ''' Holds the reply's dhRecbto after reformatting to day-first text, not the raw XML value.
    ''' </summary>
    Private mvardhRecbto As String
    ''' <summary>
    ''' Filled only when the reply carries a tMed element; otherwise it keeps whatever a previous
    ''' call left here.
    ''' </summary>
    Private mvartMed As String


    ''' <summary>
    ''' Exposes the verAplic text of the last successful reply, not a version chosen by the caller.
    ''' </summary>
    Public Property strVersao() As String Implements INFeStatus3.strVersao
        Get
            strVersao = mvarstrVersao
        End Get
        Set(value As String)
            mvarstrVersao = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes the first cUF element found in the reply.
    ''' </summary>
    Public Property codUF() As String Implements INFeStatus3.codUF
        Get
            codUF = mvarcUF
        End Get
        Set(value As String)
            mvarcUF = value
        End Set
    End Property

    Public Property dhRecbto() As String Implements INFeStatus3.dhRecbto
        Get
            dhRecbto = mvardhRecbto
        End Get
        Set(value As String)
            mvardhRecbto = value
        End Set
    End Property

    Public Property tMed() As String Implements INFeStatus3.tMed
        Get
            tMed = mvartMed
        End Get
        Set(value As String)
            mvartMed = value
        End Set
    End Property




    Public Property Vencimento_Certificado() As String Implements INFeStatus3.Vencimento_Certificado
        Get
            Vencimento_Certificado = mvarVencimento_Certificado
        End Get
        Set(value As String)
            mvarVencimento_Certificado = value
        End Set
    End Property


    Public Property MsgErro() As String Implements INFeStatus3.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(value As String)
            mvarMsgErro = value
        End Set
    End Property

    Public Property strAmbiente() As String Implements INFeStatus3.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(value As String)
            mvarAmbiente = value
        End Set
    End Property


    Public Property MsgRetorno() As String Implements INFeStatus3.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(value As String)
            mvarMsgRetorno = value
        End Set
    End Property


    Public Property Cstat() As String Implements INFeStatus3.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(value As String)
            mvarCstat = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only after the service replied and every required element was parsed into the
    ''' properties; every False result leaves a reason in MsgErro. A1 reads a certificate file with
    ''' its password, and A3 reads the current user's personal store, either by subject name or
    ''' through a selection dialog. AlertaCertificado enables the expiry checks. Contigencia
    ''' redirects the call to a contingency endpoint.
    ''' </summary>
    Public Function StatusServico(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean, ByVal AlertaCertificado As Boolean) As Boolean Implements INFeStatus3.StatusServico
        ' Declared As Object so the same later code can set Url, nfeCabecMsgValue and
        ' ClientCertificates on whichever proxy class the Select picks; these members are resolved
        ' at run time by late binding.
        Dim wsStatusServico As Object
        Dim wsCabecMsg As Object
        Dim xmlStatusServico As New XmlDocument()
        ' True means the chosen proxy exposes nfeStatusServicoNF2, and False means it exposes
        ' nfeStatusServicoNF; the call near the end branches on this.
        Dim Versao As Boolean
        ' Kept as a variable because the homologation contingency branch reuses the address
        ' assigned here by the homologation block.
        Dim Url_URL_SVRS As String = ""
        Dim strRetorno As String = ""
        '          
        Select Case UF
            ' With Contigencia False, BA gets its own proxy, PR gets the version-3 proxy, and
            ' every other state falls to the version-2 proxy in Case Else.
            Case MyEnum.C_UF.BA And Contigencia = False
                wsStatusServico = New NfeStatusServico3_BA.NfeStatusServico
                wsCabecMsg = New NfeStatusServico3_BA.nfeCabecMsg
                Versao = False
            Case MyEnum.C_UF.PR And Contigencia = False
                wsStatusServico = New NfeStatusServico3.NfeStatusServico3
                wsCabecMsg = New NfeStatusServico3.nfeCabecMsg
                Versao = False
            Case Else
                wsStatusServico = New NfeStatusServico2.NfeStatusServico2
                wsCabecMsg = New NfeStatusServico2.nfeCabecMsg
                Versao = True
        End Select
        '
        Try
            ' Placeholder certificate, replaced by the A1 or A3 branch; a TpCertificado that
            ' matches neither leaves it empty.
            Dim oCertificado As New X509Certificate2
            '
            If TpCertificado = TipoCertificado.A1 Then
                ' Checked before loading so a missing or empty path returns a readable message
                ' instead of a loader exception, and no network call is made.
                If File.Exists(ArquivoCertificado_A1) = False Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" + ArquivoCertificado_A1 + ")"
                    Return False
                End If
                ' Loads the certificate file with its password; a wrong password throws, and the
                ' outer Catch turns that into MsgErro.
                oCertificado = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                '>> Atribui o Certificado Digital A3 (A carga é realizada pela Senha do Certificado)
                oCertificado = New X509Certificate2
                ' "MY" is the personal store of the current Windows user, and OpenExistingOnly
                ' keeps the store from being created when it is absent.
                Dim cLoja As New X509Store("MY", StoreLocation.CurrentUser)
                Dim certCollection As X509Certificate2Collection
                Dim certEscolhidos As X509Certificate2Collection
                cLoja.Open(OpenFlags.OpenExistingOnly)
                Dim certValidos As X509Certificate2Collection = cLoja.Certificates
                ' Keeps only certificates whose validity period contains the current time;
                ' validOnly False means the chain is not verified.
                certValidos = certValidos.Find(X509FindType.FindByTimeValid, DateTime.Now, False) ' Certificados com validade OK
                ' Narrows the set to certificates whose key usage includes digital signature, so
                ' the dialog and the name search offer only signing certificates.
                certCollection = certValidos.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)   ' Apenas certificados que podem fazer assinaturas
                If NomeCertificado_A3 = "" Then ' Se não foi informado o nome do certificado entao lista todos os certificados
                    ' Shows a modal selection dialog limited to one choice; closing it without a
                    ' choice yields an empty collection, which is handled below.
                    certEscolhidos = X509Certificate2UI.SelectFromCollection(certCollection, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Mycommerce" & vbCrLf & _
                        "                                                                                Empresa Exemplo (00) 0000-0000", X509SelectionFlag.SingleSelection)
                    If certEscolhidos.Count = 0 Then
                        oCertificado.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    Else
                        oCertificado = certEscolhidos.Item(0)
                    End If
                Else ' se foi informado o nome do certificado então ...
                    ' The name must match the whole subject distinguished name of a certificate in
                    ' the filtered set, not just its common name.
                    certEscolhidos = certCollection.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If certEscolhidos.Count = 0 Then
                        MsgErro = "O Certificado informado: " + vbCrLf + "**//" + vbCrLf + NomeCertificado_A3 + vbCrLf + "**//" + vbCrLf + "É Inválido"
                        oCertificado.Reset()
                        Return False
                    Else
                        oCertificado = certEscolhidos.Item(0)
                    End If
                    cLoja.Close()
                End If
            End If
            ' Both expiry checks run only when AlertaCertificado is True; otherwise an expired
            ' certificate still goes to the service.
            If AlertaCertificado = True Then
                ' The expiration string is parsed back with CDate, so the comparison follows the
                ' current culture's date format.
                If CDate(oCertificado.GetExpirationDateString()) < Now Then
                    MsgErro = "O seu Certificado Expirou em " & oCertificado.GetExpirationDateString()
                    Return False
                End If
                ' Takes the issuer's first component without its three-character prefix. For
                ' example, "CN=AC Exemplo, O=X" gives PosVirgula = 14, then "CN=AC Exemplo", then "AC
                ' Exemplo".
                Dim PosVirgula As Integer = InStr(oCertificado.Issuer, ",", CompareMethod.Text)
                Dim autoridade As String = Mid(oCertificado.Issuer, 1, PosVirgula - 1)
                autoridade = Mid(autoridade, 4, Len(autoridade))
                ' Counts whole days from now until expiry. For example, 10 days left gives 10 ≤
                ' 15, so the warning is shown, but execution continues and the call still proceeds
                ' once OK is pressed.
                If DateDiff(DateInterval.Day, Now, CType(oCertificado.GetExpirationDateString(), Date)) <= 15 Then
                    ' faltam 15 dias ou menos para expirar o certificado
                    MsgBox("Atenção a Validade do seu Certificado Digital irá Expirar em " & vbCrLf & _
                            oCertificado.GetExpirationDateString() & " > Restam " & DateDiff(DateInterval.Day, Now, CType(oCertificado.GetExpirationDateString(), Date)) & " Dia(s)" & vbCrLf & vbCrLf & _
                            "Impossibilitando-o de Realizar as Operações com a NF-e" & vbCrLf & vbCrLf & _
                            "Entrar em Contato com a Certificadora:" & vbCrLf & _
                            autoridade & vbCrLf & _
                            "e Solicitar a Renovação", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Atenção")
                End If
            End If
            ' Recorded here so the caller can see the expiry date even when no alert was
            ' requested.
            Vencimento_Certificado = oCertificado.GetExpirationDateString()
            '>> Informa ao Servidor o protocolo de segurança a utilizar
            If UF = MyEnum.C_UF.PR Then
                ' ServicePointManager is process-wide, so this protocol choice also applies to
                ' every later connection the process makes, not just this call.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls
            End If
            '>> Define a URL de comunicação com o Servidor de Serviços
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                ' Each If is independent and at most one matches a given UF; a state not listed
                ' keeps the Url the proxy was constructed with.
                If UF = MyEnum.C_UF.AM Then : wsStatusServico.Url = "https://nfe.sefaz.am.gov.br/services2/services/NfeStatusServico2" : End If
                If UF = MyEnum.C_UF.BA Then : wsStatusServico.Url = "https://nfe.sefaz.ba.gov.br/webservices/NfeStatusServico/NfeStatusServico.asmx" : End If
                If UF = MyEnum.C_UF.CE Then : wsStatusServico.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/NfeStatusServico2?wsdl" : End If
                If UF = MyEnum.C_UF.GO Then : wsStatusServico.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeStatusServico2?wsdl" : End If
                If UF = MyEnum.C_UF.MG Then : wsStatusServico.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/NfeStatus2" : End If
                If UF = MyEnum.C_UF.MS Then : wsStatusServico.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/NfeStatusServico2" : End If
                If UF = MyEnum.C_UF.MT Then : wsStatusServico.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeStatusServico2?wsdl" : End If
                If UF = MyEnum.C_UF.PE Then : wsStatusServico.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeStatusServico2?wsdl" : End If
                If UF = MyEnum.C_UF.PR Then : wsStatusServico.Url = "https://nfe.fazenda.pr.gov.br/nfe/NFeStatusServico3?wsdl" : End If
                If UF = MyEnum.C_UF.RS Then : wsStatusServico.Url = "https://nfe.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx" : End If
                If UF = MyEnum.C_UF.SP Then : wsStatusServico.Url = "https://nfe.fazenda.sp.gov.br/ws/nfestatusservico2.asmx" : End If
                '
                ' estados que ainda não possuem um web-service próprio ..
                '
                If UF = MyEnum.C_UF.PA Then : wsStatusServico.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx" : End If
                If UF = MyEnum.C_UF.MA_SVAN Then : wsStatusServico.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx" : End If

                ' The shared virtual-authority address used by the states listed below in
                ' production.
                Url_URL_SVRS = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                ' usam o Ambiente da Sefaz Virtual (SVRS) 
                If UF = MyEnum.C_UF.AC_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.AP_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.DF_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.ES Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.PB_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.RJ_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.RO_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.RN_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.SC_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.SE_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.TO_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.PI_SRVS Then : wsStatusServico.Url = Url_URL_SVRS : End If
            End If
            ' Mirrors the production block with homologation addresses; it also overwrites
            ' Url_URL_SVRS, which the homologation contingency branch relies on.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                If UF = MyEnum.C_UF.AM Then : wsStatusServico.Url = "https://homnfe.sefaz.am.gov.br/services2/services/NfeStatusServico2" : End If
                If UF = MyEnum.C_UF.BA Then : wsStatusServico.Url = "https://hnfe.sefaz.ba.gov.br/webservices/NfeStatusServico/NfeStatusServico.asmx" : End If
                If UF = MyEnum.C_UF.CE Then : wsStatusServico.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeStatusServico2?wsdl" : End If
                If UF = MyEnum.C_UF.GO Then : wsStatusServico.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeStatusServico2?wsdl" : End If
                If UF = MyEnum.C_UF.MG Then : wsStatusServico.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeStatusServico2" : End If
                If UF = MyEnum.C_UF.MS Then : wsStatusServico.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeStatusServico2" : End If
                If UF = MyEnum.C_UF.MT Then : wsStatusServico.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeStatusServico2?wsdl" : End If
                If UF = MyEnum.C_UF.PE Then : wsStatusServico.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeStatusServico2?wsdl" : End If
                If UF = MyEnum.C_UF.PR Then : wsStatusServico.Url = "https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeStatusServico3?wsdl" : End If
                If UF = MyEnum.C_UF.RS Then : wsStatusServico.Url = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx" : End If
                If UF = MyEnum.C_UF.SP Then : wsStatusServico.Url = "https://homologacao.nfe.fazenda.sp.gov.br/ws/nfestatusservico2.asmx" : End If
                    '
                    ' estados que ainda não possuem um web-service próprio ..
                    '
                If UF = MyEnum.C_UF.PA Then : wsStatusServico.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx" : End If
                If UF = MyEnum.C_UF.MA_SVAN Then : wsStatusServico.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx" : End If

                ' Must run before the contingency branch below, whose "RS" case reads this value.
                Url_URL_SVRS = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                ' usam o Ambiente da Sefaz Virtual (SVRS) 
                If UF = MyEnum.C_UF.AC_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.AP_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.DF_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.ES Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.PB_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.RJ_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.RO_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.RN_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.SC_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.SE_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.TO_SVRS Then : wsStatusServico.Url = Url_URL_SVRS : End If
                If UF = MyEnum.C_UF.PI_SRVS Then : wsStatusServico.Url = Url_URL_SVRS : End If
            End If
            '    ' Nova Contigencia SCAN - 31/01/2011
            '
            If (Ambiente = MyEnum.TP_Ambiente.Homologacao) And (Contigencia = True) Then
                ' Contingency overrides any per-state URL chosen above. A default contingency
                ' address is set first, then replaced when Sefaz_Contigencia for this UF returns
                ' "AN" or "RS".
                wsStatusServico.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeStatusServico2/NfeStatusServico2.asmx"
                If Sefaz_Contigencia(UF) = "AN" Then
                    wsStatusServico.Url = "https://hom.svc.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx"
                ElseIf Sefaz_Contigencia(UF) = "RS" Then
                    ' Reuses the homologation address stored by the block above rather than a
                    ' literal.
                    wsStatusServico.Url = Url_URL_SVRS
                End If
            End If

            If (Ambiente = MyEnum.TP_Ambiente.Producao) And (Contigencia = True) Then
                ' Same override for production; here the "RS" case uses a literal address because
                ' Url_URL_SVRS already holds the homologation value at this point.
                wsStatusServico.Url = "https://www.scan.fazenda.gov.br/NFeStatusServico2/NFeStatusServico2.asmx"

                If Sefaz_Contigencia(UF) = "AN" Then
                    wsStatusServico.Url = "https://www.svc.fazenda.gov.br/NfeStatusServico2/NfeStatusServico2.asmx"
                ElseIf Sefaz_Contigencia(UF) = "RS" Then
                    wsStatusServico.Url = "https://nfe.svrs.rs.gov.br/ws/NfeStatusServico/NfeStatusServico2.asmx"
                End If
            End If

            ' The header announces data version 3.10 and the state code, matching the versao
            ' attribute of the request body built below.
            wsCabecMsg.versaoDados = "3.10"
            wsCabecMsg.cUF = UF

            ' The header is attached to the proxy before the call; clearing the local variable
            ' only drops this reference.
            wsStatusServico.nfeCabecMsgValue = wsCabecMsg
            wsCabecMsg = Nothing
            '>> Define o Conteúdo do XML

            xmlStatusServico.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
                                     "<consStatServ xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & _
                                     " versao=" & Chr(34) & "3.10" & Chr(34) & ">" & _
                                     "<tpAmb>" & Ambiente & "</tpAmb>" & _
                                     "<cUF>" & [UF] & "</cUF>" & _
                                     "<xServ>STATUS</xServ></consStatServ>")

            ' The certificate goes into the proxy's client certificates so the HTTPS connection
            ' can authenticate the caller with it.
            wsStatusServico.ClientCertificates.Add(oCertificado)
            If Versao = True Then
                ' The proxy returns an XML node, and only its inner markup is kept, so the reply's
                ' own root element is lost and is rebuilt below.
                strRetorno = wsStatusServico.nfeStatusServicoNF2(xmlStatusServico).InnerXml
            ElseIf Versao = False Then
                strRetorno = wsStatusServico.nfeStatusServicoNF(xmlStatusServico).InnerXml
            End If
            ' Xml do Retorno da Consulta
            strRetorno = strRetorno.Replace(" xmlns=" + Chr(34) + "http://www.portalfiscal.inf.br/nfe" + Chr(34), "")

            ' Wraps the inner markup in one retConsStatServ root so LoadXml gets a single-rooted
            ' document. For example, "<tpAmb>2</tpAmb><cStat>…</cStat>" becomes "<retConsStatServ
            ' versao="3.10" xmlns="…"><tpAmb>2</tpAmb><cStat>…</cStat></retConsStatServ>".
            strRetorno = "<retConsStatServ versao=" + Chr(34) + "3.10" + Chr(34) + " xmlns=" + Chr(34) + "http://www.portalfiscal.inf.br/nfe" + Chr(34) + ">" + strRetorno
            strRetorno = strRetorno + "</retConsStatServ>"
            Dim xmlDoc As New XmlDocument
            Dim nNodeList As XmlNodeList

            xmlDoc.LoadXml(strRetorno)

            ' Each lookup takes the first match by tag name. If an element is missing, Item(0) is
            ' Nothing and InnerText throws into the outer Catch. Properties assigned before that
            ' point keep their new values, even though the method returns False.
            nNodeList = xmlDoc.GetElementsByTagName("tpAmb")
            strAmbiente = nNodeList.Item(0).InnerText

            nNodeList = xmlDoc.GetElementsByTagName("verAplic")
            strVersao = nNodeList.Item(0).InnerText

            nNodeList = xmlDoc.GetElementsByTagName("cStat")
            Cstat = nNodeList.Item(0).InnerText

            nNodeList = xmlDoc.GetElementsByTagName("xMotivo")
            MsgRetorno = nNodeList.Item(0).InnerText

            nNodeList = xmlDoc.GetElementsByTagName("cUF")
            codUF = nNodeList.Item(0).InnerText

            nNodeList = xmlDoc.GetElementsByTagName("dhRecbto")
            dhRecbto = nNodeList.Item(0).InnerText
            ' A value shaped yyyy-MM-ddTHH:mm:ss becomes yyyy-MM-dd HH:mm:ss so CDate can parse
            ' it, and is then reformatted as dd/MM/yyyy HH:mm:ss.
            dhRecbto = dhRecbto.Replace("T", " ")
            dhRecbto = Format(CDate(dhRecbto), "dd/MM/yyyy HH:mm:ss")

            ' tMed is treated as optional: a missing element is swallowed here, so it does not
            ' fail the whole call, and the old tMed stays.
            Try
                nNodeList = xmlDoc.GetElementsByTagName("tMed")
                tMed = nNodeList.Item(0).InnerText
            Catch ex As Exception

            End Try
            '
            Return True
        Catch ex As Exception
            ' Any failure from the certificate, the network, the SOAP call or the reply parsing
            ' ends here with only the exception message kept.
            MsgErro = ex.Message
            Return False
        End Try
    End Function




End Class
End Namespace
