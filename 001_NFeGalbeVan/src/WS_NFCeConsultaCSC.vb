' Queries a state tax service for an issuer's CSC codes over SOAP with a client certificate, and
' exposes the outcome through properties. ConsultarCSC first obtains a certificate, either from a
' file opened with its password (A1) or from the current user's personal store (A3), by dialog or
' by subject name. It then picks the endpoint for AM or GO by environment, fills the nfeCabecMsg
' header, builds an admCscNFCe request with indOp 1 and the CNPJ root, and calls
' CscNFCe.admCscNFCe. The reply is rewrapped into a namespaced admCscNFCe document, from which
' tpAmb and cStat are read, and failures return False with the reason in MsgErro.
Imports System.Xml
Imports System.Security.Cryptography
Imports NFe_GalbeVan.NFCeConsultaCSC
Imports System.Security.Cryptography.X509Certificates


<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)>
Public Class WS_NFCeConsultaCSC
    Implements INFCeConsultaCSC

    ''' <summary>
    ''' Callers read the outcome here after ConsultarCSC. Cstat, strAmbiente and MsgRetorno are set
    ''' only on success, MsgErro only on failure, and none of them is cleared at the start, so
    ''' values from an earlier call remain.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarMsgErro As String
    Private mvarVencimento_Certificado As String

    Private mvarstrVersao As String
    Private mvarcUF As String
    Private mvardhRecbto As String
    Private mvartMed As String
    Private mvarUTC As String

    Public Property MsgErro() As String Implements INFCeConsultaCSC.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal Value As String)
            mvarMsgErro = Value
        End Set
    End Property

    Public Property strAmbiente() As String Implements INFCeConsultaCSC.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal Value As String)
            mvarAmbiente = Value
        End Set
    End Property

    Public Property MsgRetorno() As String Implements INFCeConsultaCSC.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal Value As String)
            mvarMsgRetorno = Value
        End Set
    End Property

    Public Property Cstat() As String Implements INFCeConsultaCSC.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal Value As String)
            mvarCstat = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True whenever a reply was received and parsed, even when cStat reports a rejection,
    ''' so callers must check Cstat. UF and Ambiente feed both the endpoint choice and the request
    ''' content.
    ''' </summary>
    Public Function ConsultarCSC(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal CNPJ As String) As Boolean Implements INFCeConsultaCSC.ConsultarCSC


        '=================================================================================
        '	Para maiores informações consultar o site: 
        ' http://portalnfe.fazenda.mg.gov.br/extra/formularios/Mnfe_webservices_extra.pdf
        '=================================================================================


        '==================================================
        'Declaração das variaveis
        '==================================================
        Dim m_XmlDoc As New XmlDocument

        Dim m_nodelist As XmlNodeList
        Dim mStrRetorno As String = ""

        Dim wsCsc = New NFe_GalbeVan.NFCeConsultaCSC.CscNFCe

        Dim cabec = New NFe_GalbeVan.NFCeConsultaCSC.nfeCabecMsg
        '=================================================================================

        Try
            Dim objCerts As New X509Certificate2
            ' For A1 the file must exist before it is loaded; a wrong password makes the
            ' constructor throw, which ends in the Catch with False.
            If TpCertificado = TipoCertificado.A1 Then
                'Se o certificado existe
                If System.IO.File.Exists(ArquivoCertificado_A1) = False Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If
                objCerts = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                objCerts = New X509Certificate2
                Dim XStoreMy As New X509Store("MY", StoreLocation.CurrentUser)
                XStoreMy.Open(OpenFlags.OpenExistingOnly)
                Dim xcollection As X509Certificate2Collection = XStoreMy.Certificates

                ' Keeps only certificates that are valid now and then only those whose key usage
                ' allows digital signature; both filters run before either the dialog or the name
                ' lookup.
                xcollection = xcollection.Find(X509FindType.FindByTimeValid, DateTime.Now, False)

                Dim certsAssinatura As X509Certificate2Collection = xcollection.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                ' An empty name shows a single-selection dialog; otherwise the name must match a
                ' certificate's full subject distinguished name.
                If NomeCertificado_A3 = "" Then
                    Dim certsEscolhidos As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(certsAssinatura, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Mycommerce" & vbCrLf & "                                                                                Sistemas Exemplo (00) 0000-0000", X509SelectionFlag.SingleSelection)
                    If certsEscolhidos.Count = 0 Then
                        objCerts.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    End If
                    ' With single selection, the first item is the chosen certificate.
                    objCerts = certsEscolhidos.Item(0)
                Else
                    Dim certsEscolhidos As X509Certificate2Collection = certsAssinatura.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If certsEscolhidos.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        objCerts.Reset()
                        Return False
                    End If
                    objCerts = certsEscolhidos.Item(0)
                    XStoreMy.Close()
                End If
            End If

            ' Only AM and GO get an endpoint here; any other UF keeps the URL set by the CscNFCe
            ' constructor.
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                Select Case UF
                    Case MyEnum.C_UF.AM
                        wsCsc.Url = "https://nfce.sefaz.am.gov.br/nfce-services/services/CscNFCe"
                    Case MyEnum.C_UF.GO
                        wsCsc.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/CscNFCe"
                End Select
            End If

            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                Select Case UF
                    Case MyEnum.C_UF.AM
                        wsCsc.Url = "https://homnfce.sefaz.am.gov.br/nfce-services/services/CscNFCe"
                    Case MyEnum.C_UF.GO
                        wsCsc.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/CscNFCe"
                End Select
            End If

            cabec.versaoDados = "1.00"
            ' Converting the enum to String yields the member's numeric value as text, not its
            ' name; tpAmb below is built the same way from Ambiente.
            cabec.cUF = UF

            wsCsc.nfeCabecMsgValue = cabec
            ' This clears only the local variable. The header stays attached to wsCsc.
            cabec = Nothing

            Dim mXml As String = ""
            mXml = mXml & "<?xml version=""1.0"" encoding=""UTF-8"" ?>"

            mXml = mXml & "<admCscNFCe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.00"">"
            mXml = mXml & "<tpAmb>" & Ambiente & "</tpAmb>"
            mXml = mXml & "<indOp>1</indOp>"
            ' The root is the first eight characters as given. For example, 12345678000195 gives
            ' 12345678 and 12.345.678/0001-95 gives 12.345.6, while a shorter string is sent
            ' whole.
            mXml = mXml & "<raizCNPJ>" & Strings.Left(CNPJ, 8) & "</raizCNPJ>"
            mXml = mXml & "</admCscNFCe>"

            ' Loading the string into an XmlDocument turns it into the node the Bare-style call
            ' sends; a malformed string would throw here.
            m_XmlDoc.LoadXml(mXml)

            'Informa o Certificado Digital do Emissor
            wsCsc.ClientCertificates.Add(objCerts)

            ' InnerXml takes only the children of the returned node and drops that node's own
            ' element.
            mStrRetorno = wsCsc.admCscNFCe(m_XmlDoc).InnerXml

            ' Each child repeats the default namespace declaration; removing it and wrapping the
            ' children in a root that declares it once keeps them in that namespace.
            mStrRetorno = mStrRetorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")

            mStrRetorno = "<admCscNFCe versao=""1.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & mStrRetorno
            mStrRetorno = mStrRetorno & "</admCscNFCe>"

            ' Gravar Xml de Retorno...
            Dim xmlRetorno As New XmlDocument
            xmlRetorno.LoadXml(mStrRetorno)

            ' GetElementsByTagName matches the qualified name, so the default namespace does not
            ' affect it. If tpAmb or cStat is absent, item 0 is Nothing and reading InnerText
            ' throws, so the method returns False.
            m_nodelist = xmlRetorno.GetElementsByTagName("tpAmb")
            strAmbiente = m_nodelist(0).InnerText
            m_nodelist = xmlRetorno.GetElementsByTagName("cStat")
            Cstat = m_nodelist(0).InnerText

            MsgRetorno = mStrRetorno
            Return True
        Catch e As Exception
            ' Assigning the function name instead of using Return lets execution reach End
            ' Function with False. Certificate, network and SOAP failures all end here, with their
            ' message in MsgErro.
            ConsultarCSC = False
            MsgErro = e.Message
        End Try
    End Function

End Class
