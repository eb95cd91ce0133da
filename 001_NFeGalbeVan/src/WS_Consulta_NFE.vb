' Queries a tax authority web service for the status of one electronic invoice, identified by its
' access key, over HTTPS with an X.509 client certificate. Consulta does the whole job in one
' call. It resolves the certificate from a file or from the user's certificate store, picks the
' endpoint from the state and environment, builds the header and request XML, sends them through
' the NFeConsulta proxy, and reads tpAmb and cStat from the reply. Results and errors come back
' through the four properties rather than the return value, so callers read them after Consulta
' returns.
Imports System.Runtime.InteropServices

''' <summary>
''' ClassInterfaceType.None stops COM from generating a class interface, so COM clients reach these
''' members only through IConsultaNfe.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
Public Class WS_Consulta_NFE
    Implements IConsultaNfe
    ''' <summary>
    ''' Consulta overwrites these backing fields but never clears them at the start. After a failed
    ''' call, Cstat and strAmbiente still hold the previous call's values, and MsgErro keeps an old
    ''' error after a later success.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarMsgErro As String

    ''' <summary>
    ''' Returns True only when the service answered with XML containing both tpAmb and cStat. True
    ''' does not mean the invoice is valid; that status code is left in Cstat. Any exception inside
    ''' the Try is turned into False with its message in MsgErro, including a bad password, a
    ''' network failure or an unparsable reply.
    ''' </summary>
    Public Function Consulta(ByVal UF As MyEnum.C_UF, ByVal Chave As String, _
                             ByVal Ambiente As MyEnum.TP_Ambiente, _
                             ByVal TpCertificado As TipoCertificado, _
                             ByVal ArquivoCertificado_A1 As String, _
                             ByVal SenhaCertificado_A1 As String, _
                             ByVal NomeCertificado_A3 As String, _
                             ByVal Contigencia As Boolean) As Boolean Implements IConsultaNfe.Consulta


        Dim CabMsg As String = ""
        Dim Texto As String = ""
        Dim mMsgRetorno As String = ""

        ' The proxy is created before the Try, so an exception from its constructor reaches the
        ' caller instead of MsgErro.
        Dim mNfeConsulta As New NFeConsulta.NfeConsulta


        Try

            'definindo o certificado
            Dim Certificado As New Security.Cryptography.X509Certificates.X509Certificate2


            ' Certificado starts as an empty certificate object. If TpCertificado is neither A1
            ' nor A3, that empty object is what gets attached to the request.
            If TpCertificado = TipoCertificado.A1 Then
                ' Checking existence first gives a message naming the missing path. A file that
                ' exists but has a wrong password still throws in the constructor and ends in the
                ' Catch.
                If Not System.IO.File.Exists(ArquivoCertificado_A1) Then
                    Me.MsgErro = "Arquivo de Certificado não Encontrado" & " (" & ArquivoCertificado_A1 & ")"
                    Return False
                Else

                    Certificado = New Security.Cryptography.X509Certificates.X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)

                End If

                'A lista com chaves contém uma posição para cada certificado com chave privada que atende
                'os critérios de seleção.Se não houver nenhum certificado disponível que atenda
                'todos os critérios, a coleção estará vazia.

                'Mais informações em:
                'http://msdn.microsoft.com/en-us/library/system.security.cryptography.x509certificates.x509certificate2collection.find(v=vs.110).aspx

            ElseIf TpCertificado = TipoCertificado.A3 Then

                Certificado = New Security.Cryptography.X509Certificates.X509Certificate2

                ' Uses the current user's personal store. OpenExistingOnly keeps Open from
                ' creating the store when it is absent.
                Dim store As New Security.Cryptography.X509Certificates.X509Store("MY", Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)

                store.Open(Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)

                Dim certsValidos = store.Certificates
                ' Filters in two passes: first to certificates valid at this moment, then to those
                ' whose key usage includes DigitalSignature. The False argument means neither Find
                ' requires the chain to validate.
                certsValidos = certsValidos.Find(Security.Cryptography.X509Certificates.X509FindType.FindByTimeValid, Date.Now, False)
                Dim collection = certsValidos.Find(Security.Cryptography.X509Certificates.X509FindType.FindByKeyUsage, Security.Cryptography.X509Certificates.X509KeyUsageFlags.DigitalSignature, False)

                ' An empty name shows the Windows single-selection dialog, so this path needs an
                ' interactive desktop. Cancelling, or an empty filtered collection, leaves
                ' scollection with Count 0.
                If NomeCertificado_A3 = "" Then

                    Dim scollection = Security.Cryptography.X509Certificates.X509Certificate2UI.SelectFromCollection(collection,
                    "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Sistema" & vbNewLine &
                    "                                                                                Exemplo Sistemas (00) 0000-0000",
                    Security.Cryptography.X509Certificates.X509SelectionFlag.SingleSelection)

                    If scollection.Count = 0 Then
                        Certificado.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    End If

                    Certificado = scollection(0)
                Else
                    ' A non-empty name must match a certificate's full subject distinguished name,
                    ' not just a part of it. When several certificates match, the first one is
                    ' used.
                    Dim Findcollection = collection.Find(Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName,
                                                                        NomeCertificado_A3, False)


                    If Findcollection.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbNewLine & _
                                   "**//" & vbNewLine & _
                                  NomeCertificado_A3 & vbNewLine & _
                                   "**//" & vbNewLine & _
                                   "É Inválido"
                        Certificado.Reset()
                        Return False
                    End If

                    Certificado = Findcollection(0)
                    store.Close()
                End If
            End If

            ' The endpoint is chosen first by UF and then by Ambiente. Several SVRS entries share
            ' the same addresses. A UF absent from this chain leaves Url at whatever the proxy was
            ' constructed with.
            If UF = MyEnum.C_UF.BA Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://hnfe.sefaz.ba.gov.br/webservices/nfe/NfeConsulta.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://nfe.sefaz.ba.gov.br/webservices/nfe/NfeConsulta.asmx"
            ElseIf UF = MyEnum.C_UF.ES Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://hom.nfe.fazenda.gov.br/nfeconsulta/nfeconsulta.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://www.sefazvirtual.fazenda.gov.br/nfeconsulta/nfeconsulta.asmx"
            ElseIf UF = MyEnum.C_UF.MG Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://hnfe.fazenda.mg.gov.br/nfe/services/NfeConsulta"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://nfe.fazenda.mg.gov.br/nfe/services/NfeConsulta"
            ElseIf UF = MyEnum.C_UF.MS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services/NfeConsulta"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://producao.nfe.ms.gov.br/producao/services/NfeConsulta"
            ElseIf UF = MyEnum.C_UF.MT Then
                ' ServicePointManager is process-wide, so this protocol setting stays in force for
                ' every later HTTPS call in the process, including calls for other states.
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://homologacao.sefaz.mt.gov.br/nfews/NfeConsulta"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://nfe.sefaz.mt.gov.br/nfews/NfeConsulta"
            ElseIf UF = MyEnum.C_UF.PR Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://homologacao.nfe.fazenda.pr.gov.br/NFENWebServices/services/nfeConsultaNF"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://nfe.fazenda.pr.gov.br/NFENWebServices/services/nfeConsultaNF"
            ElseIf UF = MyEnum.C_UF.SP Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://homologacao.nfe.fazenda.sp.gov.br/nfeweb/services/nfeconsulta.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://nfe.fazenda.sp.gov.br/nfeweb/services/nfeconsulta.asmx"
            ElseIf UF = MyEnum.C_UF.RS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/nfeconsulta/NfeConsulta.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://nfe.sefaz.rs.gov.br/ws/nfeconsulta/NfeConsulta.asmx"
            ElseIf UF = MyEnum.C_UF.RN_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://hom.nfe.fazenda.gov.br/nfeconsulta/nfeconsulta.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://www.sefazvirtual.fazenda.gov.br/nfeconsulta/nfeconsulta.asmx"
            ElseIf UF = MyEnum.C_UF.PB_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfeconsulta/NfeConsulta.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nfeconsulta/NfeConsulta.asmx"
            ElseIf UF = MyEnum.C_UF.RJ_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfeconsulta/NfeConsulta.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nfeconsulta/NfeConsulta.asmx"
            ElseIf UF = MyEnum.C_UF.SC_SVRS Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfeconsulta/NfeConsulta.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nfeconsulta/NfeConsulta.asmx"
            ElseIf UF = MyEnum.C_UF.CE Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://nfeh.sefaz.ce.gov.br/nfe/services/NfeConsulta"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://nfe.sefaz.ce.gov.br/nfe/services/NfeConsulta"
            ElseIf UF = MyEnum.C_UF.PE Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeConsulta"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeConsulta"
            ElseIf UF = MyEnum.C_UF.GO Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://homolog.sefaz.go.gov.br/nfe/services/NfeConsulta"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then mNfeConsulta.Url = "https://nfe.sefaz.go.gov.br/nfe/services/NfeConsulta"
            ElseIf UF = MyEnum.C_UF.DF_SVRS Then

                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then mNfeConsulta.Url = "https://homolog.nfe.fazenda.df.gov.br/nfe/ServiceConsulta.asmx"
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    mNfeConsulta.Url = "https://homolog.nfe.fazenda.df.gov.br/dec/ServiceConsulta.asmx"
                End If
            End If

            'SCAN - Sistema de Contingência do Ambiente Nacional

            If Ambiente = MyEnum.TP_Ambiente.Homologacao And Contigencia Then
                ' These contingency checks run after the state selection, so when Contigencia is
                ' True they replace whatever URL the state branch set.
                mNfeConsulta.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeConsulta/NfeConsulta.asmx"
            End If

            If Ambiente = MyEnum.TP_Ambiente.Producao And Contigencia Then
                mNfeConsulta.Url = "https://www.scan.fazenda.gov.br/NfeConsulta/NfeConsulta.asmx"

            End If

            ' The header declares message version 1.02 and data version 1.07. The data version
            ' matches the versao attribute of the request body below.
            CabMsg = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" &
                    "<cabecMsg xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.02"">" &
                    "<versaoDados>1.07</versaoDados></cabecMsg>"

            ' Concatenating Ambiente with & writes the enum's underlying number as text. Chave is
            ' inserted as-is, without escaping or length checks, so it must already be the plain
            ' access key.
            Texto = "<?xml version=""1.0"" encoding=""UTF-8"" ?>" &
                        "<consSitNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.07"">" &
                        "<tpAmb>" & Ambiente & "</tpAmb>" &
                        "<xServ>CONSULTAR</xServ>" &
                        "<chNFe>" & Chave & "</chNFe></consSitNFe>"

            Dim xmlRetorno As New Xml.XmlDocument

            ' Adding the certificate to ClientCertificates makes the proxy present it for TLS
            ' client authentication on the call.
            mNfeConsulta.ClientCertificates.Add(Certificado)
            mMsgRetorno = mNfeConsulta.nfeConsultaNF(CabMsg, Texto)
            ' The raw reply is stored before parsing, so it stays available in MsgRetorno even
            ' when LoadXml or the lookups below throw.
            Me.MsgRetorno = mMsgRetorno

            xmlRetorno.LoadXml(mMsgRetorno)
            Dim noNFes As Xml.XmlNodeList

            ' Only the first matching element is read. If the reply has no tpAmb or cStat, the
            ' indexer returns Nothing, InnerText throws NullReferenceException, and the Catch
            ' turns it into False.
            noNFes = xmlRetorno.GetElementsByTagName("tpAmb")
            Me.strAmbiente = noNFes(0).InnerText

            noNFes = xmlRetorno.GetElementsByTagName("cStat")
            Me.Cstat = noNFes(0).InnerText

            Return True

        Catch ex As Exception
            ' On this path MsgRetorno may already hold the service's reply, depending on how far
            ' the Try got.
            Me.MsgErro = ex.Message

            Return False
        End Try


    End Function


    ''' <summary>
    ''' Holds the text of the last failure: either a message set by a certificate check or the
    ''' message of a caught exception.
    ''' </summary>
    Public Property MsgErro() As String Implements IConsultaNfe.MsgErro
        Get
            Return mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the tpAmb text echoed by the service, which is the numeric environment code as a
    ''' string, not the enum.
    ''' </summary>
    Public Property strAmbiente() As String Implements IConsultaNfe.strAmbiente
        Get
            Return mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the complete XML string returned by nfeConsultaNF, unparsed.
    ''' </summary>
    Public Property MsgRetorno() As String Implements IConsultaNfe.MsgRetorno
        Get
            Return mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the cStat status code from the reply as text. This is the value callers inspect to
    ''' learn the invoice's situation.
    ''' </summary>
    Public Property Cstat() As String Implements IConsultaNfe.Cstat
        Get
            Return mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

End Class
