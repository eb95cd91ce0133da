' Queries a Brazilian NF-e authorization web service for the processing result of a batch,
' identified by its 15-character receipt number. Consulta picks a SOAP proxy by UF, loads a client
' certificate from a PFX file (A1) or the current user's store (A3), and chooses the endpoint from
' UF, environment and contingency. It then sends a consReciNFe request and parses the reply.
' Results are left in the properties rather than returned: MsgRetorno, strAmbiente, Cstat and
' MsgErro. Nothing clears them at the start of a call, so callers should check the Boolean result
' before reading them.
Imports NFe_GalbeVan.MyEnum
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml

''' <summary>
''' ClassInterfaceType.None means COM clients reach this class only through the INFeConsultaLote3
''' interface it implements, not through a generated class interface.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class WS_NFeConsulta_Lote3G
    Implements INFeConsultaLote3

    ''' <summary>
    ''' Backing stores for the output properties; Consulta writes them through the properties and
    ''' nothing resets them between calls.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarMsgErro As String

    ''' <summary>
    ''' Returns True only when a reply was received and both tpAmb and cStat were read from it.
    ''' Every failure returns False with MsgErro set, either directly or through the Catch, which
    ''' also receives errors raised with Err.Raise and any exception from the late-bound proxy
    ''' calls.
    ''' </summary>
    Public Function Consulta(UF As C_UF, NRecibo As String, Ambiente As TP_Ambiente, TpCertificado As TipoCertificado, ArquivoCertificado_A1 As String, SenhaCertificado_A1 As String, NomeCertificado_A3 As String, Contigencia As Boolean) As Boolean Implements INFeConsultaLote3.Consulta
        ' Declared As Object so either proxy type can be driven through late binding; member names
        ' are resolved only at run time, so a misspelt member surfaces as an exception caught
        ' below.
        Dim oNFe As Object
        Dim oCabec As Object
        Dim cx509Certificate2 As X509Certificate2
        Dim retorno As String
        Dim xmlConsSitNFE As XmlDocument
        Dim MyStores As X509Store
        Dim Certificados As X509Certificate2Collection
        Dim CertificadosAssinatura As X509Certificate2Collection
        Dim xmlRetorno As XmlDocument

        Dim oDadosTPAMB As XmlNodeList
        Dim oDadosCodRet As XmlNodeList


        Dim sUrlRecepcao As String = ""

        Try

            ' The PR branch creates the PR-specific proxy types; the MT branch and Case Else both
            ' create the NFeRetRecepcao3 types. The same case expressions choose the operation
            ' name again when the request is sent, so both Select blocks must stay in step.
            Select Case UF
                Case C_UF.PR And Not Contigencia
                    oNFe = New NFeRetRecepcao_PR.NfeRetAutorizacao3
                    oCabec = New NFeRetRecepcao_PR.nfeCabecMsg
                Case C_UF.MT And Not Contigencia
                    oNFe = New NFeRetRecepcao3.NfeRetAutorizacao
                    oCabec = New NFeRetRecepcao3.nfeCabecMsg
                Case Else
                    oNFe = New NFeRetRecepcao3.NfeRetAutorizacao
                    oCabec = New NFeRetRecepcao3.nfeCabecMsg
            End Select

            ' A receipt of any length other than 15 raises error 1, which the Catch turns into a
            ' False return with the raised description in MsgErro. A Nothing receipt fails here
            ' too with a null reference and also ends in the Catch.
            If NRecibo.Length <> 15 Then
                Err.Raise(CInt("001"), "Lote", "Número do Lote é Inválido")
            End If

            cx509Certificate2 = New X509Certificate2

            ' If TpCertificado is neither A1 nor A3, the empty certificate created above is the
            ' one attached to the request.
            If TpCertificado = TipoCertificado.A1 Then

                If Not System.IO.File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If

                ' Loads the PFX file with its password; a wrong password throws and is reported
                ' through the Catch.
                cx509Certificate2 = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)

            ElseIf TpCertificado = TipoCertificado.A3 Then

                cx509Certificate2 = New X509Certificate2

                ' OpenExistingOnly makes Open throw if the personal store does not exist, instead
                ' of creating it.
                MyStores = New X509Store("MY", StoreLocation.CurrentUser)
                MyStores.Open(OpenFlags.OpenExistingOnly)

                With MyStores.Certificates
                    ' Two-step filter: first only certificates valid at the current time, then
                    ' among those only ones whose key usage includes digital signature.
                    Certificados = .Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                    CertificadosAssinatura = Certificados.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                End With

                If NomeCertificado_A3 = "" Then

                    ' With no name supplied, the user picks from the filtered list in a
                    ' single-selection dialog; cancelling yields an empty collection, handled just
                    ' below.
                    Certificados = X509Certificate2UI.SelectFromCollection(CertificadosAssinatura, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Sistema Orbix" & vbCrLf & "                                                                                Orbix Informática", X509SelectionFlag.SingleSelection)

                    If Certificados.Count = 0 Then
                        cx509Certificate2.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    Else
                        cx509Certificate2 = Certificados(0)
                    End If

                Else

                    ' Matching is against the whole subject distinguished name, so passing only
                    ' part of it, such as the CN alone, finds nothing.
                    Certificados = CertificadosAssinatura.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)

                    If Certificados.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        cx509Certificate2.Reset()
                        Return False
                    Else
                        cx509Certificate2 = Certificados(0)
                    End If

                    MyStores.Close()

                End If

            End If

            '--------------------------------------------------------------------------------------------------------------------------
            'AMBIENTE DE PRODUÇÃO
            '--------------------------------------------------------------------------------------------------------------------------

            If Ambiente = TP_Ambiente.Producao Then
                ' Each UF with its own authorizer gets a dedicated URL; a UF that no If matches
                ' keeps whatever Url the proxy already had.
                If UF = C_UF.AM Then oNFe.Url = "https://nfe.sefaz.am.gov.br/services2/services/NfeRetAutorizacao?wsdl"
                If UF = C_UF.BA Then oNFe.Url = "https://nfe.sefaz.ba.gov.br/webservices/NfeRetAutorizacao/NfeRetAutorizacao.asmx"
                If UF = C_UF.CE Then oNFe.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/NfeRetAutorizacao?wsdl"
                If UF = C_UF.GO Then oNFe.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeRetAutorizacao?wsdl"
                If UF = C_UF.MG Then oNFe.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/NfeRetAutorizacao"
                If UF = C_UF.MS Then oNFe.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/NfeRetAutorizacao?wsdl"
                If UF = C_UF.MT Then oNFe.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeRetAutorizacao?wsdl"
                If UF = C_UF.PE Then oNFe.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeRetAutorizacao?wsdl"
                If UF = C_UF.PR Then oNFe.Url = "https://nfe.fazenda.pr.gov.br/nfe/NFeRetAutorizacao3?wsdl"
                If UF = C_UF.RS Then oNFe.Url = "https://nfe.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx"
                If UF = C_UF.SP Then oNFe.Url = "https://nfe.fazenda.sp.gov.br/ws/NFeRetAutorizacao.asmx"
                '--------------------------------------------------------------------------------------------------------------------------

                sUrlRecepcao = "https://nfe.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx"

                ' These UFs share the SVRS endpoint held in sUrlRecepcao. The contingency block
                ' below reads that variable, so it must be assigned before that block runs.
                If UF = C_UF.AC_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.AL_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.AP_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.DF_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.ES Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.PB_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.RJ_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.RO_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.SC_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.SE_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.TO_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.RN_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.PI_SRVS Then oNFe.Url = sUrlRecepcao
                ' MA and PA both go to the SEFAZ Virtual endpoint.
                If UF = C_UF.MA_SVAN Then oNFe.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeRetAutorizacao/NFeRetAutorizacao.asmx"
                If UF = C_UF.PA Then oNFe.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeRetAutorizacao/NFeRetAutorizacao.asmx"
            End If

            '--------------------------------------------------------------------------------------------------------------------------
            'AMBIENTE DE HOMOLOGAÇÃO
            '--------------------------------------------------------------------------------------------------------------------------

            If Ambiente = TP_Ambiente.Homologacao Then
                If UF = C_UF.AM Then oNFe.Url = "https://homnfe.sefaz.am.gov.br/services2/services/NfeRetAutorizacao?wsdl"
                If UF = C_UF.BA Then oNFe.Url = "https://hnfe.sefaz.ba.gov.br/webservices/NFeRetAutorizacao/NFeRetAutorizacao.asmx"
                If UF = C_UF.CE Then oNFe.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeRetAutorizacao?wsdl"
                If UF = C_UF.GO Then oNFe.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeRetAutorizacao?wsdl"
                If UF = C_UF.MG Then oNFe.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeRetAutorizacao?wsdl"
                If UF = C_UF.MS Then oNFe.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeRetAutorizacao?wsdl"
                If UF = C_UF.MT Then oNFe.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeRetAutorizacao?wsdl"
                If UF = C_UF.PR Then oNFe.Url = "https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeRetAutorizacao3"
                If UF = C_UF.PE Then oNFe.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeRetAutorizacao?wsdl"
                If UF = C_UF.RS Then oNFe.Url = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx"
                If UF = C_UF.SP Then oNFe.Url = "https://homologacao.nfe.fazenda.sp.gov.br/ws/NFeRetAutorizacao.asmx"

                ' Replaces the production SVRS value only when Ambiente is Homologacao, so for
                ' either environment the contingency block reads the SVRS URL of that same
                ' environment.
                sUrlRecepcao = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx"

                If UF = C_UF.AC_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.AL_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.AP_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.DF_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.ES Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.PB_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.RJ_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.RO_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.SC_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.SE_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.TO_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.RN_SVRS Then oNFe.Url = sUrlRecepcao
                If UF = C_UF.PI_SRVS Then oNFe.Url = sUrlRecepcao

                If UF = C_UF.MA_SVAN Then oNFe.Url = "https://hom.sefazvirtual.fazenda.gov.br/NFeRetAutorizacao/NFeRetAutorizacao.asmx"
                If UF = C_UF.PA Then oNFe.Url = "https://hom.sefazvirtual.fazenda.gov.br/NFeRetAutorizacao/NFeRetAutorizacao.asmx"

            End If

            '-------------------------------------------------------------------------------------------------------------------
            'AMBIENTE DE CONTIGENCIA
            '-------------------------------------------------------------------------------------------------------------------

            If Ambiente = TP_Ambiente.Homologacao And Contigencia = True Then

                ' In contingency the UF-based URL is discarded. SCAN is the starting value,
                ' replaced by the SVC-AN address when Sefaz_Contigencia(UF) returns "AN", or by
                ' sUrlRecepcao when it returns "RS"; any other result keeps SCAN. Example:
                ' Homologacao with "RS" ends on the homologation SVRS URL assigned above.
                oNFe.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeRetRecepcao2/NfeRetRecepcao2.asmx"

                If Sefaz_Contigencia(UF) = "AN" Then
                    oNFe.Url = "https://hom.svc.fazenda.gov.br/NfeRetAutorizacao/NfeRetAutorizacao.asmx"
                ElseIf Sefaz_Contigencia(UF) = "RS" Then
                    oNFe.Url = sUrlRecepcao
                End If

            End If

            If Ambiente = TP_Ambiente.Producao And Contigencia = True Then

                ' Production counterpart of the block above, with the same override order.
                oNFe.Url = "https://www.scan.fazenda.gov.br/NfeRetRecepcao2/NfeRetRecepcao2.asmx"

                If Sefaz_Contigencia(UF) = "AN" Then
                    oNFe.Url = "https://www.svc.fazenda.gov.br/NfeRetAutorizacao/NfeRetAutorizacao.asmx"
                ElseIf Sefaz_Contigencia(UF) = "RS" Then
                    oNFe.Url = sUrlRecepcao
                End If

            End If

            '-------------------------------------------------------------------------------------------------------------------

            oCabec.versaoDados = "3.10"
            ' The header carries the UF enum as its state code and layout version 3.10. It is
            ' attached to the proxy before the call, and the local reference is then dropped.
            oCabec.cUF = UF
            oNFe.nfeCabecMsgValue = oCabec

            oCabec = Nothing

            xmlConsSitNFE = New XmlDocument
            ' Ambiente is concatenated as its underlying numeric value, so tpAmb holds the enum's
            ' number; the receipt is inserted exactly as given.
            xmlConsSitNFE.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
                                  "<consReciNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""3.10"">" & _
                                  "<tpAmb>" & Ambiente & "</tpAmb>" & _
                                  "<nRec>" & NRecibo & "</nRec>" & _
                                  "</consReciNFe>")

            ' The chosen certificate is presented on the HTTPS connection, so it must be added
            ' before the web method is invoked.
            oNFe.ClientCertificates.Add(cx509Certificate2)

            ' PR calls nfeRetAutorizacao, every other branch nfeRetAutorizacaoLote. Only InnerXml
            ' of the returned node is kept, which drops that node's own outer element.
            Select Case UF
                Case C_UF.PR And Not Contigencia
                    Dim oRetorno = oNFe.nfeRetAutorizacao(xmlConsSitNFE)
                    retorno = oRetorno.InnerXml

                Case C_UF.MT And Not Contigencia
                    Dim oRetorno = oNFe.nfeRetAutorizacaoLote(xmlConsSitNFE)
                    retorno = oRetorno.InnerXml
                Case Else
                    Dim oRetorno = oNFe.nfeRetAutorizacaoLote(xmlConsSitNFE)
                    retorno = oRetorno.InnerXml
            End Select

            ' Child elements under a namespaced parent carry their own portalfiscal xmlns in
            ' InnerXml. Stripping it and wrapping everything in one retConsReciNFe root that
            ' declares it once gives a single document. For example <tpAmb
            ' xmlns="...">2</tpAmb><cStat xmlns="...">104</cStat> becomes <retConsReciNFe
            ' ...><tpAmb>2</tpAmb><cStat>104</cStat></retConsReciNFe>.
            retorno = retorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            retorno = "<retConsReciNFe versao=""3.10"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & retorno
            retorno = retorno & "</retConsReciNFe>"

            ' Stored before parsing, so the reply text stays available to the caller even if
            ' LoadXml or the lookups below fail.
            MsgRetorno = retorno

            xmlConsSitNFE = Nothing
            xmlRetorno = New XmlDocument

            xmlRetorno.LoadXml(retorno)

            ' GetElementsByTagName searches the whole document, so index 0 is the first tpAmb in
            ' document order. If there is none, the indexer yields Nothing and reading InnerText
            ' throws into the Catch.
            oDadosTPAMB = xmlRetorno.GetElementsByTagName("tpAmb")
            strAmbiente = oDadosTPAMB(0).InnerText

            oDadosCodRet = xmlRetorno.GetElementsByTagName("cStat")
            ' Likewise the first cStat in document order, with the same failure path when absent.
            Cstat = oDadosCodRet(0).InnerText

            Return True

        Catch ex As Exception
            ' Assigning to the function name sets the return value to False; execution then leaves
            ' at End Function.
            Consulta = False
            MsgErro = ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Set on every failure path in Consulta and never cleared on success, so a message from an
    ''' earlier call can remain.
    ''' </summary>
    Public Property MsgErro As String Implements INFeConsultaLote3.MsgErro
        Get
            Return mvarMsgErro
        End Get
        Set(value As String)
            mvarMsgErro = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the tpAmb text read from the reply, not the Ambiente argument passed in.
    ''' </summary>
    Property strAmbiente() As String Implements INFeConsultaLote3.strAmbiente
        Get
            Return mvarAmbiente
        End Get
        Set(value As String)
            mvarAmbiente = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the wrapped reply XML as a string, set even when later parsing fails.
    ''' </summary>
    Property MsgRetorno() As String Implements INFeConsultaLote3.MsgRetorno
        Get
            Return mvarMsgRetorno
        End Get
        Set(value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    ''' <summary>
    ''' The first cStat value from the reply, kept as text.
    ''' </summary>
    Property Cstat() As String Implements INFeConsultaLote3.Cstat
        Get
            Return mvarCstat
        End Get
        Set(value As String)
            mvarCstat = value
        End Set
    End Property

End Class
