' Queries the NFeDistribuicaoDFe web service for documents addressed to a CNPJ, starting after a
' given NSU. Consultar checks a release code, then loads an A1 certificate from a file or takes an
' A3 certificate from the current user's store. It builds a distDFeInt request, sends it with that
' certificate, and copies the reply's header fields into properties. When cStat is 138, it also
' unpacks each docZip entry into a new NotasX in Notas. Results live in private fields that are
' not reset between calls, so a value stays until a later call overwrites it, and Notas keeps
' growing.
Option Strict Off
Option Explicit On
Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Text

Namespace NFeDistribuicaoDFe
Public Interface iNFeDistribuicaoDFe
    Function Consultar(ByVal UF As C_UF_CCe, _
                            ByVal Ambiente As TP_Ambiente_CCe, _
                            ByVal CNPJ_Destinatario As String, _
                            ByVal NSU As String, _
                            ByVal TpCertificado As TipoCertificado_CCe, _
                            ByVal ArquivoCertificado_A1 As String, _
                            ByVal SenhaCertificado_A1 As String, _
                            ByVal NomeCertificado_A3 As String, _
                            ByVal Contigencia As Boolean, _
                            ByVal IdLiberacao As String) As Boolean


    Property MsgRetorno() As String
    Property MsgErro() As String

    Property Cstat() As String
    Property xMotivo() As String

    Property strAmbiente() As String
    Property dhResp() As String
    Property UltimoNSU() As String 'Desconsiderar os zeros à esquerda.  até 15 posições.
    Property MaximoNSU() As String  'Desconsiderar os zeros à esquerda.  Até 15 posições.

    Property Notas() As Notas
End Interface

