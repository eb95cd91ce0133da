' Sends a signed inutNFe request for the number range NumeroInicial to NumeroFinal of one series
' to a state tax web service, and reports the outcome through four string properties. Inutilizar
' formats the inputs and builds the request XML. It writes the XML to nfeInut.xml in PastaDestino,
' has NF_Eletronica sign that file, then reloads it. It then loads an A1 or A3 client certificate,
' picks one of three late-bound proxy classes by state code, and sets the endpoint from the
' environment and contingency flags. It sends the signed document, wraps the reply in a retInutNFe
' root and reads tpAmb and cStat from it; any failure sets MsgErro and returns False.
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' With ClassInterfaceType.None, no class interface is generated for COM, so COM clients reach
''' these members only through INfeInutilizacao3.
''' </summary>
<ClassInterface(ClassInterfaceType.None)> _
Public Class WS_NfeInutilizacao3G
    Implements INfeInutilizacao3

    ''' <summary>
    ''' Backing fields for the four interface properties. Inutilizar writes them and never clears
    ''' them at the start of a call, so after a failed call Cstat and strAmbiente can still hold
    ''' values from an earlier call.
    ''' </summary>
    Private mvarCstat As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarMsgErro As String

    Public Property MsgErro() As String Implements INfeInutilizacao3.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal Value As String)
            mvarMsgErro = Value
        End Set
    End Property
    Public Property strAmbiente() As String Implements INfeInutilizacao3.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal Value As String)
            mvarAmbiente = Value
        End Set
    End Property

    Public Property MsgRetorno() As String Implements INfeInutilizacao3.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal Value As String)
            mvarMsgRetorno = Value
        End Set
    End Property

    Public Property Cstat() As String Implements INfeInutilizacao3.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal Value As String)
            mvarCstat = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only after the service has answered and both tpAmb and cStat were read. Every
    ''' failure inside the Try returns False with a message in MsgErro, and MsgRetorno keeps the
    ''' wrapped reply whenever one arrived.
    ''' </summary>
    Public Function Inutilizar(ByVal PastaDestino As String, ByVal UF As Integer, ByVal Cnpj As String, ByVal Ano As String, ByVal Modelo As String, ByVal Serie As String, _
                               ByVal NumeroInicial As String, ByVal NumeroFinal As String, ByVal Justificativa As String, _
                               ByVal Ambiente As MyEnum.TP_Ambiente, ByVal TpCertificado As TipoCertificado, ByVal ArquivoCertificado_A1 As String, _
                               ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean, ByVal IDLiberacao As String) As Boolean Implements INfeInutilizacao3.Inutilizar

        Dim Url As String = ""
        ' These padded forms feed only IdInut. Numbers become 9 digits and the series becomes 3,
        ' so "15" becomes "000000015" and series "1" becomes "001". The conversions run before the
        ' Try, so a non-numeric value raises to the caller instead of being reported through
        ' MsgErro.
        NumeroInicial = Format(CLng(NumeroInicial), "000000000")
        NumeroFinal = Format(CLng(NumeroFinal), "000000000")
        ' Builds January 1 of the given year only to extract its last two digits, which the Id and
        ' the ano element both use.
        Ano = Format(CDate("01/01/" & Ano), "yy")
        Cnpj = RemoveNaoNumericos(Cnpj)
        Serie = Format(CInt(Serie), "000")

        ' The Id is plain concatenation with no separators: state code, two-digit year, CNPJ,
        ' model, 3-digit series, 9-digit start, 9-digit end. For UF 35, series "1" and range 15 to
        ' 20, the tail reads "001000000015000000020".
        Dim IdInut As String = UF & Ano & Cnpj & Modelo & Serie & NumeroInicial & NumeroFinal
        Dim MyDoc As New XmlDocument
        Dim Retorno As String = ""

        ' Declared as Object because the three proxy classes share no type here. Url,
        ' nfeCabecMsgValue, ClientCertificates and the send method are therefore resolved at run
        ' time, and a member a proxy lacks raises an exception that the Catch turns into MsgErro.
        Dim MyXml As Object

        ' State code 29 gets its own proxy, the listed group gets the NfeInutilizacao2 proxy, and
        ' every other code, including 23 and 41, gets NfeInutilizacao3. The header and send
        ' selections further down repeat this same grouping.
        Select Case UF
            Case 29
                MyXml = New NFe_GalbeVan.NfeInutilizacao_BA.NfeInutilizacao
            Case 12, 13, 15, 16, 17, 21, 22, 24, 25, 26, 28, 31, 32, 33, 35, 42, 43, 50, 51, 52, 53, 11
                MyXml = New NFe_GalbeVan.NfeInutilizacao2.NfeInutilizacao2
            Case Else
                MyXml = New NFe_GalbeVan.NfeInutilizacao3.NfeInutilizacao3
        End Select

        Dim Xml As String = ""

        Try
            ' Inside the XML the numbers and series go unpadded, so "000000015" becomes "15" and
            ' "001" becomes "1". Only the Id attribute keeps the padded form.
            NumeroInicial = Format(CLng(NumeroInicial), "0")
            NumeroFinal = Format(CLng(NumeroFinal), "0")
            Serie = Format(CLng(Serie), "0")

            Xml = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
            Xml &= "<inutNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""3.10"">"
            Xml &= "<infInut Id=""ID" & IdInut & """>"
            Xml &= "<tpAmb>" & CInt(Ambiente) & "</tpAmb>"
            Xml &= "<xServ>INUTILIZAR</xServ>"
            Xml &= "<cUF>" & UF & "</cUF>"
            Xml &= "<ano>" & Ano & "</ano>"
            Xml &= "<CNPJ>" & Cnpj & "</CNPJ>"
            Xml &= "<mod>" & Modelo & "</mod>"
            Xml &= "<serie>" & Serie & "</serie>"
            Xml &= "<nNFIni>" & NumeroInicial & "</nNFIni>"
            Xml &= "<nNFFin>" & NumeroFinal & "</nNFFin>"
            ' Escape replaces XML-special characters in the free-text justification, so it cannot
            ' break the hand-built markup.
            Xml &= "<xJust>" & System.Security.SecurityElement.Escape(Justificativa) & "</xJust>"
            Xml &= "</infInut>"
            Xml &= "</inutNFe>"


            ' The path is fixed, so each call overwrites the previous request in the same folder.
            ' The writer must be closed before Assinar runs, because Assinar works on the file by
            ' path.
            Dim TmpArquivoTexto As String = PastaDestino & "\nfeInut.xml"

            If IO.File.Exists(TmpArquivoTexto) Then
                IO.File.Delete(TmpArquivoTexto)
            End If

            Dim TmpObjArquivoTexto As Object = New IO.StreamWriter(TmpArquivoTexto, False)

            TmpObjArquivoTexto.WriteLine(Xml)

            TmpObjArquivoTexto.Close()

            Dim TmpAssinXML As New NF_Eletronica

            ' The document is reloaded from the same path after signing, so the signed content is
            ' expected to replace the file in place.
            If Not TmpAssinXML.Assinar(TmpArquivoTexto, TipoUri.infInut, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, IDLiberacao) Then
                MsgErro = "Falha na Assinatura do Arquivo"
                Inutilizar = False
                Exit Function
            End If

            Dim MyXmlTextReader As New XmlTextReader(TmpArquivoTexto)
            Dim MyXmlDocument As New XmlDocument

            MyXmlDocument.Load(MyXmlTextReader)

            MyXmlTextReader.Close()

            Dim Certificado As New Security.Cryptography.X509Certificates.X509Certificate2

            ' A1 loads the certificate from a file with its password and checks that the file
            ' exists first. A3 searches the current user's personal store.
            If TpCertificado = TipoCertificado.A1 Then
                If Not IO.File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Inutilizar = False
                    Exit Function
                End If
                Certificado = New Security.Cryptography.X509Certificates.X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                'A3
                Certificado = New Security.Cryptography.X509Certificates.X509Certificate2
                Dim store As New Security.Cryptography.X509Certificates.X509Store("MY", Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
                store.Open(Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)
                Dim encontrados As Security.Cryptography.X509Certificates.X509Certificate2Collection = store.Certificates()
                ' Narrows the store to certificates valid at this moment, then to those whose key
                ' usage allows digital signature. Only that filtered set is offered or searched.
                encontrados = encontrados.Find(Security.Cryptography.X509Certificates.X509FindType.FindByTimeValid, DateTime.Now, False)
                Dim colAssinatura As Security.Cryptography.X509Certificates.X509Certificate2Collection = encontrados.Find(Security.Cryptography.X509Certificates.X509FindType.FindByKeyUsage, Security.Cryptography.X509Certificates.X509KeyUsageFlags.DigitalSignature, False)
                ' An empty name opens the selection dialog, and cancelling it or choosing nothing
                ' ends the call. A non-empty name must match a subject distinguished name exactly,
                ' and the first match is used.
                If NomeCertificado_A3 = "" Then
                    Dim scollection As Security.Cryptography.X509Certificates.X509Certificate2Collection = Security.Cryptography.X509Certificates.X509Certificate2UI.SelectFromCollection( _
                    colAssinatura, "Certificado(s) Digital(is) disponível(is)", _
                    "Selecione o Certificado Digital para uso no Sistema Exemplo" & vbCrLf & _
                    "Exemplo Informática (00) 0000-0000", Security.Cryptography.X509Certificates.X509SelectionFlag.SingleSelection)


                    If scollection.Count = 0 Then
                        Certificado.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Inutilizar = False
                        Exit Function
                    End If

                    Certificado = scollection.Item(0)
                Else
                    Dim colEscolhidos As Security.Cryptography.X509Certificates.X509Certificate2Collection = colAssinatura.Find(Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If colEscolhidos.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbNewLine & "**//" & vbNewLine & NomeCertificado_A3 & vbNewLine & "**//" & vbNewLine & "É Inválido"
                        Certificado.Reset()
                        Inutilizar = False
                        Exit Function
                    Else
                        Certificado = colEscolhidos.Item(0)
                        store.Close()
                    End If
                End If
            End If

            ' States not named in the active environment's block keep the Url their proxy object
            ' was created with. Url also keeps the shared SVRS address for the contingency step
            ' below.
            If Ambiente = MyEnum.TP_Ambiente.Producao Then
                '-- DEFINIR SERVIDOR SVAN -----------------------------------------------------------
                If UF = 13 Then  'AM
                    MyXml.Url = "https://nfe.sefaz.am.gov.br/services2/services/NfeInutilizacao2"
                End If
                If UF = 29 Then  'BA
                    MyXml.Url = "https://nfe.sefaz.ba.gov.br/webservices/NfeInutilizacao/NfeInutilizacao.asmx"
                End If
                If UF = 23 Then  'CE
                    MyXml.Url = "https://nfe.sefaz.ce.gov.br/nfe2/services/NfeInutilizacao2?wsdl"
                End If
                If UF = 52 Then  'GO
                    MyXml.Url = "https://nfe.sefaz.go.gov.br/nfe/services/v2/NfeInutilizacao2?wsdl"
                End If
                If UF = 31 Then  'MG
                    MyXml.Url = "https://nfe.fazenda.mg.gov.br/nfe2/services/NfeInutilizacao2"
                End If
                If UF = 50 Then  'MS
                    MyXml.Url = "https://nfe.fazenda.ms.gov.br/producao/services2/NfeInutilizacao2"
                End If
                If UF = 51 Then  'MT
                    MyXml.Url = "https://nfe.sefaz.mt.gov.br/nfews/v2/services/NfeInutilizacao2?wsdl"
                End If
                If UF = 41 Then  'PR
                    MyXml.Url = "https://nfe.fazenda.pr.gov.br/nfe/NFeInutilizacao3?wsdl"
                End If
                If UF = 26 Then  'PE
                    MyXml.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeInutilizacao2"
                End If
                If UF = 43 Then  'RS
                    MyXml.Url = "https://nfe.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx"
                End If
                If UF = 35 Then  'SP
                    MyXml.Url = "https://nfe.fazenda.sp.gov.br/ws/nfeinutilizacao2.asmx"
                End If
                If UF = 21 Then  'MA
                    MyXml.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx"
                End If
                If UF = 15 Then  'PA
                    MyXml.Url = "https://www.sefazvirtual.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx"
                End If

                '-- DEFINIR SERVIDOR SVRS -----------------------------------------------------------
                Url = "https://nfe.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx"
                If UF = 42 Then  'SC
                    MyXml.Url = Url
                End If
                If UF = 28 Then  'SE
                    MyXml.Url = Url
                End If
                If UF = 33 Then  'RJ
                    MyXml.Url = Url
                End If
                If UF = 11 Then  'RO
                    MyXml.Url = Url
                End If
                If UF = 17 Then  'TO
                    MyXml.Url = Url
                End If
                If UF = 24 Then  'RN
                    MyXml.Url = Url
                End If
                If UF = 12 Then  'AC
                    MyXml.Url = Url
                End If
                If UF = 16 Then  'AP
                    MyXml.Url = Url
                End If
                If UF = 25 Then  'PB
                    MyXml.Url = Url
                End If
                If UF = 53 Then  'DF
                    MyXml.Url = Url
                End If
                If UF = 32 Then  'ES
                    MyXml.Url = Url
                End If
                If UF = 22 Then  'PI
                    MyXml.Url = Url
                End If
            End If


            ' Mirrors the production mapping with the homologation hosts. The same state codes are
            ' listed, with the same split between individual hosts and the shared SVRS address.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                '-- DEFINIR SERVIDOR SVAN -----------------------------------------------------------
                If UF = 13 Then  'AM
                    MyXml.Url = "https://homnfe.sefaz.am.gov.br/services2/services/NfeInutilizacao2"
                End If
                If UF = 29 Then  'BA
                    MyXml.Url = "https://hnfe.sefaz.ba.gov.br/webservices/NfeInutilizacao/NfeInutilizacao.asmx"
                End If
                If UF = 23 Then  'CE
                    MyXml.Url = "https://nfeh.sefaz.ce.gov.br/nfe2/services/NfeInutilizacao2?wsdl"
                End If
                If UF = 52 Then  'GO
                    MyXml.Url = "https://homolog.sefaz.go.gov.br/nfe/services/v2/NfeInutilizacao2?wsdl"
                End If
                If UF = 31 Then  'MG
                    MyXml.Url = "https://hnfe.fazenda.mg.gov.br/nfe2/services/NfeInutilizacao2"
                End If
                If UF = 50 Then  'MS
                    MyXml.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services2/NfeInutilizacao2"
                End If
                If UF = 51 Then  'MT
                    MyXml.Url = "https://homologacao.sefaz.mt.gov.br/nfews/v2/services/NfeInutilizacao2?wsdl"
                End If
                If UF = 41 Then  'PR
                    MyXml.Url = "https://homologacao.nfe.fazenda.pr.gov.br/nfe/NFeInutilizacao3?wsdl"
                End If
                If UF = 26 Then  'PE
                    MyXml.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeInutilizacao2"
                End If
                If UF = 43 Then  'RS
                    MyXml.Url = "https://nfe-homologacao.sefazrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx"
                End If
                If UF = 35 Then  'SP
                    MyXml.Url = "https://homologacao.nfe.fazenda.sp.gov.br/ws/nfeinutilizacao2.asmx"
                End If
                If UF = 21 Then  'MA
                    MyXml.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx"
                End If
                If UF = 15 Then  'PA
                    MyXml.Url = "https://hom.sefazvirtual.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx"
                End If

                '-- DEFINIR SERVIDOR SVRS -----------------------------------------------------------
                Url = "https://nfe-homologacao.svrs.rs.gov.br/ws/nfeinutilizacao/nfeinutilizacao2.asmx"
                If UF = 42 Then  'SC
                    MyXml.Url = Url
                End If
                If UF = 28 Then  'SE
                    MyXml.Url = Url
                End If
                If UF = 33 Then  'RJ
                    MyXml.Url = Url
                End If
                If UF = 11 Then  'RO
                    MyXml.Url = Url
                End If
                If UF = 17 Then  'TO
                    MyXml.Url = Url
                End If
                If UF = 24 Then  'RN
                    MyXml.Url = Url
                End If
                If UF = 12 Then  'AC
                    MyXml.Url = Url
                End If
                If UF = 16 Then  'AP
                    MyXml.Url = Url
                End If
                If UF = 25 Then  'PB
                    MyXml.Url = Url
                End If
                If UF = 53 Then  'DF
                    MyXml.Url = Url
                End If
                If UF = 32 Then  'ES
                    MyXml.Url = Url
                End If
                If UF = 22 Then  'PI
                    MyXml.Url = Url
                End If
            End If

            ' This block runs after the normal mapping and overrides it. Series 900 and up go to
            ' SCAN. Otherwise Sefaz_Contigencia decides, and "RS" takes the SVRS address kept in
            ' Url above. Results other than "AN" or "RS" keep the URL set above.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao And Contigencia Then
                ' Serie was reduced to its unpadded form earlier, so CInt reads it directly.
                ' Series 900 and above take the SCAN host no matter which state is sending.
                If CInt(Serie) >= 900 Then
                    MyXml.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeInutilizacao2/NfeInutilizacao2.asmx"
                Else
                    If Sefaz_Contigencia(UF) = "AN" Then
                        MyXml.Url = "https://hom.svc.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx"
                    ElseIf Sefaz_Contigencia(UF) = "RS" Then
                        MyXml.Url = Url
                    End If
                End If
            End If

            ' Same contingency rule as the homologation block, but with the production SCAN and AN
            ' hosts. A result of "RS" takes the production SVRS address held in Url.
            If Ambiente = MyEnum.TP_Ambiente.Producao And Contigencia Then
                If CInt(Serie) >= 900 Then
                    MyXml.Url = "https://www.scan.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx"
                Else
                    If Sefaz_Contigencia(UF) = "AN" Then
                        MyXml.Url = "https://www.svc.fazenda.gov.br/NfeInutilizacao2/NfeInutilizacao2.asmx"
                    ElseIf Sefaz_Contigencia(UF) = "RS" Then
                        MyXml.Url = Url
                    End If
                End If
            End If

            ' The header class must come from the same proxy namespace as MyXml, so it uses the
            ' same state grouping. Each header carries data version "3.10" and the state code.
            Dim MyCabecMsg As Object
            Select Case UF
                Case 29
                    MyCabecMsg = New NFe_GalbeVan.NfeInutilizacao_BA.nfeCabecMsg
                Case 12, 13, 15, 16, 17, 21, 22, 24, 25, 26, 28, 31, 32, 33, 35, 42, 43, 50, 51, 52, 53, 11
                    MyCabecMsg = New NFe_GalbeVan.NfeInutilizacao2.nfeCabecMsg
                Case Else
                    MyCabecMsg = New NFe_GalbeVan.NfeInutilizacao3.nfeCabecMsg
            End Select

            MyCabecMsg.versaoDados = "3.10"
            MyCabecMsg.cUF = UF
            MyXml.nfeCabecMsgValue = MyCabecMsg
            ' This only drops the local reference; the proxy keeps the header through
            ' nfeCabecMsgValue.
            MyCabecMsg = Nothing

            ' Copies the signed document into MyDoc, which is the object passed to the send
            ' method.
            MyDoc.LoadXml(MyXmlDocument.InnerXml)

            ' The certificate is attached to the proxy so the service can authenticate the client
            ' over TLS.
            MyXml.ClientCertificates.Add(Certificado)

            ' Method names differ by proxy: the group of states served by NfeInutilizacao2 uses
            ' nfeInutilizacaoNF2, and the other two use nfeInutilizacaoNF.
            Select Case UF
                Case 29
                    Retorno = MyXml.nfeInutilizacaoNF(MyDoc).InnerXml
                Case 12, 13, 15, 16, 17, 21, 22, 24, 25, 26, 28, 31, 32, 33, 35, 42, 43, 50, 51, 52, 53, 11
                    Retorno = MyXml.nfeInutilizacaoNF2(MyDoc).InnerXml
                Case Else
                    Retorno = MyXml.nfeInutilizacaoNF(MyDoc).InnerXml
            End Select

            ' The reply's InnerXml repeats the portal namespace on its child elements. Removing
            ' those repeats and declaring the namespace once on the new retInutNFe root turns the
            ' fragment into one parseable document with the same element names.
            Retorno = Retorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")

            Retorno = "<retInutNFe versao=""3.10"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & Retorno

            Retorno &= "</retInutNFe>"

            ' MsgRetorno is set before parsing, so the wrapped reply is still available to the
            ' caller if reading tpAmb or cStat fails.
            MsgRetorno = Retorno

            Dim MyDocRetorno As New XmlDocument
            MyDocRetorno.LoadXml(Retorno)

            Dim oNodeList As XmlNodeList
            oNodeList = MyDocRetorno.GetElementsByTagName("tpAmb")
            ' Only the first tpAmb and the first cStat in the reply are taken. If either element
            ' is missing, Item(0) yields Nothing, the InnerText access throws, and the method
            ' returns False.
            strAmbiente = oNodeList.Item(0).InnerText

            oNodeList = MyDocRetorno.GetElementsByTagName("cStat")
            Cstat = oNodeList.Item(0).InnerText

            Inutilizar = True

        Catch ex As Exception
            ' Any exception from formatting, file access, signing, certificate loading, late-bound
            ' calls or parsing ends up here. Only its message is kept.
            Inutilizar = False
            MsgErro = ex.Message
        End Try
    End Function
End Class
