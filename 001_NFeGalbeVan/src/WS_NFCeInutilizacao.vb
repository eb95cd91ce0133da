' Builds, signs and sends an invalidation request for a range of fiscal-note numbers to a state
' web service, then exposes the answer through four string properties. Inutilizar turns its inputs
' into a fixed-width Id key and writes the request XML to nfeInut.xml in the destination folder.
' NF_Eletronica signs that file, and the method reloads it. It takes an A1 certificate from a file
' or an A3 one from the current user's store, points a late-bound service proxy at the URL for the
' state and environment, and posts the signed document. The reply is wrapped in a retInutNFe root
' and kept in MsgRetorno, and its tpAmb and cStat fill strAmbiente and Cstat; failures inside the
' Try set MsgErro and return False.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Runtime.InteropServices
''' <summary>
''' ClassInterfaceType.None means COM clients see only the INFCeInutilizacao interface, so a new
''' public member must also be declared there to reach them.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
Public Class WS_NFCeInutilizacao
    Implements INFCeInutilizacao

    ''' <summary>
    ''' Backing fields for the result properties. Inutilizar never clears them, so values from an
    ''' earlier call remain until a later call overwrites them.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    ''' <summary>
    ''' Set only on failure paths; a successful call leaves any earlier message in place.
    ''' </summary>
    Private mvarMsgErro As String
    Public Property MsgErro() As String Implements INFCeInutilizacao.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(value As String)
            mvarMsgErro = value
        End Set
    End Property
    Public Property strAmbiente() As String Implements INFCeInutilizacao.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(value As String)
            mvarAmbiente = value
        End Set
    End Property
    Public Property MsgRetorno() As String Implements INFCeInutilizacao.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(value As String)
            mvarMsgRetorno = value
        End Set
    End Property
    Public Property Cstat() As String Implements INFCeInutilizacao.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(value As String)
            mvarCstat = value
        End Set
    End Property
    ''' <summary>
    ''' Returns True once the service has answered and its tpAmb and cStat have been read. True says
    ''' nothing about whether cStat accepts the range, so callers must inspect Cstat. The
    ''' conversions before the Try throw straight to the caller when a numeric string does not parse
    ''' or when "01/01/" plus Ano is not a date.
    ''' </summary>
    Public Function Inutilizar(ByVal PastaDestino As String, ByVal UF As Integer, ByVal Cnpj As String, _
                               ByVal Ano As String, ByVal Modelo As String, ByVal Serie As String, _
                               ByVal NumeroInicial As String, ByVal NumeroFinal As String, _
                               ByVal Justificativa As String, ByVal Ambiente As MyEnum.TP_Ambiente, _
                               ByVal TpCertificado As TipoCertificado, _
                               ByVal ArquivoCertificado_A1 As String, _
                               ByVal SenhaCertificado_A1 As String, _
                               ByVal NomeCertificado_A3 As String, _
                               ByVal Contigencia As Boolean, _
                               ByVal IDLiberacao As String) As Boolean Implements INFCeInutilizacao.Inutilizar

        Dim mvarUrl As String = ""
        ' Padded to nine digits because the Id key needs fixed widths, e.g. "123" becomes
        ' "000000123".
        NumeroInicial = Format(CLng(NumeroInicial), "000000000")
        NumeroFinal = Format(CLng(NumeroFinal), "000000000")
        ' Reduces the year to two digits, e.g. "2015" becomes "15"; CDate parses the text using
        ' the current culture.
        Ano = Format(CDate("01/01/" & Ano), "yy")
        Cnpj = RemoveNaoNumericos(Cnpj)
        Serie = Format(CInt(Serie), "000")
        ' The key joins UF, two-digit year, digits-only CNPJ, Modelo as given, three-digit series
        ' and both nine-digit numbers. For example, UF 35, year "15", a 14-digit CNPJ, model "65",
        ' series "1" and range 10 to 20 give 3515, then the CNPJ, then 65001000000010000000020.
        ' Modelo is not padded, so the caller's width goes straight into the key.
        Dim Chave = UF & Ano & Cnpj & Modelo & Serie & NumeroInicial & NumeroFinal

        Dim docIN As New System.Xml.XmlDocument

        Dim Retorno As String = ""
        Dim Xml As String = ""
        Try
            Dim ServicoR As Object
            Dim Header As Object
            Dim SV2 As Boolean
            ' UF 41 gets the version-3 proxy with operation nfeInutilizacaoNF, and every other
            ' code gets the version-2 proxy with nfeInutilizacaoNF2. SV2 records which call to
            ' make later, because ServicoR is typed Object and bound late.
            Select Case UF
                Case 41
                    ServicoR = New NfeInutilizacao3.NfeInutilizacao3
                    Header = New NfeInutilizacao3.nfeCabecMsg
                    SV2 = False
                Case Else
                    ServicoR = New NfeInutilizacao2.NfeInutilizacao2
                    Header = New NfeInutilizacao2.nfeCabecMsg
                    SV2 = True
            End Select
            ' The padding is stripped again for the XML elements, which take plain numbers, e.g.
            ' "000000010" becomes "10"; Chave keeps the padded forms.
            NumeroInicial = Format(CLng(NumeroInicial), "0")
            NumeroFinal = Format(CLng(NumeroFinal), "0")
            Serie = Format(CLng(Serie), "0")

            Xml = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
            Xml &= "<inutNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""3.10"">"
            Xml &= "<infInut Id=""ID" & Chave & """>"
            Xml &= "<tpAmb>" & Ambiente & "</tpAmb>"
            Xml &= "<xServ>INUTILIZAR</xServ>"
            Xml &= "<cUF>" & UF & "</cUF>"
            Xml &= "<ano>" & Ano & "</ano>"
            Xml &= "<CNPJ>" & Cnpj & "</CNPJ>"
            Xml &= "<mod>" & Modelo & "</mod>"
            Xml &= "<serie>" & Serie & "</serie>"
            Xml &= "<nNFIni>" & NumeroInicial & "</nNFIni>"
            Xml &= "<nNFFin>" & NumeroFinal & "</nNFFin>"
            ' Justificativa is escaped, so an & or < in it stays text.
            Xml &= "<xJust>" & System.Security.SecurityElement.Escape(Justificativa) & "</xJust>"
            Xml &= "</infInut>"
            Xml &= "</inutNFe>"

            ' The file name is fixed, so each call replaces the previous request file in this
            ' folder.
            Dim ArquivoInut As String = PastaDestino & "\nfeInut.xml"
            If File.Exists(ArquivoInut) Then
                File.Delete(ArquivoInut)
            End If

            ' Written before signing because Assinar receives the file path, not the XML string.
            Dim objStream As Object = New StreamWriter(ArquivoInut, False)
            objStream.WriteLine(Xml)
            objStream.Close()

            Dim NFe As New NF_Eletronica
            ' A signing failure stops the method before any certificate lookup or network call.
            If Not NFe.Assinar(ArquivoInut, TipoUri.infInut, TpCertificado, ArquivoCertificado_A1, _
                             SenhaCertificado_A1, NomeCertificado_A3, IDLiberacao) Then
                MsgErro = "Falha na Assinatura do Arquivo"
                Return False
            End If

            'le o arquivo assinado e carrega no xmlDoc
            Dim leitor As New XmlTextReader(ArquivoInut)
            ' Prohibiting DTDs makes Load throw on a DOCTYPE in the file, and the Catch below
            ' reports that.
            leitor.DtdProcessing = DtdProcessing.Prohibit
            Dim oXml As New XmlDocument
            oXml.Load(leitor)
            leitor.Close()

            ' This certificate is for the proxy's client certificates, separate from the one used
            ' in signing. If TpCertificado is neither A1 nor A3, xCert stays an empty certificate.
            Dim xCert As New X509Certificate2
            If TpCertificado = TipoCertificado.A1 Then
                If Not File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If
                xCert = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                xCert = New X509Certificate2
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim sn = store.Certificates

                ' Only certificates that are currently time-valid and carry the digital-signature
                ' key usage are offered or searched.
                Dim snValidos = sn.Find(X509FindType.FindByTimeValid, Now(), False)
                Dim snChaveValida = snValidos.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                ' An empty name opens the system's single-selection certificate picker, which
                ' needs an interactive desktop session.
                If NomeCertificado_A3 = "" Then
                    Dim snEscolhido As X509Certificate2Collection = _
                    X509Certificate2UI.SelectFromCollection(snChaveValida, _
                                                            "Certificado(s) Digital(is) disponível(is)", _
                                                            "Selecione o Certificado Digital para uso no Mycommerce" & vbCrLf & _
                                                            "                                                                                Suporte Exemplo (00) 0000-0000", X509SelectionFlag.SingleSelection)
                    If snEscolhido.Count = 0 Then
                        xCert.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    Else
                        xCert = snEscolhido.Item(0)
                    End If
                Else
                    ' The name must match the whole subject distinguished name; when several
                    ' certificates match, the first one is used.
                    Dim snEscolhido As X509Certificate2Collection = snChaveValida.Find(X509FindType.FindBySubjectDistinguishedName, _
                                                                                        NomeCertificado_A3, _
                                                                                        False)
                    If snEscolhido.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & _
                                     NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & _
                                    "É Inválido"
                        xCert.Reset()
                        Return False
                    Else
                        xCert = snEscolhido.Item(0)
                        store.Close()
                    End If
                End If


            End If

            ' Each production line sets the proxy URL for one state code. A code that matches no
            ' line keeps whatever Url the proxy had after construction.
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                'AMAZONAS
                If UF = 13 Then ServicoR.Url = "https://nfce.sefaz.am.gov.br/nfce-services/services/NfeInutilizacao2"

                'CEARA
                If UF = 23 Then ServicoR.Url = ""

                'GOIAS
                If UF = 52 Then ServicoR.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeInutilizacao2?wsdl"

                'MINAS GERAIS
                If UF = 31 Then ServicoR.Url = ""

                'MATO GROSSO DO SUL
                If UF = 50 Then ServicoR.Url = "https://nfce.fazenda.ms.gov.br/producao/services2/NfeInutilizacao2"

                'MATO GROSSO
                If UF = 51 Then ServicoR.Url = "https://nfce.sefaz.mt.gov.br/nfcews/services/NfeInutilizacao2?wsdl"

                'PARANA
                If UF = 41 Then ServicoR.Url = "https://nfce.fazenda.pr.gov.br/nfce/NFeInutilizacao3?wsdl"

                'RIO GRANDE DO SUL
                If UF = 43 Then ServicoR.Url = "https://nfce.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx"

                'SAO PAULO
                If UF = 35 Then ServicoR.Url = "https://nfce.fazenda.sp.gov.br/ws/nfeinutilizacao2.asmx"

                'SVRS
                mvarUrl = "https://nfce.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx"

                ' All of these codes share the SVRS endpoint held in mvarUrl, so changing that one
                ' value moves every one of them.
                If UF = 12 Then ServicoR.Url = mvarUrl           'ACRE
                If UF = 27 Then ServicoR.Url = mvarUrl           'ALAGOAS
                If UF = 16 Then ServicoR.Url = mvarUrl           'AMAPA
                If UF = 29 Then ServicoR.Url = mvarUrl           'BAHIA
                If UF = 53 Then ServicoR.Url = mvarUrl           'DISTRITO FEDERAL
                If UF = 32 Then ServicoR.Url = mvarUrl           'ESPIRITO SANTO
                If UF = 21 Then ServicoR.Url = mvarUrl           'MARANHAO
                If UF = 15 Then ServicoR.Url = mvarUrl           'PARA
                If UF = 25 Then ServicoR.Url = mvarUrl           'PARAIBA
                If UF = 26 Then ServicoR.url = mvarUrl           'PERNAMBUCO
                If UF = 22 Then ServicoR.Url = mvarUrl           'PIAUI
                If UF = 33 Then ServicoR.Url = mvarUrl           'RIO DE JANEIRO
                If UF = 24 Then ServicoR.Url = mvarUrl           'RIO GRANDE DO NORTE
                If UF = 11 Then ServicoR.Url = mvarUrl           'RONDONIA
                If UF = 14 Then ServicoR.Url = mvarUrl           'RORAIMA
                If UF = 42 Then ServicoR.Url = mvarUrl           'SANTA CATARINA
                If UF = 28 Then ServicoR.Url = mvarUrl           'SERGIPE
                If UF = 17 Then ServicoR.Url = mvarUrl           'TOCANTINS

            End If

            ' Same mapping as production but with the homologation endpoints. An Ambiente equal to
            ' neither value sets no URL at all.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                'AMAZONAS
                If UF = 13 Then ServicoR.Url = "https://homnfce.sefaz.am.gov.br/nfce-services/services/NfeInutilizacao2"

                'CEARA
                If UF = 23 Then ServicoR.Url = ""

                'GOIAS
                If UF = 52 Then ServicoR.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeInutilizacao2?wsdl"

                'MINAS GERAIS
                If UF = 31 Then ServicoR.Url = ""

                'MATO GROSSO DO SUL
                If UF = 50 Then ServicoR.Url = "https://homologacao.nfce.fazenda.ms.gov.br/homologacao/services2/NfeInutilizacao2"

                'PARANA
                If UF = 41 Then ServicoR.Url = "https://homologacao.nfce.fazenda.pr.gov.br/nfce/NFeInutilizacao3?wsdl"

                'MATO GROSSO
                If UF = 51 Then ServicoR.Url = "https://homologacao.sefaz.mt.gov.br/nfcews/services/NfeInutilizacao2"

                'RIO GRANDE DO SUL
                If UF = 43 Then ServicoR.Url = "https://nfce-homologacao.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx"

                'SAO PAULO
                If UF = 35 Then ServicoR.Url = "https://homologacao.nfce.fazenda.sp.gov.br/ws/nfeinutilizacao2.asmx"

                'SVRS
                mvarUrl = "https://nfce-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx"

                If UF = 12 Then ServicoR.Url = mvarUrl           'ACRE
                If UF = 27 Then ServicoR.Url = mvarUrl           'ALAGOAS
                If UF = 16 Then ServicoR.Url = mvarUrl           'AMAPA
                If UF = 29 Then ServicoR.Url = mvarUrl           'BAHIA
                If UF = 53 Then ServicoR.Url = mvarUrl           'DISTRITO FEDERAL
                If UF = 32 Then ServicoR.Url = mvarUrl           'ESPIRITO SANTO
                If UF = 21 Then ServicoR.Url = mvarUrl           'MARANHAO
                If UF = 15 Then ServicoR.Url = mvarUrl           'PARA
                If UF = 25 Then ServicoR.Url = mvarUrl           'PARAIBA
                If UF = 26 Then ServicoR.url = mvarUrl           'PERNAMBUCO
                If UF = 22 Then ServicoR.Url = mvarUrl           'PIAUI
                If UF = 33 Then ServicoR.Url = mvarUrl           'RIO DE JANEIRO
                If UF = 24 Then ServicoR.Url = mvarUrl           'RIO GRANDE DO NORTE
                If UF = 11 Then ServicoR.Url = mvarUrl           'RONDONIA
                If UF = 14 Then ServicoR.Url = mvarUrl           'RORAIMA
                If UF = 42 Then ServicoR.Url = mvarUrl           'SANTA CATARINA
                If UF = 28 Then ServicoR.Url = mvarUrl           'SERGIPE
                If UF = 17 Then ServicoR.Url = mvarUrl           'TOCANTINS
            End If

            ' The header carries the same layout version as the versao attribute, plus the UF.
            ' Header is released once the proxy holds it.
            Header.versaoDados = "3.10"
            Header.cUF = UF
            ServicoR.nfeCabecMsgValue = Header
            Header = Nothing

            ' docIN receives the XML read back from the signed file, so the request that is sent
            ' includes the signature added by Assinar.
            docIN.LoadXml(oXml.InnerXml)
            ServicoR.ClientCertificates.Add(xCert)
            If SV2 = True Then
                Retorno = ServicoR.nfeInutilizacaoNF2(docIN).InnerXml
            Else
                Retorno = ServicoR.nfeInutilizacaoNF(docIN).InnerXml
            End If

            ' InnerXml holds only the children of the returned node, and each child repeats the
            ' namespace. The namespace is removed from the children, and one retInutNFe root
            ' carrying it is put back around them, giving a single document to parse.
            Retorno = Retorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            Retorno = "<retInutNFe versao=""3.10"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & Retorno
            Retorno = Retorno & "</retInutNFe>"
            MsgRetorno = Retorno

            Dim retorno_xml As New XmlDocument
            ' With no resolver, parsing the reply fetches no external resources.
            retorno_xml.XmlResolver = Nothing
            retorno_xml.LoadXml(Retorno)
            Dim elemList As XmlNodeList

            ' Only the first tpAmb and cStat are read. If either is missing, elemList(0) is
            ' Nothing and InnerText throws. The Catch then returns False, although MsgRetorno
            ' already holds the reply.
            elemList = retorno_xml.GetElementsByTagName("tpAmb")
            strAmbiente = elemList(0).InnerText
            elemList = retorno_xml.GetElementsByTagName("cStat")
            Cstat = elemList(0).InnerText

            Return True
        Catch ex As Exception
            ' Only the message text is kept; the exception type, stack and inner exceptions are
            ' discarded.
            MsgErro = ex.Message
            Return False
        End Try
    End Function
End Class
