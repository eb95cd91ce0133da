Imports NFe_GalbeVan.NFeInutilizacao
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
''' <summary>
''' ClassInterfaceType.None means COM clients get no generated class interface and reach this object
''' only through the INfeInutilizacao interface it implements.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WS_NfeInutilizacao
    Implements NFe_GalbeVan.INfeInutilizacao
    ''' <summary>
    ''' Backing fields for the four result properties. Inutilizar writes them and never clears them
    ''' at the start, so values from an earlier call stay visible until they are overwritten.
    ''' </summary>
    Dim mvarCstat As String 'local copy
    Dim mvarMsgRetorno As String 'local copy
    Dim mvarAmbiente As String 'local copy
    Dim mvarMsgErro As String 'local copy
    ''' <summary>
    ''' Set only on failure paths: a failed signature, a missing or unchosen certificate, or the
    ''' message of any exception caught in Inutilizar.
    ''' </summary>
    Public Property MsgErro() As String Implements NFe_GalbeVan.INfeInutilizacao.MsgErro
        Get
            MsgErro = mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property
    ''' <summary>
    ''' Filled from the first tpAmb element of the web service response, so it reports the
    ''' environment the response claims rather than the one requested.
    ''' </summary>
    Public Property strAmbiente() As String Implements NFe_GalbeVan.INfeInutilizacao.strAmbiente
        Get
            strAmbiente = mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the raw response string exactly as returned by the service call.
    ''' </summary>
    Public Property MsgRetorno() As String Implements NFe_GalbeVan.INfeInutilizacao.MsgRetorno
        Get
            MsgRetorno = mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property
    ''' <summary>
    ''' Status code taken from the first cStat element of the response. Inutilizar returns True
    ''' whenever this can be read, whatever code it holds, so callers must inspect it to know
    ''' whether the request was accepted.
    ''' </summary>
    Public Property Cstat() As String Implements NFe_GalbeVan.INfeInutilizacao.Cstat
        Get
            Cstat = mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property
    ''' <summary>
    ''' Builds an inutNFe request for a number range, writes it to a file, signs it, loads a
    ''' certificate, picks the endpoint by UF, environment and contingency flag, sends it, and reads
    ''' tpAmb and cStat from the reply. Returns False with MsgErro set on a handled failure, True
    ''' once the reply is parsed.
    ''' </summary>
    Public Function Inutilizar(PastaDestino As String, UF As Integer, Cnpj As String, Ano As String, Modelo As String, Serie As String, NumeroInicial As String, NumeroFinal As String, Justificativa As String, Ambiente As MyEnum.TP_Ambiente, TpCertificado As TipoCertificado, ArquivoCertificado_A1 As String, SenhaCertificado_A1 As String, NomeCertificado_A3 As String, Contigencia As Boolean, IDLiberacao As String) As Boolean Implements NFe_GalbeVan.INfeInutilizacao.Inutilizar
        ' These conversions run before the Try, so a non-numeric number, year or series throws to
        ' the caller instead of setting MsgErro. Example: NumeroInicial "15" becomes "000000015".
        NumeroInicial = Format(CLng(NumeroInicial), "000000000")
        NumeroFinal = Format(CLng(NumeroFinal), "000000000")
        ' A four-digit year is turned into a date on the first of January and formatted back as
        ' its last two digits.
        Ano = Format(CDate("01/01/" & Ano), "yy")
        Cnpj = RemoveNaoNumericos(Cnpj)
        ' Series "1" becomes "001" so the ID below has fixed-width fields.
        Serie = Format(CInt(Serie), "000")
        ' The ID is built from the padded fields: 2-digit UF, CNPJ, model, 3-digit series and two
        ' 9-digit numbers. With a 14-digit CNPJ and a 2-digit model that gives 39 characters.
        Dim strID As String = UF & Cnpj & Modelo & Serie & NumeroInicial & NumeroFinal
        Dim strCabec As String = ""
        Dim strDados As String = ""
        Dim strResult As String = ""
        Dim wb As New NFe_GalbeVan.NFeInutilizacao.NfeInutilizacao

        Dim XML As String = ""

        Try
            ' The padding is stripped again for the XML elements, so "000000015" goes back to
            ' "15". Only the Id attribute keeps the zero-padded form.
            NumeroInicial = Format(CLng(NumeroInicial), "0")
            NumeroFinal = Format(CLng(NumeroFinal), "0")
            Serie = Format(CLng(Serie), "0")

            XML = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>"

            XML = XML & "<inutNFe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "1.07" & Chr(34) & ">"
            XML = XML & "<infInut Id=" & Chr(34) & "ID" & strID & Chr(34) & ">"
            ' Concatenating the enum writes its numeric value, not its name.
            XML = XML & "<tpAmb>" & Ambiente & "</tpAmb>"
            XML = XML & "<xServ>INUTILIZAR</xServ>"
            XML = XML & "<cUF>" & UF & "</cUF>"
            XML = XML & "<ano>" & Ano & "</ano>"
            XML = XML & "<CNPJ>" & Cnpj & "</CNPJ>"
            XML = XML & "<mod>" & "55" & "</mod>"
            XML = XML & "<serie>" & Serie & "</serie>"
            XML = XML & "<nNFIni>" & NumeroInicial & "</nNFIni>"
            XML = XML & "<nNFFin>" & NumeroFinal & "</nNFFin>"
            ' Escape turns &, <, >, quotes and apostrophes into entities so free-text
            ' justification cannot break the hand-built XML.
            XML = XML & "<xJust>" & System.Security.SecurityElement.Escape(Justificativa) & "</xJust>"
            XML = XML & "</infInut>"
            XML = XML & "</inutNFe>"

            ' The request always uses the same file name inside PastaDestino, so concurrent calls
            ' sharing a folder would overwrite each other's file.
            Dim Arquivo As String = PastaDestino & "\nfeInut.xml"

            If File.Exists(Arquivo) Then
                File.Delete(Arquivo)
            End If

            Dim Sw As Object

            ' Append is False, so the file is recreated even without the delete above.
            Sw = New StreamWriter(Arquivo, False)

            Sw.WriteLine(XML)

            Sw.Close()

            Dim NF As New NF_Eletronica
            ' Signing works on the file path with the infInut reference type. The document sent
            ' later is read back from the same path, so whatever this call leaves in the file is
            ' what goes to the service.
            If NF.Assinar(Arquivo, TipoUri.infInut, TpCertificado, ArquivoCertificado_A1, SenhaCertificado_A1, NomeCertificado_A3, IDLiberacao) = False Then
                MsgErro = "Falha na Assinatura do Arquivo"
                Return False
            End If


            'Abre arquivo de requisição , carrega em XML  para enviar para SEFAZ
            Dim Reader As XmlTextReader = New XmlTextReader(Arquivo)
            ' The document is loaded from disk after signing so strDados below carries the signed
            ' content.
            Dim doc As XmlDocument = New XmlDocument()
            doc.Load(Reader)
            Reader.Close()

            ' If TpCertificado is neither A1 nor A3, this empty certificate is what gets attached
            ' to the request.
            Dim oCertificado As New X509Certificate2

            If TpCertificado = TipoCertificado.A1 Then
                If System.IO.File.Exists(ArquivoCertificado_A1) = False Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False
                End If
                ' A1: the certificate and its key come from the file, opened with the given
                ' password.
                oCertificado = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado.A3 Then
                oCertificado = New X509Certificate2
                Dim Store As New X509Store("MY", StoreLocation.CurrentUser)
                Store.Open(OpenFlags.OpenExistingOnly)
                Dim fcollection As X509Certificate2Collection = Store.Certificates
                ' A3: the candidates are the current user's personal store certificates that are
                ' valid at this moment and allow digital signature.
                Dim validCertificates As X509Certificate2Collection = fcollection.Find(X509FindType.FindByTimeValid, Date.Now, False)
                Dim collection As X509Certificate2Collection = validCertificates.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                ' An empty name opens the Windows selection dialog. Cancelling it yields an empty
                ' collection and the call fails.
                If NomeCertificado_A3 = "" Then
                    Dim scollection As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(collection, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Sistema" & vbCrLf & "Suporte Técnico", X509SelectionFlag.SingleSelection)
                    If scollection.Count = 0 Then
                        oCertificado.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    End If
                    oCertificado = scollection(0)
                Else
                    ' Matching is against the full subject distinguished name, and the first match
                    ' is used.
                    Dim scollection As X509Certificate2Collection = collection.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If scollection.Count = 0 Then
                        MsgErro = "O Certificado informado: " & Chr(13) & "**//" & Chr(13) & NomeCertificado_A3 & Chr(13) & "**//" & Chr(13) & "É Inválido"
                        oCertificado.Reset()
                        Return False
                    End If
                    oCertificado = scollection(0)
                    Store.Close()
                End If
            End If

            'Seleciona a URL de acordo com o estado
            If UF = 29 Then 'BA
                ' Each UF branch sets the URL only for the two known environment values. An
                ' unlisted UF or other environment leaves wb.Url as the proxy instance had it.
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://hnfe.sefaz.ba.gov.br/webservices/nfe/NfeInutilizacao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://nfe.sefaz.ba.gov.br/webservices/nfe/NfeInutilizacao.asmx"
                End If
            ElseIf UF = 32 Then 'Espírito Santo
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao.asmx"
                End If
            ElseIf UF = 31 Then 'MG
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://hnfe.fazenda.mg.gov.br/nfe/services/NfeInutilizacao"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://nfe.fazenda.mg.gov.br/nfe/services/NfeInutilizacao"
                End If
            ElseIf UF = 50 Then 'MS
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://homologacao.nfe.ms.gov.br/homologacao/services/NfeInutilizacao"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://producao.nfe.ms.gov.br/producao/services/NfeInutilizacao"
                End If
            ElseIf UF = 51 Then 'MT
                ' ServicePointManager is process-wide, so enabling these TLS versions for MT also
                ' affects every later connection in the process.
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls Or Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://homologacao.sefaz.mt.gov.br/nfews/NfeInutilizacao"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://nfe.sefaz.mt.gov.br/nfews/NfeInutilizacao"
                End If
            ElseIf UF = 41 Then 'PR
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://homologacao.nfe.fazenda.pr.gov.br/NFENWebServices/services/nfeInutilizacaoNF"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://nfe.fazenda.pr.gov.br/NFENWebServices/services/nfeInutilizacaoNF"
                End If
            ElseIf UF = 35 Then 'SP
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://homologacao.nfe.fazenda.sp.gov.br/nfeweb/services/nfeinutilizacao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://nfe.fazenda.sp.gov.br/nfeweb/services/nfeinutilizacao.asmx"
                End If
            ElseIf UF = 43 Then 'RS
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://homologacao.nfe.sefaz.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://nfe.sefaz.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao.asmx"
                End If
            ElseIf UF = 24 Then 'RN
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://hom.nfe.fazenda.gov.br/NFeInutilizacao/NFeInutilizacao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://www.sefazvirtual.fazenda.gov.br/NFeInutilizacao/NFeInutilizacao.asmx"
                End If
            ElseIf UF = 25 Then
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao.asmx"
                End If
            ElseIf UF = 33 Then ' Rio de Janeiro
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao.asmx"
                End If
            ElseIf UF = 42 Then ' Santa Catarina
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://homologacao.nfe.sefazvirtual.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao.asmx"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://nfe.sefazvirtual.rs.gov.br/ws/nfeinutilizacao/NfeInutilizacao.asmx"
                End If
            ElseIf UF = 23 Then ' Ceará
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://nfeh.sefaz.ce.gov.br/nfe/services/NfeInutilizacao"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://nfe.sefaz.ce.gov.br/nfe/services/NfeInutilizacao"
                End If
            ElseIf UF = 26 Then ' PERNAMBUCO
                If Ambiente = MyEnum.TP_Ambiente.Homologacao Then
                    wb.Url = "https://nfehomolog.sefaz.pe.gov.br/nfe-service/services/NfeInutilizacao"
                End If
                If Ambiente = MyEnum.TP_Ambiente.Producao Then
                    wb.Url = "https://nfe.sefaz.pe.gov.br/nfe-service/services/NfeInutilizacao"
                End If
            End If
            ' Contingency checks run after the UF block and override whatever state URL was
            ' chosen, for every UF.
            If Ambiente = MyEnum.TP_Ambiente.Homologacao And Contigencia = True Then
                wb.Url = "https://hom.nfe.fazenda.gov.br/SCAN/NfeInutilizacao/NfeInutilizacao.asmx"
            End If
            If Ambiente = MyEnum.TP_Ambiente.Producao And Contigencia = True Then
                wb.Url = "https://www.scan.fazenda.gov.br/NfeInutilizacao/NfeInutilizacao.asmx"
            End If

            ' The header declares its own version 1.02, while versaoDados 1.07 matches the versao
            ' attribute written on inutNFe.
            strCabec = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & " ?>" _
                       & "<cabecMsg xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "1.02" & Chr(34) & ">" _
                       & "<versaoDados>1.07</versaoDados>" _
                       & "</cabecMsg>"

            '/// Captura o conteudo do arquivo XML a ser enviado para entregar /////
            strDados = doc.InnerXml


            'Envia cabeçalho + Xml para Sefaz com certificado Digital
            wb.ClientCertificates.Add(oCertificado)
            ' The certificate added above is used for the TLS client authentication of this call.
            ' Header and signed body are passed as separate strings.
            strResult = wb.nfeInutilizacaoNF(strCabec, strDados)

            ' The raw reply is stored before parsing, so it stays available even if the parsing
            ' below throws.
            MsgRetorno = strResult

            Dim DocRet As New XmlDocument
            DocRet.LoadXml(strResult)

            ' GetElementsByTagName searches the whole reply. If tpAmb or cStat is absent, Item(0)
            ' is Nothing, the InnerText access throws, and the catch returns False with MsgRetorno
            ' already set.
            Dim itens As XmlNodeList = DocRet.GetElementsByTagName("tpAmb")
            strAmbiente = itens.Item(0).InnerText

            itens = DocRet.GetElementsByTagName("cStat")
            Cstat = itens.Item(0).InnerText


            ' The request file is removed only on this success path. Any failure after it is
            ' written leaves it in PastaDestino.
            File.Delete(Arquivo)

            Return True
        Catch ex As Exception
            ' Only the exception message is kept. The exception itself is not rethrown, so callers
            ' see just False and MsgErro.
            MsgErro = ex.Message
            Return False
        End Try


    End Function
End Class
