' Queries a state tax web service for the processing result of an invoice batch sent earlier,
' identified by its 15-character receipt number. Consulta picks a SOAP proxy by state and loads a
' client certificate, either from a password-protected file or from the current user's personal
' store. It then points the proxy at the production or homologation endpoint for that state and
' sends a consReciNFe request. The reply is rewrapped into a retConsReciNFe document, and its raw
' text, environment and status code are stored in the properties for the caller to read. On a
' failure Consulta returns False and leaves a message in MsgErro.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' With ClassInterfaceType.None no class interface is generated for COM, so COM callers reach these
''' members only through INFCeConsultaLote.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WS_NFCeConsulta_Lote
    Implements INFCeConsultaLote

#Region " Propriedades "

    ''' <summary>
    ''' Backing fields for the four properties. Consulta writes MsgRetorno, strAmbiente and Cstat
    ''' after a reply and MsgErro on failure. None is reset at the start of a call, so a field the
    ''' current call does not write keeps an earlier call's value.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarMsgErro As String

    Public Property MsgErro() As String Implements INFCeConsultaLote.MsgErro
        Get
            Return mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property
    Public Property strAmbiente() As String Implements INFCeConsultaLote.strAmbiente
        Get
            Return mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property
    Public Property MsgRetorno() As String Implements INFCeConsultaLote.MsgRetorno
        Get
            Return mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property
    Public Property Cstat() As String Implements INFCeConsultaLote.Cstat
        Get
            Return mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

#End Region

#Region " Metodo Executor de Consulta "


    ''' <summary>
    ''' Returns True only when the service answered and both tpAmb and cStat were read from the
    ''' reply. Any exception thrown along the way, including the receipt check, is caught at the end
    ''' and turned into False with MsgErro set.
    ''' </summary>
    Public Function Consulta(ByVal UF As MyEnum.C_UF, _
                             ByVal NRecibo As String, _
                             ByVal Ambiente As MyEnum.TP_Ambiente, _
                             ByVal TpCertificado As TipoCertificado, _
                             ByVal ArquivoCertificado_A1 As String, _
                             ByVal SenhaCertificado_A1 As String, _
                             ByVal NomeCertificado_A3 As String, _
                             ByVal Contigencia As Boolean) As Boolean Implements INFCeConsultaLote.Consulta


        Dim strParSaida As String = ""
        Dim sRetornoWS As String

        Try

            ' Both proxies are held as Object, so Url, nfeCabecMsgValue, ClientCertificates and
            ' the query methods are resolved by late binding at run time. A member the chosen
            ' proxy lacks fails only when reached and lands in the Catch.
            Dim servico As Object
            Dim cabec As Object
            Dim _servicoSVRS As Boolean
            ' PR uses its own proxy whose query method is nfeRetAutorizacao. Every other state
            ' goes through the NfeRetAutorizacao proxy. _servicoSVRS picks the method to call
            ' further down.
            If UF = MyEnum.C_UF.PR Then
                servico = New NFeRetRecepcao_PR.NfeRetAutorizacao3
                cabec = New NFeRetRecepcao_PR.nfeCabecMsg
                _servicoSVRS = False
            Else
                servico = New NFeRetRecepcao3.NfeRetAutorizacao
                cabec = New NFeRetRecepcao3.nfeCabecMsg
                _servicoSVRS = True
            End If

            'validando numero do lote que foi enviado
            If NRecibo.Length <> 15 Then
                ' This raise is caught by the Catch below, so Consulta returns False with "Número
                ' do Lote é Inválido" in MsgErro. For example, receipts of 14 or 16 characters
                ' fail and one of 15 passes. A Nothing receipt throws on Length and is caught the
                ' same way.
                Err.Raise("001", "Lote", "Número do Lote é Inválido")
            End If

            'Selecionar o Certificado Digital
            Dim oCert As New X509Certificate2
            ' An A1 certificate is read from the file with its password, and a wrong password or
            ' unreadable file throws into the Catch. A missing file returns False at once with the
            ' path in MsgErro. A3 certificates come from the current user's personal store
            ' instead.
            If TpCertificado = TipoCertificado.A1 Then
                If Not System.IO.File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                Else
                    oCert = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
                End If
            ElseIf TpCertificado = TipoCertificado.A3 Then

                oCert = New X509Certificate2

                Dim osstore As New X509Store("MY", StoreLocation.CurrentUser)
                ' OpenExistingOnly makes Open throw rather than create the store when it does not
                ' exist.
                osstore.Open(OpenFlags.OpenExistingOnly)

                Dim Certificados As X509Certificate2Collection = osstore.Certificates
                ' FindByTimeValid compares against the local time now, so only certificates whose
                ' validity period covers this moment remain.
                Certificados = Certificados.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                ' The list offered or searched below holds the store certificates valid now that
                ' have digital signature key usage.
                Dim osCertCollectionSEF As X509Certificate2Collection = Certificados.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                ' An empty name shows the system certificate picker limited to the filtered list.
                ' Otherwise the name is matched against each certificate's subject distinguished
                ' name and no dialog appears.
                If NomeCertificado_A3 = "" Then
                    'Seleciona o Certificado Digital
                    Dim x509Collection = X509Certificate2UI.SelectFromCollection(osCertCollectionSEF, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Mycommerce" & vbCrLf & _
                                                                                "                                                                                Exemplo Sistemas (00) 0000-0000", X509SelectionFlag.SingleSelection)

                    ' The picker returns an empty collection when the user cancels or the list is
                    ' empty. With SingleSelection it holds at most one certificate, which is taken
                    ' as Item(0).
                    If x509Collection.Count = 0 Then
                        oCert.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    Else
                        oCert = x509Collection.Item(0)
                    End If
                Else
                    'Captura Certificado Específico
                    Dim osCertCollection As X509Certificate2Collection = osCertCollectionSEF.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If osCertCollection.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        oCert.Reset()
                        Return False
                    Else
                        ' If several filtered certificates share the distinguished name, the first
                        ' in the collection is used.
                        oCert = osCertCollection.Item(0)
                    End If
                    osstore.Close()
                End If

            End If


            'Endereço do WebServices
            If Ambiente = MyEnum.TP_Ambiente.Producao Then

                ' The endpoint depends on both environment and UF, and each If assigns only when
                ' its UF matches. A UF absent from the lists, or an Ambiente that is neither
                ' value, leaves Url as the proxy already had it.
                If UF = MyEnum.C_UF.AM Then
                    servico.Url = "https://nfce.sefaz.am.gov.br/nfce-services/services/NfeRetAutorizacao"
                End If

                If UF = MyEnum.C_UF.CE Then
                    servico.Url = ""
                End If

                If UF = MyEnum.C_UF.GO Then
                    servico.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeRetAutorizacao?wsdl"
                End If

                If UF = MyEnum.C_UF.MG Then
                    servico.Url = ""
                End If

                If UF = MyEnum.C_UF.MS Then
                    servico.Url = "https://nfce.fazenda.ms.gov.br/producao/services2/NfeRetAutorizacao"
                End If

                If UF = MyEnum.C_UF.MT Then
                    servico.Url = "https://nfce.sefaz.mt.gov.br/nfcews/services/NfeRetAutorizacao?wsdl"
                End If

                If UF = MyEnum.C_UF.PR Then
                    servico.Url = "https://nfce.fazenda.pr.gov.br/nfce/NFeRetAutorizacao3?wsdl"
                End If

                If UF = MyEnum.C_UF.RS Then
                    servico.Url = "https://nfce.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx"
                End If

                If UF = MyEnum.C_UF.SP Then
                    servico.Url = "https://nfce.fazenda.sp.gov.br/ws/nferetautorizacao.asmx"
                End If

                'Estados que utilizam o webServices da SVRS
                strParSaida = "https://nfce.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx"

                ' Every UF from here to the end of the block gets the one shared SVRS production
                ' address held in strParSaida. For example, UF = BA in production ends with that
                ' shared address.
                If UF = MyEnum.C_UF.AC_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.AL_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.AP_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.BA Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.DF_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.ES Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.MA_SVAN Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.PA Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.PB_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.PE Then
                    ' The lowercase url still reaches the Url property because late-bound member
                    ' lookup in Visual Basic ignores case.
                    servico.url = strParSaida
                End If

                If UF = MyEnum.C_UF.PI_SRVS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.RJ_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.RN_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.RO_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.RR_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.SC_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.SE_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.TO_SVRS Then
                    servico.Url = strParSaida
                End If

            End If

            ' This block mirrors the production one UF by UF with test addresses. strParSaida is
            ' reassigned to the shared SVRS homologation address before the SVRS group.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then

                If UF = MyEnum.C_UF.AM Then
                    servico.Url = "https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeRetAutorizacao"
                End If

                If UF = MyEnum.C_UF.CE Then
                    servico.Url = ""
                End If

                If UF = MyEnum.C_UF.GO Then
                    servico.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeRetAutorizacao?wsdl"
                End If

                If UF = MyEnum.C_UF.MG Then
                    servico.Url = ""
                End If

                If UF = MyEnum.C_UF.MS Then
                    servico.Url = "https://homologacao.nfce.fazenda.ms.gov.br/homologacao/services2/NfeRetAutorizacao"
                End If

                If UF = MyEnum.C_UF.MT Then
                    servico.Url = "https://homologacao.sefaz.mt.gov.br/nfcews/services/Nferetautorizacao"
                End If

                If UF = MyEnum.C_UF.PR Then
                    servico.Url = "https://homologacao.nfce.fazenda.pr.gov.br/nfce/NFeRetAutorizacao3"
                End If

                If UF = MyEnum.C_UF.RS Then
                    servico.Url = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx"
                End If

                If UF = MyEnum.C_UF.SP Then
                    servico.Url = "https://homologacao.nfce.fazenda.sp.gov.br/ws/nferetautorizacao.asmx"
                End If


                'Estados que utilizam o webServices da SVRS
                strParSaida = "https://nfce-homologacao.svrs.rs.gov.br/ws/NfeRetAutorizacao/NFeRetAutorizacao.asmx"

                If UF = MyEnum.C_UF.AC_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.AL_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.AP_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.BA Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.DF_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.ES Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.MA_SVAN Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.PA Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.PB_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.PE Then
                    servico.url = strParSaida
                End If

                If UF = MyEnum.C_UF.PI_SRVS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.RJ_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.RN_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.RO_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.RR_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.SC_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.SE_SVRS Then
                    servico.Url = strParSaida
                End If

                If UF = MyEnum.C_UF.TO_SVRS Then
                    servico.Url = strParSaida
                End If
            End If

            ' The header carries schema version 3.10 and the UF enum as cUF and is attached to the
            ' proxy before the call. Setting the local to Nothing afterwards does not detach it,
            ' because the proxy keeps its own reference.
            cabec.versaoDados = "3.10"
            cabec.cUF = UF
            servico.nfeCabecMsgValue = cabec
            cabec = Nothing

            Dim xmlGerado As New XmlDocument
            ' Concatenating the Ambiente enum with & writes its numeric value into tpAmb, and
            ' NRecibo goes in as given. The version 3.10 matches the one sent in the header.
            xmlGerado.LoadXml("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & _
                              "<consReciNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""3.10"">" & _
                                  "<tpAmb>" & Ambiente & "</tpAmb>" & _
                                  "<nRec>" & NRecibo & "</nRec>" & _
                              "</consReciNFe>")


            'Adiciona o Certificado ao Serviço
            servico.ClientCertificates.Add(oCert)

            If _servicoSVRS = True Then
                ' InnerXml drops the returned element's own tags and keeps only its children as
                ' text, which is why a root element is rebuilt below.
                sRetornoWS = servico.nfeRetAutorizacaoLote(xmlGerado).InnerXml
            Else
                sRetornoWS = servico.nfeRetAutorizacao(xmlGerado).InnerXml
            End If

            'Gravar os dados de retorno
            sRetornoWS = sRetornoWS.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            ' The children lose their own namespace declarations and are wrapped in one root that
            ' declares the namespace once. For example, "<tpAmb>2</tpAmb><cStat>…</cStat>" becomes
            ' "<retConsReciNFe versao="3.10"
            ' xmlns="…"><tpAmb>2</tpAmb><cStat>…</cStat></retConsReciNFe>".
            sRetornoWS = "<retConsReciNFe versao=""3.10"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & sRetornoWS

            sRetornoWS = sRetornoWS & "</retConsReciNFe>"

            ' MsgRetorno is stored before parsing. If the rebuilt text then fails to load or lacks
            ' tpAmb or cStat, Consulta returns False while MsgRetorno already holds the reply.
            MsgRetorno = sRetornoWS

            xmlGerado = Nothing

            Dim OxmlDoc As New XmlDocument
            Dim OxmlNode As XmlNodeList

            ' LoadXml throws when the rebuilt string is not well-formed, and the Catch turns that
            ' into False.
            OxmlDoc.LoadXml(sRetornoWS)

            'Ambiente
            OxmlNode = OxmlDoc.GetElementsByTagName("tpAmb")
            ' GetElementsByTagName searches the whole document at any depth, and Item(0) is the
            ' first match in document order. With no match Item(0) is Nothing, and reading
            ' InnerText throws into the Catch.
            strAmbiente = OxmlNode.Item(0).InnerText

            'cStatus
            OxmlNode = OxmlDoc.GetElementsByTagName("cStat")
            ' The same first-match rule applies, so when the reply holds several cStat elements,
            ' the one appearing earliest in the text is the value stored.
            Cstat = OxmlNode.Item(0).InnerText

            Return True

        Catch ex As Exception
            ' ex.Message carries the description given to Err.Raise, a certificate loading error,
            ' a failure from the web service call or a parsing error. Cstat and strAmbiente are
            ' not written on this path.
            MsgErro = ex.Message
            Return False
        End Try

    End Function

#End Region

End Class
