Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' Client for the state inutilization web service at layout 2.00, the sibling of
''' WS_NfeInutilizacao3G. The result of each call is left in Cstat, strAmbiente, MsgRetorno and
''' MsgErro.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
Public Class WS_NfeInutilizacao2G
    Implements INfeInutilizacao2

    ''' <summary>
    ''' These fields are not reset at the start of Inutilizar, so a failed call leaves the earlier
    ''' results readable.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarMsgErro As String

    Public Property MsgErro() As String Implements INfeInutilizacao2.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal Value As String)
            mvarMsgErro = Value
        End Set
    End Property
    Public Property strAmbiente() As String Implements INfeInutilizacao2.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal Value As String)
            mvarAmbiente = Value
        End Set
    End Property

    Public Property MsgRetorno() As String Implements INfeInutilizacao2.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal Value As String)
            mvarMsgRetorno = Value
        End Set
    End Property

    Public Property Cstat() As String Implements INfeInutilizacao2.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal Value As String)
            mvarCstat = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True once a response has been parsed, whatever its cStat value. On any caught
    ''' failure it returns False with MsgErro set. The conversions before the Try raise to the
    ''' caller instead.
    ''' </summary>
    Public Function Inutilizar(ByVal PastaDestino As String, ByVal UF As Integer, ByVal Cnpj As String, ByVal Ano As String, ByVal Modelo As String, ByVal Serie As String, _
                               ByVal NumeroInicial As String, ByVal NumeroFinal As String, ByVal Justificativa As String, _
                               ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, _
                               ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean, ByVal IDLiberacao As String) As Boolean Implements INfeInutilizacao2.Inutilizar

        Dim Url As String = ""
        ' Non-numeric input raises here, outside the Try, straight to the caller. For example,
        ' "123" becomes "000000123".
        NumeroInicial = Format(CLng(NumeroInicial), "000000000")
        NumeroFinal = Format(CLng(NumeroFinal), "000000000")
        ' Ano "2019" and Ano "19" both read as 1 January 2019 and become "19". 01/01 reads the
        ' same in day-first and month-first cultures.
        Ano = Format(CDate("01/01/" & Ano), "yy")
        Cnpj = RemoveNaoNumericos(Cnpj)
        ' For example, "1" becomes "001", the three digits the Id needs.
        Serie = Format(CInt(Serie), "000")

        ' The Id takes the padded fields, so it must be built before the unpadding below.
        Dim IdInut As String = UF & Ano & Cnpj & Modelo & Serie & NumeroInicial & NumeroFinal
        Dim Retorno As String = ""
        Dim MyXml As New NfeInutilizacao2.NfeInutilizacao2
        Dim Xml As String = ""

        Try
            ' The body wants the numbers without padding, so "000000123" returns to "123" and
            ' "001" to "1".
            NumeroInicial = Format(CLng(NumeroInicial), "0")
            NumeroFinal = Format(CLng(NumeroFinal), "0")
            Serie = Format(CLng(Serie), "0")

            Xml = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
            ' The versao here must stay equal to versaoDados in the header and to the versao on
            ' the wrapped response.
            Xml &= "<inutNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""2.00"">"
            ' With UF 35, Ano "19", a 14-digit CNPJ, Modelo "55", series "001" and numbers 1 to
            ' 10, the Id is "ID" plus 41 digits. Modelo and Cnpj are not padded, so that length
            ' holds only when the caller supplies 2 and 14 digits.
            Xml &= "<infInut Id=""ID" & IdInut & """>"
            ' CInt writes the enum's numeric value rather than its name.
            Xml &= "<tpAmb>" & CInt(Ambiente) & "</tpAmb>"
            Xml &= "<xServ>INUTILIZAR</xServ>"
            Xml &= "<cUF>" & UF & "</cUF>"
            Xml &= "<ano>" & Ano & "</ano>"
            Xml &= "<CNPJ>" & Cnpj & "</CNPJ>"
            Xml &= "<mod>" & Modelo & "</mod>"
            Xml &= "<serie>" & Serie & "</serie>"
            Xml &= "<nNFIni>" & NumeroInicial & "</nNFIni>"
            Xml &= "<nNFFin>" & NumeroFinal & "</nNFFin>"
            ' Escape turns &, <, >, quotes and apostrophes into entities, so the justification
            ' text cannot break the XML.
            Xml &= "<xJust>" & System.Security.SecurityElement.Escape(Justificativa) & "</xJust>"
            Xml &= "</infInut>"
            Xml &= "</inutNFe>"

            ' The file name is fixed, so each call replaces the nfeInut.xml left by the previous
            ' one in PastaDestino.
            Dim TmpArquivoTexto As String = PastaDestino & "\nfeInut.xml"

            If IO.File.Exists(TmpArquivoTexto) Then
                IO.File.Delete(TmpArquivoTexto)
            End If

            ' The StreamWriter writes UTF-8, matching the encoding named in the XML declaration.
            Dim TmpObjArquivoTexto As New IO.StreamWriter(TmpArquivoTexto, False)
            TmpObjArquivoTexto.WriteLine(Xml)
            TmpObjArquivoTexto.Close()

            Dim TmpAssinXML As New NF_Eletronica
            ' Assinar receives the path and TipoUri.infInut, and the file is read back below only
            ' after it returns True.
            If Not TmpAssinXML.Assinar(TmpArquivoTexto, TipoUri.infInut, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, IDLiberacao) Then
                MsgErro = "Falha na Assinatura do Arquivo"
                Return False
            End If

            ' The request body is this document, loaded from the file that Assinar processed.
            Dim MyXmlTextReader As New XmlTextReader(TmpArquivoTexto)
            Dim MyXmlDocument As New XmlDocument
            MyXmlDocument.Load(MyXmlTextReader)
            MyXmlTextReader.Close()

            ' The web service call also needs the certificate, as the TLS client certificate.
            Dim Certificado As Security.Cryptography.X509Certificates.X509Certificate2 = _
                CertificadoDigitalNFe.GetCertificadoDigital(TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, False, MsgErro)
            ' The certificate is loaded with AlertaCertificado False, so there is no expiry check
            ' or warning here, and MsgErro comes back through the ByRef argument.
            If Certificado Is Nothing Then
                Return False
            End If

            ' A UF not listed here keeps the proxy's default Url.
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                ' Url keeps the SVRS production address for the states in the last Case and for RS
                ' contingency below. The Case values are IBGE state codes, so 35 selects the SP
                ' address.
                Url = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx"
                Select Case UF
                    Case 13 : MyXml.Url = "https://nfe.sefaz.am.gov.br/services2/services/NfeInutilizacao2"
                    Case 29 : MyXml.Url = "https://nfe.sefaz.ba.gov.br/webservices/nfenw/NfeInutilizacao2.asmx"
                    Case 23 : MyXml.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/NfeInutilizacao2?wsdl"
                    Case 52 : MyXml.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeInutilizacao2?wsdl"
                    Case 31 : MyXml.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/NfeInutilizacao2"
                    Case 50 : MyXml.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/NfeInutilizacao2"
                    Case 51 : MyXml.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeInutilizacao2?wsdl"
                    Case 41 : MyXml.Url = "https://nfe2.fazenda.pr.gov.br/nfe/NFeInutilizacao2"
                    Case 26 : MyXml.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeInutilizacao2"
                    Case 43 : MyXml.Url = "https://nfe.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx"
                    Case 35 : MyXml.Url = "https://nfe.fazenda.sp.gov.br/ws/nfeinutilizacao2.asmx"
                    Case 21, 15 : MyXml.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx"
                    Case 42, 28, 33, 11, 17, 24, 12, 16, 25, 53, 32, 22 : MyXml.Url = Url
                End Select
            End If

            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                ' Homologation follows the same table with the test addresses, and Url again keeps
                ' the SVRS one.
                Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx"
                Select Case UF
                    Case 13 : MyXml.Url = "https://homnfe.sefaz.am.gov.br/services2/services/NfeInutilizacao2"
                    Case 29 : MyXml.Url = "https://hnfe.sefaz.ba.gov.br/webservices/nfenw/NfeInutilizacao2.asmx"
                    Case 23 : MyXml.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeInutilizacao2?wsdl"
                    Case 52 : MyXml.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeInutilizacao2?wsdl"
                    Case 31 : MyXml.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeInutilizacao2"
                    Case 50 : MyXml.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeInutilizacao2"
                    Case 51 : MyXml.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeInutilizacao2?wsdl"
                    Case 41 : MyXml.Url = "https://homologacao.nfe2.fazenda.pr.gov.br/nfe/NFeInutilizacao2"
                    Case 26 : MyXml.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeInutilizacao2"
                    Case 43 : MyXml.Url = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx"
                    Case 35 : MyXml.Url = "https://homologacao.nfe.fazenda.sp.gov.br/ws/nfeinutilizacao2.asmx"
                    Case 21, 15 : MyXml.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx"
                    Case 42, 28, 33, 11, 17, 24, 12, 16, 25, 53, 32, 22 : MyXml.Url = Url
                End Select
            End If

            ' Contingency overrides the state address: series 900 and up go to SCAN, otherwise
            ' Sefaz_Contigencia picks SVC-AN or the SVRS address kept in Url.
            If Contigencia Then
                ' Serie is unpadded by now, so "900" converts to 900.
                If CInt(Serie) >= 900 Then
                    If Ambiente = MyEnum.TP_Ambiente.Homologacao Then MyXml.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeInutilizacao2/NfeInutilizacao2.asmx"
                    If Ambiente = MyEnum.TP_Ambiente.Producao Then MyXml.Url = "https://www.scan.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx"
                ElseIf Sefaz_Contigencia(UF) = "AN" Then
                    If Ambiente = MyEnum.TP_Ambiente.Homologacao Then MyXml.Url = "https://hom.svc.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx"
                    If Ambiente = MyEnum.TP_Ambiente.Producao Then MyXml.Url = "https://www.svc.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx"
                ElseIf Sefaz_Contigencia(UF) = "RS" Then
                    MyXml.Url = Url
                End If
            End If

            Dim MyCabecMsg As New NfeInutilizacao2.nfeCabecMsg
            ' This must match the versao="2.00" in the body, and the cUF here matches the one in
            ' infInut.
            MyCabecMsg.versaoDados = "2.00"
            MyCabecMsg.cUF = UF
            MyXml.nfeCabecMsgValue = MyCabecMsg

            ' The request body is the signed XML, not the unsigned string built above.
            MyXml.ClientCertificates.Add(Certificado)
            ' The signed document from the file goes out, with the certificate as the TLS client
            ' certificate.
            Retorno = MyXml.nfeInutilizacaoNF2(MyXmlDocument).InnerXml

            ' The children of retInutNFe each carry the namespace; they are wrapped again in one
            ' retInutNFe element for MsgRetorno and the parsing below.
            Retorno = Retorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            ' The children each declared the namespace themselves, so they are rewrapped under one
            ' retInutNFe that declares it once. This gives the parser a single root element.
            Retorno = "<retInutNFe versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & Retorno & "</retInutNFe>"
            ' MsgRetorno receives the whole wrapped XML, not the xMotivo text that the status
            ' classes store.
            MsgRetorno = Retorno

            Dim MyDocRetorno As New XmlDocument
            MyDocRetorno.LoadXml(Retorno)

            ' A missing tpAmb or cStat makes Item(0) Nothing, and InnerText then throws into the
            ' Catch, which returns False.
            strAmbiente = MyDocRetorno.GetElementsByTagName("tpAmb").Item(0).InnerText
            Cstat = MyDocRetorno.GetElementsByTagName("cStat").Item(0).InnerText

            ' True whatever the cStat; the caller must read Cstat to learn whether the range was
            ' accepted.
            Return True

        Catch ex As Exception
            ' Failures in signing setup, file I/O, the SOAP call and parsing all end here with the
            ' exception text.
            MsgErro = ex.Message
            Return False
        End Try
    End Function
End Class