''' <summary>
''' ClassInterfaceType.None gives COM clients no generated class interface, so they bind through
''' iNFeDistribuicaoDFe, which is also the only way to reach the members declared Private below.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Public Class Ws_NFeDistribuicaoDFe
    Implements iNFeDistribuicaoDFe

    ''' <summary>
    ''' These fields hold the outcome of the last Consultar call. None is cleared when a new call
    ''' starts, so a reply that lacks an element leaves the previous call's value in place.
    ''' </summary>
    Private mvarCstat As String
    Private mvarxMotivo As String
    Private mvarMsgRetorno As String
    Private mvarAmbiente As String
    Private mvarMsgErro As String
    Private mvardhResp As String
    Private mvarUltimoNSU As String
    Private mvarMaximoNSU As String
    Private mvarindCont As String
    Private mvarNotas As Notas

    ''' <summary>
    ''' The getter creates an empty Notas when the field is Nothing, so neither callers nor
    ''' Consultar get Nothing here, even after Notas was set to Nothing.
    ''' </summary>
    Public Property Notas() As Notas Implements iNFeDistribuicaoDFe.Notas
        Get
            If mvarNotas Is Nothing Then
                mvarNotas = New Notas
            End If
            Return mvarNotas
        End Get
        Set(ByVal value As Notas)
            mvarNotas = value
        End Set
    End Property

    ''' <summary>
    ''' Set from ultNSU in the last response.
    ''' </summary>
    Private Property UltimoNSU() As String Implements iNFeDistribuicaoDFe.UltimoNSU
        Get
            Return mvarUltimoNSU
        End Get
        Set(ByVal value As String)
            mvarUltimoNSU = value
        End Set
    End Property

    ''' <summary>
    ''' Filled from maxNSU of the last reply that reached that element, and read only through the
    ''' interface.
    ''' </summary>
    Private Property MaximoNSU() As String Implements iNFeDistribuicaoDFe.MaximoNSU
        Get
            Return mvarMaximoNSU
        End Get
        Set(ByVal value As String)
            mvarMaximoNSU = value
        End Set
    End Property

    Private Property xMotivo() As String Implements iNFeDistribuicaoDFe.xMotivo
        Get
            Return mvarxMotivo
        End Get
        Set(ByVal value As String)
            mvarxMotivo = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the reply after it is wrapped in retConsNFeDest. It is set before parsing, so it
    ''' survives a reply whose fields cannot be read.
    ''' </summary>
    Private Property MsgRetorno() As String Implements iNFeDistribuicaoDFe.MsgRetorno
        Get
            Return mvarMsgRetorno
        End Get
        Set(ByVal value As String)
            mvarMsgRetorno = value
        End Set
    End Property

    ''' <summary>
    ''' Written only on failure and never cleared in this class, so after a successful call it can
    ''' still hold an earlier message; check the return value first.
    ''' </summary>
    Private Property MsgErro() As String Implements iNFeDistribuicaoDFe.MsgErro
        Get
            Return mvarMsgErro
        End Get
        Set(ByVal value As String)
            mvarMsgErro = value
        End Set
    End Property

    ''' <summary>
    ''' Filled from tpAmb of the reply, not from the Ambiente argument.
    ''' </summary>
    Public Property strAmbiente() As String Implements iNFeDistribuicaoDFe.strAmbiente
        Get
            Return mvarAmbiente
        End Get
        Set(ByVal value As String)
            mvarAmbiente = value
        End Set
    End Property

    Public Property Cstat() As String Implements iNFeDistribuicaoDFe.Cstat
        Get
            Return mvarCstat
        End Get
        Set(ByVal value As String)
            mvarCstat = value
        End Set
    End Property

    Public Property dhResp() As String Implements iNFeDistribuicaoDFe.dhResp
        Get
            Return mvardhResp
        End Get
        Set(ByVal value As String)
            mvardhResp = value
        End Set
    End Property

    ''' <summary>
    ''' Queries documents addressed to CNPJ_Destinatario after NSU. Returns False with MsgErro on a
    ''' release-code, certificate or transport failure or a document that cannot be read, and True
    ''' once a response arrives, even if its status reports an error. Notas is only appended to and never cleared here, so repeated
    ''' calls accumulate entries.
    ''' </summary>
    Public Function Consultar(ByVal UF As C_UF_CCe, _
                            ByVal Ambiente As TP_Ambiente_CCe, _
                            ByVal CNPJ_Destinatario As String, _
                            ByVal NSU As String, _
                            ByVal TpCertificado As TipoCertificado_CCe, _
                            ByVal ArquivoCertificado_A1 As String, _
                            ByVal SenhaCertificado_A1 As String, _
                            ByVal NomeCertificado_A3 As String, _
                            ByVal Contigencia As Boolean, _
                            ByVal IdLiberacao As String) As Boolean Implements iNFeDistribuicaoDFe.Consultar

        Dim ws As Ws_Eventos.n_NFeDistribuicaoDFe.NFeDistribuicaoDFe
        Dim XmlEnvio As New XmlDocument
        Dim strRetorno As String = ""
        ' A fresh proxy is made for every call, so no certificate added to ClientCertificates
        ' carries over to the next call.
        ws = New Ws_Eventos.n_NFeDistribuicaoDFe.NFeDistribuicaoDFe
        Dim XmlRetorno As New XmlDocument
        ' Pads to the 15-digit ultNSU form, e.g. "42" becomes "000000000000042", and an empty NSU
        ' is sent as 0. This runs before the Try, so a non-numeric NSU throws to the caller
        ' instead of returning False. Double holds 15-digit integers exactly.
        If NSU = "" Then
            NSU = "0"
        End If
        NSU = Format(CDbl(NSU), "000000000000000")
        Dim ListaDocZip As XmlNodeList
        Dim strXml As String
        Dim Certificado As X509Certificate2
        Dim XmlDocumento As XmlDocument
        Dim Colecao As X509Certificate2Collection
        Dim ColecaoValidos As X509Certificate2Collection
        Dim ColecaoAssinatura As X509Certificate2Collection
        Dim Store As X509Store
        Dim ColecaoSelecionada As X509Certificate2Collection
        Dim ColecaoEncontrada As X509Certificate2Collection
        Dim ListaNos As XmlNodeList
        Dim i As Integer

        Try
            ' Either the fixed master value or the code mdlGeral derives for this CNPJ passes. The
            ' check uses the CNPJ exactly as passed, because RemoveNaoNumericos only runs further
            ' down.
            If IdLiberacao <> "<CODIGO_LIBERACAO_MESTRE>" AndAlso IdLiberacao <> mdlGeral.CodigoLiberacao_Manifestacao(CNPJ_Destinatario) Then
                MsgErro = "Código de Liberação Inválido Para o CNPJ: " & CNPJ_Destinatario
                Consultar = False
                Exit Function
            End If

            ' Certificado starts empty. If TpCertificado is neither A1 nor A3, it stays empty and
            ' is still attached to the request.
            Certificado = New X509Certificate2
            If TpCertificado = TipoCertificado_CCe.A1 Then
                If Not File.Exists(ArquivoCertificado_A1) Then
                    MsgErro = "Arquivo de Certificado não Encontrado (" & ArquivoCertificado_A1 & ")"
                    Consultar = False
                    Exit Function
                End If
                ' A wrong password or an unreadable file throws here, and the outer Catch reports
                ' it with Consultar False.
                Certificado = New X509Certificate2(ArquivoCertificado_A1, SenhaCertificado_A1)
            ElseIf TpCertificado = TipoCertificado_CCe.A3 Then
                Certificado = New X509Certificate2
                ' A3 uses the current user's personal store. Only time-valid certificates whose key usage
                ' allows digital signature are offered.
                Store = New X509Store("MY", StoreLocation.CurrentUser)
                Store.Open(OpenFlags.OpenExistingOnly)
                Colecao = Store.Certificates
                ' The third argument, False, keeps certificates whose chain does not verify; only
                ' the time window and the key usage filter the list.
                ColecaoValidos = Colecao.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
                ColecaoAssinatura = ColecaoValidos.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                If NomeCertificado_A3 = "" Then
                    ' Opens a modal selection dialog, so this path needs an interactive session.
                    ' Cancelling returns an empty collection.
                    ColecaoSelecionada = X509Certificate2UI.SelectFromCollection(ColecaoAssinatura, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no Vallerel" & vbCrLf & "                                                                                Exemplo Sistemas (00) 0000-0000", X509SelectionFlag.SingleSelection)
                    If ColecaoSelecionada.Count = 0 Then
                        Certificado.Reset()
                        MsgErro = "Nenhum Certificado foi escolhido"
                        Consultar = False
                        Exit Function
                    End If
                    Certificado = ColecaoSelecionada(0)
                Else
                    ' The name must equal a certificate's full subject distinguished name among
                    ' the filtered certificates, and the first match is used.
                    ColecaoEncontrada = ColecaoAssinatura.Find(X509FindType.FindBySubjectDistinguishedName, NomeCertificado_A3, False)
                    If ColecaoEncontrada.Count = 0 Then
                        MsgErro = "O Certificado informado: " & vbCrLf & "**//" & vbCrLf & NomeCertificado_A3 & vbCrLf & "**//" & vbCrLf & "É Inválido"
                        Certificado.Reset()
                        Consultar = False
                        Exit Function
                    End If
                    Certificado = ColecaoEncontrada(0)
                    Store.Close()
                End If
            End If

            ' Homologacao selects the test host; Producao, and any other value, selects the
            ' production host.
            If Ambiente = TP_Ambiente_CCe.Homologacao Then
                ws.Url = "https://hom.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx"
            Else
                ws.Url = "https://www1.nfe.fazenda.gov.br/NFeDistribuicaoDFe/NFeDistribuicaoDFe.asmx"
            End If

            CNPJ_Destinatario = mdlGeral.RemoveNaoNumericos(CNPJ_Destinatario)

            ' Values are concatenated without escaping. CInt writes the enum numbers, so
            ' Homologacao and SP give tpAmb 2 and cUFAutor 35, and NSU is the 15-digit string
            ' padded above.
            strXml = "<?xml version=""1.0"" encoding=""UTF-8"" ?>"
            strXml &= "<distDFeInt xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.00"">"
            strXml = strXml & "<tpAmb>" & CInt(Ambiente) & "</tpAmb>"
            strXml = strXml & "<cUFAutor>" & CInt(UF) & "</cUFAutor>"
            strXml = strXml & "<CNPJ>" & CNPJ_Destinatario & "</CNPJ>"
            strXml &= "<distNSU>"
            strXml = strXml & "<ultNSU>" & NSU & "</ultNSU>"
            strXml &= "</distNSU>"
            strXml &= "</distDFeInt>"

            XmlEnvio.LoadXml(strXml)

            ' The certificate is presented as the TLS client certificate of the HTTPS call. A
            ' transport or SOAP failure throws to the outer Catch.
            ws.ClientCertificates.Add(Certificado)
            strRetorno = ws.nfeDistDFeInteresse(XmlEnvio).InnerXml
            ' Removing the inner namespace declarations and wrapping the result in one
            ' retConsNFeDest root gives a single-rooted document that declares the portal
            ' namespace once for every element.
            strRetorno = strRetorno.Replace(" xmlns=""http://www.portalfiscal.inf.br/nfe""", "")
            strRetorno = "<retConsNFeDest versao=""1.01"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & strRetorno
            strRetorno &= "</retConsNFeDest>"

            MsgRetorno = strRetorno

            Try
                ' A missing element or a failed conversion stops the reads at that point without
                ' an error. Properties not yet reached keep their earlier values, and the call
                ' goes on.
                XmlRetorno.LoadXml(strRetorno)

                ' GetElementsByTagName searches the whole document. The first match is the reply's
                ' own element, because the docZip payloads are still compressed text at this stage
                ' and contain no elements.
                ListaNos = XmlRetorno.GetElementsByTagName("cStat")
                Cstat = ListaNos(0).InnerText

                ListaNos = XmlRetorno.GetElementsByTagName("xMotivo")
                xMotivo = ListaNos(0).InnerText

                ListaNos = XmlRetorno.GetElementsByTagName("tpAmb")
                strAmbiente = ListaNos(0).InnerText

                ListaNos = XmlRetorno.GetElementsByTagName("dhResp")
                dhResp = ListaNos(0).InnerText
                ' Replacing T with a space lets CDate parse the value under the current culture.
                ' CompareMethod.Text also replaces a lowercase t.
                dhResp = Replace(dhResp, "T", " ", 1, -1, CompareMethod.Text)
                dhResp = Format(CDate(dhResp), "dd/MM/yyyy HH:mm:ss")

                ListaNos = XmlRetorno.GetElementsByTagName("ultNSU")
                UltimoNSU = ListaNos(0).InnerText

                ListaNos = XmlRetorno.GetElementsByTagName("maxNSU")
                MaximoNSU = ListaNos(0).InnerText
            Catch ex As Exception
            End Try

            ' One XmlDocument is reused for all entries, and each LoadXml replaces the previous
            ' entry's content.
            XmlDocumento = New XmlDocument

            Try
                ' Only cStat 138 has its docZip list read. Any other status, or a reply whose
                ' cStat was not read, returns True with no new entries.
                If Cstat = "138" Then
                    ListaDocZip = XmlRetorno.GetElementsByTagName("docZip")
                    For i = 0 To ListaDocZip.Count - 1
                        ' Each entry is appended before its fields are read, so an entry that
                        ' fails midway stays in Notas half filled.
                        Dim Nota As NotasX = Notas.Add()
                        ' Attributes are taken by position: the first must be NSU and the second
                        ' schema.
                        Nota.NSU = ListaDocZip.Item(i).Attributes.Item(0).Value
                        Dim strSchema As String = ListaDocZip.Item(i).Attributes.Item(1).Value

                        ' Schema names are matched exactly, versions included, and any other name
                        ' sets no Schema here. An entry whose Schema matches neither Case keeps
                        ' only its NSU.
                        If strSchema = "resNFe_v1.00.xsd" Then
                            Nota.Schema = TP_RespostaDFe.resNFe
                        ElseIf strSchema = "procNFe_v3.10.xsd" Then
                            Nota.Schema = TP_RespostaDFe.procNFe
                        ElseIf strSchema = "resEvento_v1.00.xsd" Then
                            Nota.Schema = TP_RespostaDFe.resEvento
                        ElseIf strSchema = "procEventoNFe_v1.00.xsd" Then
                            Nota.Schema = TP_RespostaDFe.procEventoNFe
                        End If

                        Select Case Nota.Schema
                            Case TP_RespostaDFe.resNFe, TP_RespostaDFe.procNFe
                                ' The compressed text is kept in DocZip and its unpacked XML in
                                ' strDocXml.
                                Nota.DocZip = ListaDocZip.Item(i).InnerXml
                                Nota.strDocXml = mdlGeral.unzipResult(Nota.DocZip)

                                XmlDocumento.LoadXml(Nota.strDocXml)

                                ' chNFe is the 44-digit access key. Characters 23 to 25 are the
                                ' series and 26 to 34 the invoice number, so Mid(Chave, 26, 9)
                                ' gives nine digits with leading zeros.
                                Nota.Chave = XmlDocumento.GetElementsByTagName("chNFe").Item(0).InnerXml
                                Nota.Serie = Mid(Nota.Chave, 23, 3)
                                Nota.NumeroNota = Mid(Nota.Chave, 26, 9)

                                ' The issuer is the emit element of a full invoice and the root
                                ' of a summary.
                                Dim Emitente As XmlElement = XmlDocumento.GetElementsByTagName("emit").Item(0)
                                If Emitente Is Nothing Then Emitente = XmlDocumento.DocumentElement
                                Try
                                    ' An issuer identified by CPF has no CNPJ, so its CPF is used
                                    ' instead.
                                    Nota.CNPJ = Emitente("CNPJ").InnerXml
                                Catch ex As Exception
                                    Nota.CNPJ = Emitente("CPF").InnerXml
                                End Try

                                ' This tag and those below are taken from the first match anywhere
                                ' in the document. All of them except IE throw when absent, which
                                ' fails the whole call.
                                Nota.Nome = XmlDocumento.GetElementsByTagName("xNome").Item(0).InnerXml

                                Try
                                    Nota.IE = XmlDocumento.GetElementsByTagName("IE").Item(0).InnerXml
                                Catch ex As Exception
                                    Nota.IE = ""
                                End Try

                                Nota.Data_Emissao = XmlDocumento.GetElementsByTagName("dhEmi").Item(0).InnerXml
                                Nota.Data_Emissao = Replace(Nota.Data_Emissao, "T", " ", 1, -1, CompareMethod.Text)
                                Nota.Data_Emissao = Format(CDate(Nota.Data_Emissao), "dd/MM/yyyy HH:mm:ss")

                                Nota.Tipo_NFe = XmlDocumento.GetElementsByTagName("tpNF").Item(0).InnerXml
                                ' The decimal point becomes a comma, so "150.00" is stored as
                                ' "150,00".
                                Nota.Valor = XmlDocumento.GetElementsByTagName("vNF").Item(0).InnerXml
                                Nota.Valor = Replace(Nota.Valor, ".", ",")
                                Nota.digVal = XmlDocumento.GetElementsByTagName("digVal").Item(0).InnerXml

                                Nota.Data_Autorizacao = XmlDocumento.GetElementsByTagName("dhRecbto").Item(0).InnerXml
                                Nota.Data_Autorizacao = Replace(Nota.Data_Autorizacao, "T", " ", 1, -1, CompareMethod.Text)
                                Nota.Data_Autorizacao = Format(CDate(Nota.Data_Autorizacao), "dd/MM/yyyy HH:mm:ss")

                                Nota.Protocolo_Autorizacao = XmlDocumento.GetElementsByTagName("nProt").Item(0).InnerXml

                                ' A full processed invoice is recorded with situation "1", while a
                                ' summary supplies its own cSitNFe.
                                If Nota.Schema = TP_RespostaDFe.procNFe Then
                                    Nota.Situacao_NFE = CStr(1)
                                Else
                                    Nota.Situacao_NFE = XmlDocumento.GetElementsByTagName("cSitNFe").Item(0).InnerXml
                                End If

                            ' Event documents are only unpacked; the key, issuer and other fields
                            ' stay unset.
                            Case TP_RespostaDFe.resEvento, TP_RespostaDFe.procEventoNFe
                                Nota.DocZip = ListaDocZip.Item(i).InnerXml
                                Nota.strDocXml = mdlGeral.unzipResult(Nota.DocZip)
                        End Select

                        Nota = Nothing
                    Next
                End If
            Catch ex As Exception
                ' A document that cannot be read fails the call; those before it stay in Notas.
                MsgErro = ex.Message
                Return False
            End Try

            ' Reached whenever a reply arrived and its entries were read, whatever cStat says.
            Consultar = True
        Catch ex As Exception
            ' Release-code, certificate and transport failures that throw end here, with the
            ' exception message in MsgErro.
            Consultar = False
            MsgErro = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Consultar adds through the Notas getter, which makes a new list if Notas was set to Nothing.
    ''' </summary>
    Public Sub New()
        mvarNotas = New Notas
    End Sub

    ''' <summary>
    ''' Returns the text between NSU=" and the next quote followed by &gt;. For &lt;docZip
    ''' NSU="000000000000042"&gt;, reading starts 5 characters after the position of NSU= and stops
    ''' before the closing quote, giving "000000000000042". If NSU is not the last attribute before
    ''' &gt;, the result runs on into the attributes that follow.
    ''' </summary>
    Public Function Pega_NSU(ByVal Texto As String) As String
        Dim Posicao As Integer = InStr(Texto, "NSU=") + 5
        Texto = Mid(Texto, Posicao, Texto.Length)
        Posicao = InStr(Texto, """>") - 1
        Texto = Mid(Texto, 1, Posicao)
        Return Texto
    End Function
End Class
End Namespace
