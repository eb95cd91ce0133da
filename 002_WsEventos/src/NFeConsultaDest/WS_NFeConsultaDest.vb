' Queries the national NF-e service for invoices issued to a recipient CNPJ and loads the results
' into this object. Consultar checks a release code against the CNPJ and loads an A1 certificate
' from a file or an A3 certificate from the user's store. It then posts a consNFeDest request over
' that client certificate and rewraps the reply. Status fields are copied into the properties, and
' on status 138 each returned <ret> piece becomes an entry in Notas, with Pega_NSU pulling out its
' NSU. Results stay in the instance until the next call overwrites them.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Namespace NFeConsultaDest
''' <summary>
''' With ClassInterfaceType.None, COM clients reach this class only through iNFeConsultaDest. The
''' private properties below are therefore readable there but not on the class itself.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class WS_NFeConsultaDest
    Implements iNFeConsultaDest

    ''' <summary>
    ''' These backing fields are not cleared at the start of Consultar, so a reply missing a field
    ''' leaves the previous call's value in place.
    ''' </summary>
    Private mvarCstat As String
    Private mvarxMotivo As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarMsgErro As String
    Private mvardhResp As String
    Private mvarUltimoNSU As String
    Private mvarindCont As String
    ''' <summary>
    ''' Created in the constructor and recreated lazily by the getter if set to Nothing. Consultar
    ''' appends to it without clearing, so repeated queries accumulate notes.
    ''' </summary>
    Private mvarNotas As Notas
    Public Property Notas() As Notas Implements iNFeConsultaDest.Notas
        Get
            If mvarNotas Is Nothing Then mvarNotas = New Notas
            Return mvarNotas
        End Get
        Set(value As Notas)
            mvarNotas = value
        End Set
    End Property
    Private Property indCont() As String Implements iNFeConsultaDest.indCont
        Get
            Return mvarindCont
        End Get
        Set(value As String)
            mvarindCont = value
        End Set
    End Property
    Private Property UltimoNSU() As String Implements iNFeConsultaDest.UltimoNSU
        Get
            Return mvarUltimoNSU
        End Get
        Set(value As String)
            mvarUltimoNSU = value
        End Set
    End Property
    Private Property xMotivo() As String Implements iNFeConsultaDest.xMotivo
        Get
            Return mvarxMotivo
        End Get
        Set(value As String)
            mvarxMotivo = value
        End Set
    End Property

    Private Property MsgRetorno() As String Implements iNFeConsultaDest.MsgRetorno
        Get
            Return mvarMsgRetorno
        End Get
        Set(value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    Private Property MsgErro() As String Implements iNFeConsultaDest.MsgErro
        Get
            Return mvarMsgErro
        End Get
        Set(value As String)
            mvarMsgErro = value
        End Set
    End Property
    Public Property strAmbiente() As String Implements iNFeConsultaDest.strAmbiente
        Get
            Return mvarAmbiente
        End Get
        Set(value As String)
            mvarAmbiente = value
        End Set
    End Property
    Public Property Cstat() As String Implements iNFeConsultaDest.Cstat
        Get
            Return mvarCstat
        End Get
        Set(value As String)
            mvarCstat = value
        End Set
    End Property
    Public Property dhResp() As String Implements iNFeConsultaDest.dhResp
        Get
            Return mvardhResp
        End Get
        Set(value As String)
            mvardhResp = value
        End Set
    End Property
    ''' <summary>
    ''' Returns True once the request has been sent and the reply stored, even if parsing the header
    ''' or the notes fails. It returns False, with MsgErro set, for a rejected release code, a
    ''' certificate problem, or any exception during request building or the call.
    ''' </summary>
    Public Function Consultar(ByVal UF As C_UF_CCe, ByVal Ambiente As Ws_Eventos.TP_Ambiente_CCe, ByVal CNPJ_Destinatario As String, ByVal Indicador_Consulta As String, ByVal Indicador_Emitente As String, ByVal NSU As String, ByVal TpCertificado As TipoCertificado_CCe, ByVal ArquivoCertificado_A1 As String, ByVal SenhaCertificado_A1 As String, ByVal NomeCertificado_A3 As String, ByVal Contigencia As Boolean, ByVal IdLiberacao As String) As Boolean Implements iNFeConsultaDest.Consultar


        Dim XmlConsulta As System.Xml.XmlDocument = New System.Xml.XmlDocument()
        Dim MsgRet As String = ""


        Dim x As Integer

        Dim NFeConsultaDest As Ws_Eventos.n_NFeConsultaDest.NFeConsultaDest = New Ws_Eventos.n_NFeConsultaDest.NFeConsultaDest

        Try

            ' One fixed code skips the per-CNPJ check. Any other code must equal
            ' CodigoLiberacao_Manifestacao of the CNPJ exactly as passed in, before non-digits are
            ' stripped.
            If Not IdLiberacao = "CODIGO_LIBERACAO_MESTRE_PLACEHOLDER" Then
                If Not IdLiberacao = CodigoLiberacao_Manifestacao(CNPJ_Destinatario) Then
                    MsgErro = "Código de Liberação Inválido Para o CNPJ: " & CNPJ_Destinatario
                    Return False
                End If
            End If


            Dim X509 As New System.Security.Cryptography.X509Certificates.X509Certificate2

            ' For A1 the PFX file must exist and open with the given password. If the type is
            ' neither A1 nor A3, the empty certificate created above is what gets attached to the
            ' request.
            If TpCertificado = Ws_Eventos.TipoCertificado_CCe.A1 Then
                If Not System.IO.File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Return False

                End If
                X509 = New System.Security.Cryptography.X509Certificates.X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = Ws_Eventos.TipoCertificado_CCe.A3 Then
                X509 = New System.Security.Cryptography.X509Certificates.X509Certificate2


                Dim SCertifA3 As New System.Security.Cryptography.X509Certificates.X509Store("MY", System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
                SCertifA3.Open(OpenFlags.OpenExistingOnly)
                Dim certs As X509Certificate2Collection = SCertifA3.Certificates
                Dim CertsValidos As X509Certificate2Collection = certs.Find(X509FindType.FindByTimeValid, DateTime.Now, False)

                ' Only time-valid store certificates whose key usage includes DigitalSignature are offered in
                ' the dialog or matched by name.
                Dim CertsAssinatura As X509Certificate2Collection = CertsValidos.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)

                ' An empty name opens a modal single-selection dialog, so this path needs an
                ' interactive desktop. A non-empty name must match a certificate's full subject
                ' distinguished name.
                If NomeCertificado_A3 = "" Then
                    Dim CertsSelecionados As Security.Cryptography.X509Certificates.X509Certificate2Collection
                    CertsSelecionados = Security.Cryptography.X509Certificates.X509Certificate2UI.SelectFromCollection(CertsAssinatura, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Sistema Gestor" & vbCrLf & "                                                                                Exemplo Sistemas (00) 0000-0000", Security.Cryptography.X509Certificates.X509SelectionFlag.SingleSelection)

                    If CertsSelecionados.Count = 0 Then
                        X509.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Return False
                    End If

                    X509 = CertsSelecionados(0)
                Else
                    Dim CertsEncontrados As X509Certificate2Collection = CertsAssinatura.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If CertsEncontrados.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        X509.Reset()
                        Return False
                    End If

                    X509 = CertsEncontrados(0)

                    SCertifA3.Close()
                End If

            End If

            ' Only Homologacao selects the test endpoint; every other environment value goes to
            ' production.
            If Ambiente = Ws_Eventos.TP_Ambiente_CCe.Homologacao Then
                NFeConsultaDest.Url = "https://hom.nfe.fazenda.gov.br/NFeConsultaDest/NFeConsultaDest.asmx"
            Else
                NFeConsultaDest.Url = "https://www.nfe.fazenda.gov.br/NFeConsultaDest/NFeConsultaDest.asmx"
            End If


            Dim CabecMsg As Ws_Eventos.n_NFeConsultaDest.nfeCabecMsg = New Ws_Eventos.n_NFeConsultaDest.nfeCabecMsg

            ' The header version must match the versao attribute written on consNFeDest below.
            CabecMsg.versaoDados = "1.01"

            CabecMsg.cUF = UF
            NFeConsultaDest.nfeCabecMsgValue = CabecMsg
            CabecMsg = Nothing

            ' Stripped here so the CNPJ element carries digits only, for example
            ' "12.345.678/0001-90" becomes "12345678000190".
            CNPJ_Destinatario = RemoveNaoNumericos(CNPJ_Destinatario)

            ' Empty indicators and NSU default to "0"; an NSU of "0" asks for results from the
            ' start rather than after a previous query.
            If Indicador_Consulta = "" Then
                Indicador_Consulta = "0"
            End If

            If Indicador_Emitente = "" Then
                Indicador_Emitente = "0"
            End If

            If NSU = "" Then
                NSU = "0"
            End If

            Dim Texto As String = ""

            Texto = "<?xml version=""1.0"" encoding=""UTF-8"" ?> "

            Texto += "<consNFeDest xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.01"">"
            ' Concatenating the enum writes its numeric value into tpAmb.
            Texto += "<tpAmb>" & Ambiente & "</tpAmb>"
            Texto += "<xServ>CONSULTAR NFE DEST</xServ>"
            Texto += "<CNPJ>" & CNPJ_Destinatario & "</CNPJ>"
            Texto += "<indNFe>" & Indicador_Consulta & "</indNFe>"
            Texto += "<indEmi>" & Indicador_Emitente & "</indEmi>"
            Texto += "<ultNSU>" & NSU & "</ultNSU>"
            Texto += "</consNFeDest>"

            ' Values are inserted without escaping, so markup characters in the indicators or NSU
            ' make LoadXml throw into the outer catch.
            XmlConsulta.LoadXml(Texto)

            NFeConsultaDest.ClientCertificates.Add(X509)

            MsgRet = NFeConsultaDest.nfeConsultaNFDest(XmlConsulta).InnerXml

            ' The reply's InnerXml repeats the namespace declaration on each child. Removing it
            ' and wrapping everything in one retConsNFeDest root declaring that namespace gives a
            ' single document, which is also what MsgRetorno exposes.
            MsgRet = MsgRet.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")

            MsgRet = "<retConsNFeDest versao=""1.01"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & MsgRet
            MsgRet += "</retConsNFeDest>"

            MsgRetorno = MsgRet

            ' Failures here are swallowed. A missing element throws when InnerText is read on an
            ' empty lookup, so fields after it keep their old values.
            Try
                Dim xml As New System.Xml.XmlDocument
                xml.LoadXml(MsgRet)

                Dim RetAux As System.Xml.XmlNodeList
                RetAux = xml.GetElementsByTagName("cStat")
                Cstat = RetAux(0).InnerText

                RetAux = xml.GetElementsByTagName("xMotivo")
                xMotivo = RetAux(0).InnerText

                RetAux = xml.GetElementsByTagName("tpAmb")
                strAmbiente = RetAux(0).InnerText

                RetAux = xml.GetElementsByTagName("dhResp")
                dhResp = RetAux(0).InnerText
                ' Replace with start 1 and no count turns every "T" (case-insensitive) into a
                ' space, so "yyyy-MM-ddTHH:mm:ss" becomes parseable by CDate under the current
                ' culture. It is then reformatted as day/month/year.
                dhResp = Replace(dhResp, "T", " ", 1, , CompareMethod.Text)
                dhResp = Format(CDate(dhResp), "dd/MM/yyyy HH:mm:ss")


                RetAux = xml.GetElementsByTagName("ultNSU")
                UltimoNSU = RetAux(0).InnerText

                RetAux = xml.GetElementsByTagName("indCont")
                indCont = RetAux(0).InnerText


                xml = Nothing
            Catch ex As Exception

            End Try

            Dim XmlNota As New System.Xml.XmlDocument

            Try
                ' 138 is the only status handled as carrying documents; for any other status Notas
                ' is left untouched.
                If Cstat = "138" Then
                    ' Splitting on "<ret>" leaves the response header in Pecas(0), so the loop
                    ' starts at 1. Pieces containing "<xCorrecao>" are skipped and add no note.
                    Dim Pecas() As String = Split(MsgRet, "<ret>")

                    For x = 1 To UBound(Pecas)
                        If InStr(Pecas(x), "<xCorrecao>") <= 0 Then
                            Dim Nota As NotasX
                            ' The note is added before its fields are read, so a parse failure
                            ' partway leaves a partly filled entry in Notas. The catch below then
                            ' ends the loop for all remaining pieces.
                            Nota = Notas.Add
                            Texto = Pecas(x)
                            ' Removing the closing tags leaves the piece as a single element that
                            ' LoadXml can parse on its own. Only the last piece also contains the
                            ' closing root tag.
                            Texto = Replace(Texto, "</ret>", "")
                            Texto = Replace(Texto, "</retConsNFeDest>", "")
                            XmlNota.LoadXml(Texto)

                            Nota.NSU = Pega_NSU(Texto)

                            Dim RetAux As System.Xml.XmlNodeList
                            RetAux = XmlNota.GetElementsByTagName("chNFe")
                            Nota.Chave = RetAux(0).InnerText
                            ' The access key is read positionally: characters 23–25 give the
                            ' series and 26–34 the invoice number. In the standard 44-digit key,
                            ' these follow the 2 state, 4 year-month, 14 CNPJ and 2 model digits.
                            Nota.Serie = Mid(Nota.Chave, 23, 3)
                            Nota.NumeroNota = Mid(Nota.Chave, 26, 9)

                            ' When the piece has no CNPJ element, reading InnerText on the empty
                            ' lookup throws. The issuer's CPF is then stored in the same CNPJ
                            ' property.
                            Try
                                RetAux = XmlNota.GetElementsByTagName("CNPJ")
                                Nota.CNPJ = RetAux(0).InnerText
                            Catch ex As Exception
                                RetAux = XmlNota.GetElementsByTagName("CPF")
                                Nota.CNPJ = RetAux(0).InnerText
                            End Try

                            RetAux = XmlNota.GetElementsByTagName("xNome")
                            Nota.Nome = RetAux(0).InnerText
                            Nota.Nome = Nota.Nome.ToUpper

                            RetAux = XmlNota.GetElementsByTagName("IE")
                            Nota.IE = RetAux(0).InnerText


                            RetAux = XmlNota.GetElementsByTagName("dEmi")
                            Nota.Data_Emissao = RetAux(0).InnerText
                            Nota.Data_Emissao = Replace(Nota.Data_Emissao, "T", " ", 1, , CompareMethod.Text)
                            Nota.Data_Emissao = Format(CDate(Nota.Data_Emissao), "dd/MM/yyyy HH:mm:ss")


                            RetAux = XmlNota.GetElementsByTagName("tpNF")
                            Nota.Tipo_NFe = RetAux(0).InnerText

                            RetAux = XmlNota.GetElementsByTagName("vNF")
                            Nota.Valor = RetAux(0).InnerText
                            ' Swaps the decimal point for a comma, turning "1500.50" into
                            ' "1500,50"; the value stays a string.
                            Nota.Valor = Replace(Nota.Valor, ".", ",")


                            RetAux = XmlNota.GetElementsByTagName("digVal")
                            Nota.digVal = RetAux(0).InnerText

                            RetAux = XmlNota.GetElementsByTagName("dhRecbto")
                            Nota.Data_Autorizacao = RetAux(0).InnerText
                            Nota.Data_Autorizacao = Replace(Nota.Data_Autorizacao, "T", " ", 1, , CompareMethod.Text)
                            Nota.Data_Autorizacao = Format(CDate(Nota.Data_Autorizacao), "dd/MM/yyyy HH:mm:ss")

                            RetAux = XmlNota.GetElementsByTagName("cSitNFe")
                            Nota.Situacao_NFE = RetAux(0).InnerText

                            RetAux = XmlNota.GetElementsByTagName("cSitConf")

                            Nota = Nothing
                        End If
                    Next
                End If
            Catch ex As Exception
                ' Shows a message box instead of setting MsgErro, and the method still returns
                ' True.
                MsgBox(Err.Description)
            End Try

            Return True

        Catch ex As Exception
            Consultar = False
            MsgErro = ex.Message
        End Try

        Return Consultar


    End Function
    Public Sub New()

        mvarNotas = New Notas
    End Sub

    ''' <summary>
    ''' Text-based rather than XML-based. The NSU attribute must be the last one in its opening tag,
    ''' since the value runs up to the first quote followed by "&gt;".
    ''' </summary>
    Public Function Pega_NSU(ByVal Texto As String) As String
        ' Adding 5 skips the four characters of "NSU=" plus the opening quote. For `<resNFe
        ' NSU="123">`, "NSU=" is found at 9, the value starts at 14, `">` is then found at 4 of
        ' the remainder, and taking 3 characters yields "123".
        Dim Inicio As Integer = InStr(Texto, "NSU=") + 5
        Texto = Mid(Texto, Inicio, Texto.Length)
        Inicio = InStr(Texto, """>") - 1
        Texto = Mid(Texto, 1, Inicio)
        Return Texto
    End Function



End Class
End Namespace
