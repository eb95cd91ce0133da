' Sends a prepared electronic-invoice batch XML to a state authorization web service and exposes
' the reply through properties. EnviaLote first checks IDLiberacao against a code derived from the
' emitter CNPJ in the file. It then gets an X509 certificate from a PFX file or the user's store
' and chooses the endpoint from UF, environment and contingency. Finally it calls the late-bound
' proxy and copies cStat, xMotivo, nRec and dhRecbto into the backing fields. Any failure returns
' False with MsgErro set, and the values stay on the instance between calls.
Imports System.Xml
Imports NFe_GalbeVan.MyEnum
Imports System.Security.Cryptography.X509Certificates
Imports System.IO

<System.Runtime.InteropServices.ClassInterface(
    System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class Ws_nfeEnvia_Lote3G : Implements INFeEnvia3
    ''' <summary>
    ''' Backing fields for the interface properties. EnviaLote writes Cstat, MsgRetorno, Nrecibo and
    ''' dhRecbto as it reads a reply, and MsgErro on failure. Nothing here resets them, so a failed
    ''' call can leave values from an earlier call in place.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarNRecibo As String
    Private mvarMsgErro As String
    Private mvardhRecbto As String

    Public Sub New()

    End Sub
    Public Property dhRecbto() As String Implements INFeEnvia3.dhRecbto
        Get
            dhRecbto = mvardhRecbto
        End Get
        Set(ByVal value As String)
            mvardhRecbto = value
        End Set
    End Property
    Public Property Nrecibo() As String Implements INFeEnvia3.Nrecibo
        Get
            Nrecibo = mvarNRecibo
        End Get
        Set(ByVal value As String)
            mvarNRecibo = value
        End Set
    End Property

    Public Property strAmbiente() As String Implements INFeEnvia3.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property
    Public Property MsgRetorno() As String Implements INFeEnvia3.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property
    Public Property MsgErro() As String Implements INFeEnvia3.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the text of the first cStat element in the reply; this class does not interpret it.
    ''' </summary>
    Public Property Cstat() As String Implements INFeEnvia3.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the service call completes and all four reply elements are read.
    ''' Every early check and every exception yields False with MsgErro explaining why, and callers
    ''' read the results through the properties afterwards.
    ''' </summary>
    Public Function EnviaLote(ByVal UF As MyEnum.C_UF, ByVal Ambiente As MyEnum.TP_Ambiente,
                                  ByVal TpCertificado As TipoCertificado,
                                  ByVal Certificado_A1 As String, ByVal SenhaCertificado_A1 As String,
                                  ByVal NomeCertificado_A3 As String, ByVal ArquivoLote As String,
                                  ByVal Contigencia As Boolean, ByVal IDLiberacao As String) _
        As Boolean Implements INFeEnvia3.EnviaLote
        'Recebe:
        'Certificado_A1 >> nome e caminho do certificado __ Se A1
        'SenhaCertificado_A1 >> senha do certificado __ Se A1
        'IDLiberacao >> ID fornecido junto com o CNPJ
        'ArquivoLote >> Caminho + NomedoArquivoXML [Deve estar pronto para inicio da Transmissao]
        Dim retorno As String = ""
        Dim SefazVirtual As String = ""
        ' Declared Object so it can hold either generated proxy class. Url, ClientCertificates,
        ' nfeCabecMsgValue and nfeAutorizacaoLote are resolved at run time, so a missing member
        ' surfaces only as an exception in the Catch.
        Dim wsNfe As Object
        Dim Cabecalho As Object
        Try
            If UF = (MyEnum.C_UF.PR And Contigencia = False) Then 'PR
                wsNfe = New NFeRecepcao3_PR.NfeAutorizacao3
                Cabecalho = New NFeRecepcao3_PR.nfeCabecMsg
            Else
                wsNfe = New NFeRecepcao3.NfeAutorizacao
                Cabecalho = New NFeRecepcao3.nfeCabecMsg
            End If

            'Verificar Codigo de Liberacao
            Dim xnumEmpresa As String, TextoNumEmpresa As String
            ' The batch is loaded once, and this same DocLote is later sent whole to the service,
            ' so the file must already be in its final form.
            Dim LeitorLote As New XmlTextReader(ArquivoLote)
            Dim DocLote As New XmlDocument : DocLote.Load(LeitorLote) : LeitorLote.Close()

            ' Takes a 40-character window starting at the first <emit> and reads the 14 characters
            ' after <CNPJ> inside it. For example, "<emit><CNPJ>" is 12 characters, so a 14-digit
            ' CNPJ directly after it ends at character 26, within the window. If <emit> is absent,
            ' InStr returns 0 and Mid rejects a start of 0, which lands in the Catch.
            TextoNumEmpresa = Mid(DocLote.InnerXml, InStr(DocLote.InnerXml, "<emit>", CompareMethod.Text), 40)
            xnumEmpresa = Mid(TextoNumEmpresa, InStr(TextoNumEmpresa, "<CNPJ>", CompareMethod.Text) + 6, 14)

            ' The release check runs before any certificate prompt or network call, so a mismatch
            ' fails with only MsgErro changed.
            If Not IDLiberacao = mdlGeral.CodigoLiberacao(xnumEmpresa) Then
                MsgErro = "Código de Liberação Inválido"
                Return False
            End If

            'INICIO PROCESSO DE TRANSMISSAO
            '1)--Pegando X509Cert
            Dim Cert As New X509Certificate2
            ' A TpCertificado that is neither A1 nor A3 matches no Case and leaves Cert as the
            ' empty certificate created above.
            Select Case TpCertificado
                Case TipoCertificado.A1
                    ' Checked before loading so a missing file gets its own message instead of a
                    ' constructor exception.
                    If Not File.Exists(Certificado_A1) Then
                        MsgErro = "Arquivo de Certificado não Encontrado (" & Certificado_A1 & ")"
                        Return False
                    End If
                    ' Loads the PFX/PKCS#12 file with its password; a wrong password or unreadable
                    ' file throws into the Catch.
                    Cert = New X509Certificate2(Certificado_A1, SenhaCertificado_A1)
                Case TipoCertificado.A3
                    'Insere Certificado Digital no WebService
                    Cert = New X509Certificate2
                    ' Applies the same filtering as PegaCertificadoA3.CarregaNome: the current
                    ' user's personal store, certificates valid now, and the digital-signature
                    ' usage. The False argument on Find skips chain validation.
                    Dim st As New X509Store("MY", StoreLocation.CurrentUser)
                    st.Open(OpenFlags.OpenExistingOnly)
                    'guarda os certificados(childs) q estao no repositorio.
                    Dim Certificados As X509Certificate2Collection = st.Certificates
                    'filtrando pela validade
                    Certificados = Certificados.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                    'filtra pelo uso do certificado
                    Dim CertificadosAssinatura As X509Certificate2Collection =
                            Certificados.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                    ' An empty name opens the blocking selection dialog. Any other name must equal
                    ' a filtered certificate's subject distinguished name, such as the string
                    ' CarregaNome returns.
                    If NomeCertificado_A3 = "" Then
                        'abre tela para o usuário escolher o certificado.
                        Dim Selecionados As X509Certificate2Collection =
                                X509Certificate2UI.SelectFromCollection(CertificadosAssinatura, "Certificado(s) Digital(is) disponível(is)",
                                                             "Selecione o Certificado Digital para uso no sistema Exemplo Sistemas (00) 0000-0000",
                                                             X509SelectionFlag.SingleSelection)
                        If Selecionados.Count = 0 Then
                            Cert.Reset()
                            MsgErro = "Nenhum Certificado foi escolhido"
                            Return False
                        End If
                        'Extrai certificado selecionado.
                        Cert = Selecionados(0)
                    Else
                        ' If several filtered certificates share that subject, the first one in
                        ' the collection is used.
                        Dim Selecionados As X509Certificate2Collection = CertificadosAssinatura.Find(X509FindType.FindBySubjectDistinguishedName,
                                                                      NomeCertificado_A3, False)
                        If Selecionados.Count = 0 Then
                            MsgErro = "O Certificado informado: " & vbCrLf &
                                "**//" & vbCrLf &
                                NomeCertificado_A3 & vbCrLf &
                                 "**//" & vbCrLf &
                                "É Inválido"
                            Cert.Reset()
                            Return False
                        End If
                        Cert = Selecionados(0)
                        st.Close()
                    End If
            End Select

            'Consta em Producao?
            If Ambiente = TP_Ambiente.Producao Then
                ' Each UF test is a separate If, so only the matching branch assigns Url, and a UF
                ' with no branch keeps the proxy's default address. The contingency blocks below
                ' run afterwards and replace whatever is set here.
                If UF = MyEnum.C_UF.AM Then
                    wsNfe.Url = "https://nfe.sefaz.am.gov.br/services2/services/NfeAutorizacao"
                End If
                If UF = MyEnum.C_UF.BA Then
                    wsNfe.Url = "https://nfe.sefaz.ba.gov.br/webservices/NfeAutorizacao/NfeAutorizacao.asmx"
                End If
                If UF = MyEnum.C_UF.CE Then
                    'não consta em contigencia sefaz virtual
                    wsNfe.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/NfeAutorizacao?wsdl"
                End If
                If UF = MyEnum.C_UF.GO Then
                    wsNfe.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeAutorizacao?wsdl"
                End If
                If UF = MyEnum.C_UF.MG Then
                    wsNfe.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/NfeAutorizacao"
                End If
                If UF = MyEnum.C_UF.MS Then
                    wsNfe.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/NfeAutorizacao"
                End If
                If UF = MyEnum.C_UF.MT Then
                    wsNfe.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeAutorizacao?wsdl"
                End If

                If UF = MyEnum.C_UF.PE Then
                    wsNfe.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeAutorizacao?wsdl"
                End If
                If UF = MyEnum.C_UF.PR Then
                    'não consta em contigencia sefaz virtual
                    wsNfe.Url = "https://nfe.fazenda.pr.gov.br/nfe/NFeAutorizacao3?wsdl"
                End If
                If UF = MyEnum.C_UF.RS Then
                    'não consta em contigencia sefaz virtual
                    wsNfe.Url = "https://nfe.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx"
                End If
                If UF = MyEnum.C_UF.SP Then
                    wsNfe.Url = "https://nfe.fazenda.sp.gov.br/ws/nfeautorizacao.asmx"
                End If

                ' SefazVirtual serves both the shared-service states below and, later, the
                ' production contingency block for an RS result, which depends on this assignment
                ' having run in the same call.
                SefazVirtual = "https://nfe.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx"
                If UF = MyEnum.C_UF.AC_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.AL_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.AP_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.DF_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.ES Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.PB_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.RJ_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.RO_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.RN_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.SC_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.SE_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.TO_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.PI_SRVS Then
                    wsNfe.Url = SefazVirtual
                End If

                If UF = MyEnum.C_UF.MA_SVAN Then
                    wsNfe.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeAutorizacao/NfeAutorizacao.asmx"
                End If
                If UF = MyEnum.C_UF.PA Then
                    wsNfe.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeAutorizacao/NfeAutorizacao.asmx"
                End If

            End If
            'Consta em Homologacao?
            If Ambiente = TP_Ambiente.Homologacao Then
                If UF = MyEnum.C_UF.AM Then
                    wsNfe.Url = "https://homnfe.sefaz.am.gov.br/services2/services/NfeAutorizacao"
                End If
                If UF = MyEnum.C_UF.BA Then
                    wsNfe.Url = "https://hnfe.sefaz.ba.gov.br/webservices/NfeAutorizacao/NfeAutorizacao.asmx"
                End If
                If UF = MyEnum.C_UF.CE Then
                    'não consta em contingencia sefaz virtual
                    wsNfe.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeAutorizacao?wsdl"
                End If
                If UF = MyEnum.C_UF.GO Then
                    wsNfe.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeAutorizacao?wsdl"
                End If
                If UF = MyEnum.C_UF.MG Then
                    wsNfe.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeAutorizacao"
                End If
                If UF = MyEnum.C_UF.MS Then
                    wsNfe.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeAutorizacao"
                End If
                If UF = MyEnum.C_UF.MT Then
                    wsNfe.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeAutorizacao?wsdl"
                End If
                If UF = MyEnum.C_UF.PR Then
                    'não consta em contingencia sefaz virtual
                    wsNfe.Url = "https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeAutorizacao3?wsdl"
                End If
                If UF = MyEnum.C_UF.PE Then
                    wsNfe.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeAutorizacao?wsdl"
                End If
                If UF = MyEnum.C_UF.RS Then
                    'não consta em contingencia sefaz virtual
                    wsNfe.Url = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx"
                End If
                If UF = MyEnum.C_UF.SP Then
                    wsNfe.Url = "https://homologacao.nfe.fazenda.sp.gov.br/ws/nfeautorizacao.asmx"
                End If

                ' Reassigned for homologation, so in each environment SefazVirtual holds that
                ' environment's shared address.
                SefazVirtual = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx"
                If UF = MyEnum.C_UF.AC_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.AL_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.AP_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.DF_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.ES Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.PB_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.RJ_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.RO_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.RN_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.SC_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.SE_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.TO_SVRS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.PI_SRVS Then
                    wsNfe.Url = SefazVirtual
                End If
                If UF = MyEnum.C_UF.PA Then
                    wsNfe.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeAutorizacao/NfeAutorizacao.asmx"
                End If
                If UF = MyEnum.C_UF.MA_SVAN Then
                    'não consta em contingencia sefaz virtual
                    wsNfe.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeAutorizacao/NfeAutorizacao.asmx"
                End If
            End If

            'ambiente Homologacao EM contigencia
            If Ambiente = TP_Ambiente.Homologacao And Contigencia Then
                ' Sets a default address, then the result of mdlGeral.Sefaz_Contigencia(UF)
                ' switches to the AN or RS service; any other result keeps the default. Because
                ' this block runs after the per-UF blocks, it overrides them whenever Contigencia
                ' is True.
                wsNfe.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeRecepcao2/NfeRecepcao2.asmx"
                If mdlGeral.Sefaz_Contigencia(UF) = "AN" Then
                    wsNfe.Url = "https://hom.svc.fazenda.gov.br/NfeAutorizacao/NfeAutorizacao.asmx"
                ElseIf mdlGeral.Sefaz_Contigencia(UF) = "RS" Then
                    wsNfe.Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/NfeAutorizacao/NFeAutorizacao.asmx"
                End If
            End If

            'ambiente PRODUCAO EM contigencia
            If Ambiente = TP_Ambiente.Producao And Contigencia Then
                ' Follows the same pattern for production; the RS case takes SefazVirtual, which
                ' at this point holds the production shared address.
                wsNfe.Url = "https://www.svc.fazenda.gov.br/NfeRecepcao2/NfeRecepcao2.asmx"
                If mdlGeral.Sefaz_Contigencia(UF) = "AN" Then
                    wsNfe.Url = "https://www.svc.fazenda.gov.br/NfeAutorizacao/NfeAutorizacao.asmx"
                ElseIf mdlGeral.Sefaz_Contigencia(UF) = "RS" Then
                    wsNfe.Url = SefazVirtual
                End If
            End If

            '3)informando versaoDados e Cuf
            Cabecalho.versaoDados = "3.10"
            ' The header version is fixed at 3.10, the same version written into the rebuilt reply
            ' root below. cUF takes the UF enum's value, converted at run time.
            Cabecalho.cUF = UF

            '4) Passando o namespace para o webservice
            wsNfe.nfeCabecMsgValue = Cabecalho

            '5) Enviando o XML para o WebService
            Cabecalho = Nothing

            ' Attaches the chosen certificate to the proxy so it is presented as the client
            ' certificate on the HTTPS request.
            wsNfe.ClientCertificates.Add(Cert)
            Dim retornoWS As Object
            ' The reply is used late-bound through InnerXml, so only its child markup is kept.
            retornoWS = wsNfe.nfeAutorizacaoLote(DocLote)

            '6)Pode ser necessário para alguns WebServices (Acre fez isso)
            'que retira este trecho, parece que está validando a resposta
            retorno = retornoWS.InnerXml
            ' Strips each default-namespace declaration from the reply's children and wraps them
            ' in a single retEnviNFe root that declares that namespace. For example, <cStat
            ' xmlns="...">x</cStat><nRec xmlns="...">y</nRec> becomes <retEnviNFe versao="3.10"
            ' xmlns="..."><cStat>x</cStat><nRec>y</nRec></retEnviNFe>. The unprefixed names are
            ' then found by GetElementsByTagName.
            retorno = retorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            retorno = "<retEnviNFe versao=""3.10"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" + retorno
            retorno += "</retEnviNFe>"
            'Definindo a Evnt que vai pegar a resposta
            Dim Oretorno As New XmlDocument
            Oretorno.LoadXml(retorno)

            'Pegar dados da Resposta
            Dim XmlNos As XmlNodeList
            ' XmlNos(0) is Nothing when a tag is absent, so a reply without cStat, xMotivo, nRec
            ' or dhRecbto throws on InnerText. Because the properties are assigned in order, a
            ' missing nRec still leaves Cstat and MsgRetorno updated from this reply.
            XmlNos = Oretorno.GetElementsByTagName("cStat")
            Cstat = XmlNos(0).InnerText

            XmlNos = Oretorno.GetElementsByTagName("xMotivo")
            MsgRetorno = XmlNos(0).InnerText

            XmlNos = Oretorno.GetElementsByTagName("nRec")
            Nrecibo = XmlNos(0).InnerText

            XmlNos = Oretorno.GetElementsByTagName("dhRecbto")
            dhRecbto = XmlNos(0).InnerText
            ' Replacing the T separator lets CDate parse the timestamp under the current culture.
            ' Format then rewrites it as day/month/year with 24-hour time, and an unparseable
            ' value throws into the Catch.
            dhRecbto = dhRecbto.Replace("T", " ")
            dhRecbto = Format(CDate(dhRecbto), "dd/MM/yyyy HH:mm:ss")

            Return True

        Catch ex As Exception
            ' MsgRetorno may hold this reply's xMotivo or a value left from an earlier call, since
            ' it is not cleared at the start.
            MsgErro = ex.Message & vbCrLf & MsgRetorno
            Return False
        End Try
    End Function

End Class
